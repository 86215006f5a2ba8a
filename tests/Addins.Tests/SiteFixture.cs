using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace Addins.Tests
{
	/// <summary>Starts the stand-in directory site (stubs/DirSite) on a free loopback port; its
	/// xdg-open (the browser that ShowContact starts) goes on the PATH and fetches through it.</summary>
	public class SiteFixture : IDisposable
	{
		public readonly string Proxy;
		private readonly Process process;
		private readonly string path = Environment.GetEnvironmentVariable("PATH");

		public SiteFixture()
		{
			TcpListener l = new TcpListener(IPAddress.Loopback, 0);
			l.Start();
			int port = ((IPEndPoint)l.LocalEndpoint).Port;
			l.Stop();
			string bin = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "stubs", "DirSite", "bin"));
			process = Process.Start(new ProcessStartInfo("mono", string.Format("\"{0}\" --quiet --port {1}", Path.Combine(bin, "DirSite.exe"), port)) { UseShellExecute = false });
			Proxy = "127.0.0.1:" + port;
			Environment.SetEnvironmentVariable("PATH", bin + ":" + Environment.GetEnvironmentVariable("PATH"));
			Environment.SetEnvironmentVariable("http_proxy", "http://" + Proxy);
			for (DateTime end = DateTime.Now.AddSeconds(20); ; Thread.Sleep(200))
			{
				try { new TcpClient("127.0.0.1", port).Close(); break; }
				catch { if (DateTime.Now > end) throw; }
			}
		}

		/// <summary>The addresses the site was asked for so far, one a line.</summary>
		public string Log()
		{
			WebClient client = new WebClient { Proxy = new WebProxy(Proxy) };
			return client.DownloadString("http://dirsite/log");
		}

		public void Dispose()
		{
			try { process.Kill(); } catch { }
			Environment.SetEnvironmentVariable("PATH", path);
			Environment.SetEnvironmentVariable("http_proxy", null);
		}
	}
}
