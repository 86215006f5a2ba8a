// Stands in for the Internet Explorer interop assemblies (SHDocVw's shell windows, mshtml's document
// and frames) with only the members addinMeldeRo's Sage add-in calls (Sage.showContactIE, setting
// ShowContactIE=1). There is no Internet Explorer on this machine: the shell's window list holds
// no browser window, so the add-in finds no Sage CRM frame and answers as its code says.
using System.Collections;
using System.Collections.Generic;

namespace SHDocVw
{
	/// <summary>A browser window of the shell.</summary>
	public interface InternetExplorer
	{
		string LocationURL { get; }
		object Document { get; }
		int HWND { get; }
	}

	/// <summary>The shell's open browser windows: none here.</summary>
	public class ShellWindows : IEnumerable
	{
		private readonly List<InternetExplorer> windows = new List<InternetExplorer>();

		public int Count { get { return windows.Count; } }

		public IEnumerator GetEnumerator() { return windows.GetEnumerator(); }
	}
}

namespace mshtml
{
	public interface IHTMLLocation
	{
		string href { get; set; }
		string search { get; }
	}

	public interface HTMLWindow2
	{
		string name { get; }
		IHTMLLocation location { get; }
	}

	public interface FramesCollection
	{
		int length { get; }
		object item(ref object pvarIndex);
	}

	public interface IHTMLDocument2
	{
		FramesCollection frames { get; }
	}

	public interface HTMLDocument : IHTMLDocument2
	{
	}
}
