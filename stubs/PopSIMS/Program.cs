// Stand-in for PopSIMS.net.exe and the SIMS .net program's window (outside code, not the vendor's).
//   PopSIMS.net.exe <hwnd> <id>   looks the record up in the SIMS API stand-in's data file and writes
//                                 "show <id> <name> in <hwnd>" to $POPSIMS_LOG (default PopSIMS.log in the temp folder)
//   PopSIMS.net.exe --window      opens the window "SIMS .net: <school>" that addinCRM's SIMS looks for,
//                                 showing the last record shown, until it is closed or killed
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Linq;

namespace PopSIMS
{
	static class Program
	{
		static string LogFile { get { return Environment.GetEnvironmentVariable("POPSIMS_LOG") ?? Path.Combine(Path.GetTempPath(), "PopSIMS.log"); } }

		[STAThread]
		static int Main(string[] args)
		{
			XElement data = XElement.Load(SIMSApi.Session.DataFile);
			if (args.Length == 1 && args[0] == "--window")
			{
				Label shown = new Label { Dock = DockStyle.Fill, Text = "SIMS .net stand-in" };
				Form form = new Form { Text = "SIMS .net: " + (string)data.Element("School").Attribute("Name"), Width = 360, Height = 120 };
				form.Controls.Add(shown);
				Timer timer = new Timer { Interval = 500, Enabled = true };
				timer.Tick += delegate { if (File.Exists(LogFile)) shown.Text = File.ReadLines(LogFile).LastOrDefault() ?? ""; };
				Application.Run(form);
				return 0;
			}
			if (args.Length != 2) return 2;
			XElement r = data.Descendants("Record").FirstOrDefault(x => (string)x.Attribute("Id") == args[1]);
			if (r == null)
			{
				File.AppendAllText(LogFile, "no record " + args[1] + Environment.NewLine);
				return 1;
			}
			string name = (string)r.Attribute("Name") ?? ((string)r.Attribute("Forename") + " " + (string)r.Attribute("Surname"));
			File.AppendAllText(LogFile, "show " + args[1] + " " + name + " in " + args[0] + Environment.NewLine);
			return 0;
		}
	}
}
