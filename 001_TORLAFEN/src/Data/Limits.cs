using System;
using System.Collections.Generic;

using ProtoSharp.Core;

namespace TORLAFEN.Data {
	public class RiskLimitParameter {
		[Tag( 1 )] public LimitType Type;
		[Tag( 2 )] public Int32 Value;
	}

	/// <summary>
	/// Defines risk parameters
	/// </summary>
	public class RiskLimit {
		[Tag( 1 )] public List<RiskLimitParameter> Parameters;

		/// <summary>
		/// Removes a restriction on a given parameter
		/// </summary>
		/// <returns>true if removed</returns>
		public bool Remove( LimitType limitType ) {
			if (Parameters != null && Parameters.RemoveAll( delegate(RiskLimitParameter x) { return x.Type == limitType; } ) > 0) {
				Parameters.TrimExcess();
				return true;
			}

			return false;
		}

		/// <summary>
		/// Adds a new restriction or overrides an existing one
		/// </summary>
		public void Add( LimitType limitType, Int32 value ) {
			Remove( limitType );

			if (Parameters == null)
				Parameters = new List<RiskLimitParameter>();

			Parameters.Add( new RiskLimitParameter { Type = limitType, Value = value } );
		}

		public bool Empty {
			get { return Parameters == null || Parameters.Count == 0; }
		}
	}

	/// <summary>
	/// Exposed Account Risk Manager settings below account level of configuration hierarchy
	/// </summary>
	public class AccountRiskLimit {
		[Tag( 1 )] public Int32 AccountID;
		[Tag( 2 )] public RiskLimit Limits;

		public bool Empty {
			get { return Limits == null || Limits.Empty; }
		}
	}

	/// <summary>
	/// Exposed Account Risk Manager settings below account level of configuration hierarchy
	/// </summary>
	public class ContractRiskLimit : IDEntity {
		[Tag( 2 )] public RiskLimit Limits;

		/// <summary>
		/// Defines ContractID
		/// </summary>
		public Int32 ContractID {
			get { return ID; }
			set { ID = value; }
		}

		public bool Empty {
			get { return Limits == null || Limits.Empty; }
		}

		public void Clear() {
			Limits = null;
		}
	}
}
