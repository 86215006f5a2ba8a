using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;
using UCClient;

// the fixtures set PATH and BROWSER_LOG for the whole process: one test class at a time
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace Melde.Tests
{
	/// <summary>Starts the stand-in web CRM site (stubs/CRMSite) on a free loopback port; its
	/// xdg-open (the browser ShowContact starts) go on the PATH and fetch the page shown.</summary>
	public class CRMSiteFixture : IDisposable
	{
		public readonly string Url;
		private readonly Process process;
		private readonly string path = Environment.GetEnvironmentVariable("PATH");
		private readonly string browserLog = Path.GetTempFileName();

		public CRMSiteFixture()
		{
			TcpListener l = new TcpListener(IPAddress.Loopback, 0);
			l.Start();
			int port = ((IPEndPoint)l.LocalEndpoint).Port;
			l.Stop();
			string bin = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "stubs", "CRMSite", "bin"));
			process = Process.Start(new ProcessStartInfo("mono", string.Format("\"{0}\" --quiet --port {1}", Path.Combine(bin, "CRMSite.exe"), port)) { UseShellExecute = false });
			Url = "http://127.0.0.1:" + port;
			// the CRMs are separate hosts, the stand-in one: as many connections to it as to all of them
			ServicePointManager.DefaultConnectionLimit = 20;
			Environment.SetEnvironmentVariable("PATH", bin + ":" + path);
			Environment.SetEnvironmentVariable("BROWSER_LOG", browserLog);
			for (DateTime end = DateTime.Now.AddSeconds(20); ; Thread.Sleep(200))
			{
				try { new TcpClient("127.0.0.1", port).Close(); break; }
				catch { if (DateTime.Now > end) throw; }
			}
		}

		/// <summary>The addresses the site was asked for so far, one a line.</summary>
		public string Log()
		{
			return new WebClient().DownloadString(Url + "/log");
		}

		/// <summary>The addresses the stand-in browser was given so far, one a line.</summary>
		public string Shown()
		{
			return File.ReadAllText(browserLog);
		}

		/// <summary>Waits until the browser was given an address that holds the text.</summary>
		public bool Asked(string text)
		{
			for (DateTime end = DateTime.Now.AddSeconds(10); DateTime.Now < end; Thread.Sleep(200))
				if (Shown().Contains(text)) return true;
			return false;
		}

		/// <summary>What an add-in's own settings dialog saves: "Key=value" fills its box (text or combo), a bare name ticks a check box.</summary>
		public static dbPacket Save(Form dialog, params string[] settings)
		{
			dynamic d = dialog;
			d.Config = new dbPacket("Configuration", "");
			foreach (string s in settings)
			{
				if (!s.Contains("=")) { ((CheckBox)dialog.Controls.Find("chk" + s, true)[0]).Checked = true; continue; }
				string key = s.Substring(0, s.IndexOf('='));
				Control[] box = dialog.Controls.Find("txt" + key, true);
				(box.Length > 0 ? box[0] : dialog.Controls.Find("cbo" + key, true)[0]).Text = s.Substring(s.IndexOf('=') + 1);
			}
			return d.Config;
		}

		public void Dispose()
		{
			try { process.Kill(); } catch { }
			Environment.SetEnvironmentVariable("PATH", path);
			Environment.SetEnvironmentVariable("BROWSER_LOG", null);
			File.Delete(browserLog);
		}
	}
}
