/*
 * Tagged record of an order reaching a new state, with comments and timestamp.
 */
using ProtoSharp.Core;
using System;

namespace TORLAFEN.Data {
	/// <summary>
	/// OMS trace
	/// </summary>
	public class State : OrderChild {
		[Tag( 3 )] public OrderState NewState;
		[Tag( 4 )] public string Comments;
		[Tag( 5 )] public DateTime Timestamp;
	}
}
