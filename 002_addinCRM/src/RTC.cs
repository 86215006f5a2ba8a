/*
 * A contacts plugin that looks up callers through a web service and opens an external program to
 * show a contact. initialize creates the service client and points it at the configured
 * ServiceURL, so find and findByTel depend on it having run; unload drops the client. find reads
 * Telephone or Who/Where/What from the request and returns matches nested as packet, then
 * Entities, then one entry per match. The DDI configuration value goes both to the service's
 * customer lookup and to the external program.
 */
using System;
using System.Drawing;
using UCClient;

namespace addinCRM
{
    public class  RTC : ContactsBase 
    {
		private UCClient.dbPacket		_configControls;
		private cfgRTC					pageRTC;
		private wsRTC.Service1			service;

		protected override Image icon16		{get {return (addinCRM.Properties.Resources.RTC16.ToBitmap());}}
		protected override Image icon32		{get {return (addinCRM.Properties.Resources.RTC32.ToBitmap());}}


		/// <summary>
		/// Returns def when the node is null or the query matches nothing; otherwise returns the
		/// inner text of the first match.
		/// </summary>
		private string xmlGetInnerText (System.Xml.XmlNode nod, string query, string def)
		{
			if (nod == null)
				return (def);
			if (nod.SelectSingleNode (query) == null)
				return (def);

			return (nod.SelectSingleNode (query).InnerText);
		}

		#region overrides
		protected override string name
		{
			get {return "RealTime Communications";}
		}
		protected override UCClient.dbPacket m_configurationControls
		{
			get 
			{
				// Built on first read and reused; its single page Id cfgRTC is the name
				// getProperty answers with the configuration page.
				if (_configControls == null)
				{
					_configControls = new dbPacket(XmlHelper.StringToElement(@"<ConfigurationControls><Page1><Id>cfgRTC</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
				}
				return _configControls;
			}
		}
		protected override dbResult actShowContact (string id)
		{
			// "#" is the Id that find gives to search-string results, so those entries cannot be
			// opened here.
			if (id == "#")
			{
				AddLogRow("Cannot show contact, no valid id specified");
				System.Windows.Forms.MessageBox.Show("Contacts cannot be shown from here", "RealTime Communications", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);		
				return new dbResult ("FAILURE", "UNDERLYING", "No ID to show");
			}

			string myPath = System.IO.Path.Combine (Environment.GetFolderPath (Environment.SpecialFolder.ProgramFiles), "Real Time", "Link System", "RTCCTI.exe");
			if (!System.IO.File.Exists (myPath))
			{
				AddLogRow("Cannot show contact, file does not exist: " + myPath);
				return new dbResult ("FAILURE", "UNDERLYING", "Could not find RTCCTI.exe");
			}

			// Arguments are the DDI setting, a space, then the id; DDI "100" and id "0123456" give
			// "100 0123456".
			System.Diagnostics.Process.Start(myPath,string.Format ("{0} {1}", ((string) m_config.get_Value ("DDI", ""))					,	id			));	
			return (errSuccess);
			
		}
		protected override System.Windows.Forms.DialogResult configure (ref UCClient.dbPacket cfg)
		{
			frmCfgRTC frm = new frmCfgRTC();
			frm.Config = cfg;
			System.Windows.Forms.DialogResult ret = frm.ShowDialog();
			// cfg is replaced only when the dialog returns OK, so a cancel leaves the caller's
			// configuration unchanged.
			if (ret == System.Windows.Forms.DialogResult.OK)
				cfg = frm.Config;
			return ret;

		}
		protected override UCClient.dbResult find(dbPacket vars)
		{
			string			digits = "", who, where, what;
			char			ch;
			// Keeps only ASCII digits, so "(01) 234-56" becomes "0123456"; an empty digit string
			// sends the request to the text search instead.
			for (int i=0;i<(((string)vars.get_Value("Telephone","")).Length);i++)
			{
				ch=((string)vars.get_Value("Telephone","")) [i];
				if (ch >= '0' && ch <= '9')
					digits += ch;
			}

			who = (string)vars.get_Value ("Who", "");
			where = (string)vars.get_Value ("Where", "");
			what = (string)vars.get_Value ("What", "");

			// MaxRows defaults to 1 and limits only the text search; a value of zero or less never
			// reaches zero in the countdown, so every row is kept.
			int max = Convert.ToInt32 (vars.get_Value ("MaxRows", 1));
			UCClient.dbPacket dbc = null;
			UCClient.dbPacket dbt = null;
			if (digits != "")
			{
				dbt = findByTel (digits);
				if (dbt == null)
				{
					return new dbResult("FAILURE", "DATAERROR", "No results");
				}
				if (dbc == null) dbc = new dbPacket("Entities", "");
				dbc.SubPackets.Add(dbt);
			}
			else
			{
				// The first non-empty of Who, Where and What is the only text searched.
				string str = who;
				if (str == "")
					str = where;
				if (str == "")
					str = what;
				if (str == "")
					return new dbResult("FAILURE", "MISSINGPARAMETER", "Nothing to search for");

				wsRTC.dSet ds = service.GetContactsFromSearchString (str);
				foreach (wsRTC.dSet.PhoneSearchRow row in ds.PhoneSearch)
				{
					dbt = new dbPacket("contact");

					dbt.set_Value("Id", null, "#");
					dbt.set_Value("ContactName", null, (string) row ["Name"]);
					dbt.set_Value("CompanyName", null, "");
					// An empty name marks the entry as a Company, otherwise a Contact.
					dbt.set_Value("ContactType", null, dbt.get_Value("ContactName", null).ToString() == "" ? "Company" : "Contact");
			
					dbt.set_Value("Telephone\\Phone", null, (string)row["Telephone"]);
					dbt.set_Value("Email", null, (string)row["Email"]);
					dbt.set_Value("Address\\Business\\Town", null, (string)row["Town"]);

					if (dbc == null) dbc = new dbPacket("Entities", "");
					dbc.SubPackets.Add(dbt);

					max--;
					if (max == 0)
						break;
				}

			}
			// Reached when the text search returned no rows.
			if (dbc == null)
				return new dbResult("FAILURE", "DATAERROR", "No results");


			
			dbt = new dbPacket("packet", "");
			dbt.SubPackets.Add (dbc);
			return new dbResult("SUCCESS", dbt);
		}
		private dbPacket findByTel (string tel)
		{
			string nam = "";
			// A service exception is logged and then handled like an empty name, so find reports
			// no results.
			try {nam = service.GetCustomer (((string) m_config.get_Value("DDI", "")),tel);}
			catch (Exception ex)
			{
				AddLogRow("Tel search failed: " + ex.Message);
			}
			
			if (nam == "")
			{
				return null;
			}
			
			dbPacket ret = new dbPacket("customer");
			// The digits double as the Id, which actShowContact later passes to the external
			// program.
			ret.set_Value ("Id", null, tel);
			ret.set_Value ("Telephone\\Phone", null, tel);
			ret.set_Value ("CompanyName", null, nam);
			ret.set_Value ("ContactType", null, "Company");

			return ret;
		}
		protected override object getProperty (string name)
		{
			// Names are matched case-insensitively; any other name returns null.
			switch (name.ToLower())
			{
				case "cfgrtc":				// PLUGIN HAS A CONFIGURATION WITH THIS NAME
					if (pageRTC == null) pageRTC = new cfgRTC();
					return pageRTC;

				case "capabilities":		// plugin has capabilities
					return (new dbPacket ("Capabilities", "Cache=No"));
			}

			return null;
		}
		protected override void initialize()
		{
			service = new addinCRM.wsRTC.Service1();
			// Keeps the client's built-in URL when ServiceURL is not configured.
			service.Url = ((string)m_config.get_Value("ServiceURL", service.Url));
		}
		protected override void load ()
		{
		}
		protected override void unload ()
		{
			service = null;
		}
		#endregion

    }
}
