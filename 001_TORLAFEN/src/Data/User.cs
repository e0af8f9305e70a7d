/*
 * Declares user-related message types whose tagged fields are serialized through ProtoSharp. These
 * are the user record itself and small link records tying a user ID to channels, other users,
 * online status, named properties, pit groups, contract groups and software keys. Only
 * UserSoftware defines equality.
 */
using System;

using ProtoSharp.Core;

namespace TORLAFEN.Data {
	public class User : NamedEntity {
		[Tag( 3 )] public string Password;
		[Tag( 4 )] public UserType Type;
		[Tag( 6 )] public DateTime ExpirationDate = DateTime.MinValue;
		[Tag( 7 )] public bool Active;
		[Tag( 8 )] public int CategoryID;
		/// <summary>
		/// These contact fields carry no Tag attribute, unlike every other field here.
		/// </summary>
		public string Contact, EMail, CountryCode, State, City, Phone;
	}

	public class UserChannel {
		[Tag( 1 )] public int UserID;
		[Tag( 2 )] public int ChannelID;
		[Tag( 3 )] public ChannelAccess Access;
	}

	public class UserRelation {
		[Tag( 1 )] public int UserID;
		[Tag( 2 )] public int LinkedUserID;
	}

	public class UserStatus {
		[Tag( 1 )] public int UserID;
		[Tag( 2 )] public string Name;
		[Tag( 3 )] public bool Online;
	}

	public class UserProperty {
		[Tag( 1 )] public int UserID;
		[Tag( 2 )] public string Name;
		[Tag( 3 )] public string Value;
	}

	public class UserPitGroup {
		[Tag( 1 )] public int UserID;
		[Tag( 2 )] public int PitGroupID;
	}

	public class UserContractGroup {
		[Tag( 1 )] public int UserID;
		[Tag( 2 )] public int GroupID;
	}

	public class UserSoftware : IEquatable<UserSoftware> {
		[Tag( 1 )] public int UserID;
		[Tag( 2 )] public int SoftwareID;
		[Tag( 3 )] public string AppTitle;
		[Tag( 4 )] public string KeyToken;
		[Tag( 5 )] public bool Enabled;

		#region IEquatable<UserSoftware> Members
		/// <summary>
		/// Equal when AppTitle and KeyToken match by ordinal comparison, two nulls counting as
		/// equal; UserID, SoftwareID and Enabled are ignored.
		/// </summary>
		public bool Equals(UserSoftware other) {
			return other != null && string.Equals(this.AppTitle, other.AppTitle) && 
				string.Equals(this.KeyToken, other.KeyToken);
		}
		#endregion
	}
}
