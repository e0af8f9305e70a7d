/*
 * Bundles configuration lists into one tagged message: categories, pit groups, channels, pit
 * routes, contract fees and routes, plus an OsmAlgoList string.
 */
using System.Collections.Generic;

using TORLAFEN.Data;

using ProtoSharp.Core;

namespace TORLAFEN.Protocol {
	public class ConfigData {
		[Tag( 101 )] public List<Category> Categories;
		[Tag( 102 )] public List<PitGroup> PitGroups;
		[Tag( 103 )] public List<Channel> Channels;
		[Tag( 104 )] public List<PitRoute> PitRoutes;
		[Tag( 106 )] public List<ContractFee> ContractFees;
		[Tag( 107 )] public List<Route> Routes;
		[Tag( 108 )] public string OsmAlgoList;
	}
}
