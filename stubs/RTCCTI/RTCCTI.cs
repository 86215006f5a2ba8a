// A stand-in for RealTime Communications' RTCCTI.exe ("<DDI> <id>": shows that caller in the RTC
// client): it writes the call to $CRMINTEROP_LOG (default CRMInterop.log in the temp folder).
using System;
using System.IO;

static class RTCCTI
{
	static void Main(string[] args)
	{
		string log = Environment.GetEnvironmentVariable("CRMINTEROP_LOG") ?? Path.Combine(Path.GetTempPath(), "CRMInterop.log");
		File.AppendAllText(log, "RTCCTI " + string.Join(" ", args) + Environment.NewLine);
	}
}
