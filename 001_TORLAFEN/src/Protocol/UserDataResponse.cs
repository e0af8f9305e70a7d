/*
 * Declares a response message whose fields are tagged for ProtoSharp serialisation: collections at
 * tags 100–110, change fields at 10–12, and a subscription at 20.
 */
using System.Collections.Generic;
using ProtoSharp.Core;

namespace TORLAFEN.Protocol
{
  public class UserDataResponse
  {
    /// <summary>
    /// Tag numbers identify fields in the encoded data, so changing one breaks compatibility with
    /// the other end.
    /// </summary>
    [Tag(100)]
    public List<TORLAFEN.Data.User> Users;
    [Tag(101)]
    public List<TORLAFEN.Data.Account> Accounts;
    [Tag(102)]
    public List<TORLAFEN.Data.CommissionRecord> Commissions;
    [Tag(103)]
    public List<TORLAFEN.Data.UserProperty> Properties;
    [Tag(104)]
    public List<TORLAFEN.Data.UserRelation> Relations;
    [Tag(105)]
    public List<TORLAFEN.Data.UserChannel> Channels;
    [Tag(106)]
    public List<TORLAFEN.Data.UserContractGroup> ContractGroups;
    [Tag(107)]
    public List<TORLAFEN.Data.UserPitGroup> PitGroups;
    [Tag(108)]
    public List<TORLAFEN.Data.UserSoftware> Software;
    [Tag(109)]
    public List<TORLAFEN.Data.AccountClearer> Clearers;
    [Tag(110)]
    public List<TORLAFEN.Data.ExternalAccountCredentials> ExternalAccountCredentials;
    [Tag(10)]
    public ChangeType ChangeType;
    [Tag(11)]
    public TORLAFEN.Data.User ChangedUser;
    [Tag(12)]
    public TORLAFEN.Data.Account ChangedAccount;
    [Tag(20)]
    public TORLAFEN.Data.SubscriptionRec Subscription;
  }
}
