using System;
using System.Collections.Generic;

using TORLAFEN.Data;

using ProtoSharp.Core;

namespace TORLAFEN.Protocol {
	// client expects new account load event in form of AccountRequest message.
	// It rejects generic Account as a message entity, while in all other places
	// account data is serialized and deserialzied as plain Account.
	// Have to define a class for this or modify client code accordingly
	public class AccountRequest {
		[Tag( 1 )] public AccountOperation Operation;
		[Tag( 2 )] public Account Account;
		[Tag( 3 )] public Balance Balance;
		[Tag( 4 )] public Position Position;
		[Tag( 5 )] public Account OldAccount;
		[Tag( 6 )] public CurrencyRate CurrencyRate;
		[Tag( 7 )] public CompoundPositionGroup CompoundPositionGroup = null;
		/// <summary>
		/// Not generated
		/// </summary>
		[Tag( 10 )] public ProviderLoadingState LoadingState;

		[Tag( 104 )] public List<Margin> Margins;
		[Tag( 105 )] public ExternalAccountCredentials ExternalAccountCredentials;
		[Tag( 106 )] public List<AccountRiskLimit> AccountRiskLimits;
		[Tag( 107 )] public List<ContractRiskLimit> ContractRiskLimits;
		[Tag( 108 )] public Int32 ContractID;


		[Tag(1000)]	public AccountData AccountData;
	}

	public class AccountData {
		[Tag(100)] public List<Account> Accounts;  
		[Tag(101)] public List<Balance> Balances;
		[Tag(102)] public List<Position> Positions;
		[Tag(103)] public List<ClearingHouse> ClearingHouses;
		[Tag(104)] public List<Margin> Margins;
		[Tag(105)] public List<ExternalAccountCredentials> ExternalAccountCredentials;
		[Tag(106)] public List<CurrencyRate> CurrencyRates;
		[Tag(107)] public List<CompoundPositionGroup> CompoundPositionGroups = null;
		[Tag(108)] public Int32 CompoundPositionGroupMaxID = 0;
	}
}
