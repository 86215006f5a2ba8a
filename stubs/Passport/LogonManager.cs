// A stand-in for the CRM SDK sample's Windows Live ID (Passport) sign-in, Microsoft.Crm.Passport.Sample.LogonManager,
// which wraps the Windows-only IDCRL native library. That library can't be had here, so Logon fails as the sample
// does without it: CRM Online's sign-in ends in this exception (README: followed through the code, not run).
using System;

namespace Microsoft.Crm.Passport.Sample
{
	public class LogonManager
	{
		public string Logon(string userName, string password, string partner, string policy, string environment)
		{
			throw new DllNotFoundException("msidcrl40.dll");
		}
	}
}
