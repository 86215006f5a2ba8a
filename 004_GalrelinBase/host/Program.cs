using System;
using System.Collections;
using System.IO;
using System.Reflection;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;
using System.Runtime.Serialization.Formatters;
using System.Threading;

namespace Galrelin
{
	/// <summary>The host: loads Galrelin.&lt;Name&gt;.dll beside it and publishes its Galrelin.&lt;Name&gt;.Addin (a
	/// Galrelin.Base.Addin) as the well-known object of that name on the IPC channel UC.Galrelin.&lt;guid&gt;.
	/// It runs until the add-in's unloadAndExit ends it, or until the program that started it is gone.</summary>
	static class Program
	{
		static int Main(string[] args)
		{
			if (args.Length < 2)
			{
				Console.Error.WriteLine("usage: Galrelin.exe <guid> <Name>");
				return 2;
			}
			string uri = "Galrelin." + args[1] + ".Addin";
			Assembly addin = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Galrelin." + args[1] + ".dll"));
			IDictionary props = new Hashtable();
			props["portName"] = "UC.Galrelin." + args[0];
			ChannelServices.RegisterChannel(new IpcServerChannel(props, new BinaryServerFormatterSinkProvider { TypeFilterLevel = TypeFilterLevel.Full }), false);
			RemotingConfiguration.RegisterWellKnownServiceType(addin.GetType(uri, true), uri, WellKnownObjectMode.Singleton);
			string parent = Parent();
			while (parent == null || Parent() == parent) Thread.Sleep(1000);
			return 0;
		}

		/// <summary>The id of the process that started this one, where the system tells it (/proc): a
		/// process whose parent ends is given another.</summary>
		private static string Parent()
		{
			try
			{
				string stat = File.ReadAllText("/proc/self/stat");
				return stat.Substring(stat.LastIndexOf(')') + 2).Split(' ')[1];
			}
			catch (IOException) { return null; }
			catch (UnauthorizedAccessException) { return null; }
		}
	}
}
