// The example's accounts (alice and bob), as the application's accounting service.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;

using Torvalix.BusinessObjects.Account;
using Torvalix.BusinessObjects.Common;

/// <summary>
/// Account ids are looked up with the dictionary's default comparer, which is case-sensitive, so
/// "Alice" finds no account while "alice" does.
/// </summary>
public class ExampleAccounting : IAccountingService
{
	private static readonly Dictionary<string, string[]> Accounts = new Dictionary<string, string[]>
	{
		// password, display name, e-mail address
		{ "alice", new string[] { "alice-pw", "Alice Archer", "alice@example.com" } },
		{ "bob", new string[] { "bob-pw", "Bob Baker", "bob@example.com" } },
	};

	public bool Validate(OsaCredentials credentials)
	{
		string[] account;
		// The && stops at an unknown id, so account[0] is read only for a known one. A device that
		// sent no password property gives null here, which never equals a stored password, so such
		// credentials fail.
		return Accounts.TryGetValue(credentials.AccountId, out account) && account[0] == credentials.Properties["password"];
	}

	public void GetAccountInfo(string accountId, out NameValueCollection metadata)
	{
		// Null tells the caller there is no such account; OsaAccountManager.GetAccount then
		// returns null instead of an account.
		metadata = null;
		string[] account;
		if (Accounts.TryGetValue(accountId, out account))
		{
			metadata = new NameValueCollection();
			metadata.Add("login-name", accountId);
			metadata.Add("display-name", account[1]);
			metadata.Add("email-address", account[2]);
		}
	}

	// bob may not scan.
	public void GetAcl(string accountId, string deviceId, OsaAcl acl)
	{
		if (accountId == "bob")
		{
			// Only the scan entry is changed, and only for bob. Every other entry, and the whole
			// list for any other account, stays as the device's list had it.
			acl["scan"] = "false";
		}
	}

	// alice may print 100 pages and copy 50.
	public void GetLimits(string accountId, OsaJobSettings settings, OsaLimitsFeature[] features)
	{
		foreach (OsaLimitsFeature feature in features)
		{
			// Each feature is checked on its own. For alice with Print, Copy and Scanner features,
			// Print gets pages=100, Copy gets pages=50, and Scanner is left untouched.
			if (accountId == "alice" && feature.Name == FeatureLimitsNameEnum.Print)
			{
				feature.Limits["pages"] = "100";
			}
			else if (accountId == "alice" && feature.Name == FeatureLimitsNameEnum.Copy)
			{
				feature.Limits["pages"] = "50";
			}
		}
	}
}
