using System;
using System.Collections.Generic;
using ProtoSharp.Core;

namespace TORLAFEN.Data {
	public class Trader : IDEntity {
		[Tag( 2 )] public String Name;
		[Tag( 3 )] public int CategoryID;
		/// <summary>
		/// List of this trader accounts
		/// </summary>
		[Tag( 4 )] public List<Account> Accounts;
		[Tag( 5 )] public List<UserProperty> Props;
	}
}
