using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace CRM.Tests
{
	/// <summary>Starts (or reuses) the CRM database and its DSNs: stubs/CRMDb/start.sh; puts the stand-ins'
	/// URL handler (stubs/CRMInterop/xdg-open) on the PATH first, as Mono looks for it once.</summary>
	public class DbFixture
	{
		public static readonly string Root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", ".."));

		public DbFixture()
		{
			Environment.SetEnvironmentVariable("PATH", Path.Combine(Root, "stubs", "CRMInterop") + ":" + Environment.GetEnvironmentVariable("PATH"));
			Process p = Process.Start(new ProcessStartInfo("bash", Path.Combine(Root, "stubs", "CRMDb", "start.sh")) { UseShellExecute = false });
			p.WaitForExit();
			Assert.Equal(0, p.ExitCode);
		}
	}

	[CollectionDefinition("CRMDb")]
	public class DbCollection : ICollectionFixture<DbFixture> { }
}
