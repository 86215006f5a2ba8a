/*
 * Connects the contacts add-in to a database file through the Jet OLE DB provider and hands its
 * records to the host cache one at a time. initialize builds the connection from the configured
 * Path, load opens it and unload closes it, so the cache methods only work between load and
 * unload. cacheStart clones the configured entity list, takes its first entry off and opens a
 * reader for it. Each cacheRecord call then reads the next row, moving on to the next entity when
 * a reader runs dry, and reports Eof=1 when no entities remain. cacheStop releases the reader and
 * clears the shared cache fields.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Drawing;
using System.Windows.Forms;
using System.IO;

using UCClient.Interfaces;

namespace addinCRM
{
	public class _SalesBase: ContactsBase, IDeviceContacts
	{
		private const string QUERY_COMPANIES =
			"";

		private const string QUERY_CONTACTS =
			"";

		/// <summary>
		/// Created in initialize and opened in load; the cache readers all run on this one
		/// connection.
		/// </summary>
		private OleDbConnection odcDatabase = null;

		//
		//cache related variables
		//
		UCClient.dbPacket cacheEntities = null;
		/// <summary>
		/// Name of the entity whose reader is open, passed with each row so the row can be mapped
		/// for that entity.
		/// </summary>
		string cacheEntity = null;
		/// <summary>
		/// Reader shared by cacheStart, cacheRecord and cacheStop; null means no cache pass is
		/// running.
		/// </summary>
		OleDbDataReader cacheRecs = null;

		#region IDeviceRef properties

		//
		//configuration information for type=Config only
		//special case key 'entities' is list of Entity with name=PRI1 for each selectable entity (PRI1 is active)
		//
		protected override UCClient.dbPacket m_configurationControls
		{
			//
			//dynamically generated configuration control structure
			//
			get
			{
				return (null);
			}
		}

		//
		//display a config dialog to update
		//
		protected override DialogResult configure(ref UCClient.dbPacket cfg)
		{
			using (frmCfgSalesBase dlg = new frmCfgSalesBase())
			{
				dlg.Config = cfg;
				DialogResult rc = dlg.ShowDialog();
				// The edited config is copied back only on OK, so a cancelled dialog leaves cfg as
				// it was.
				if (rc == System.Windows.Forms.DialogResult.OK)
				{
					cfg = dlg.Config;
				}
				return (rc);
			}
		}

		#endregion

		#region imports from IDevice

		protected override Image icon16
		{
			get { return (addinCRM.Properties.Resources.SalesBase16.ToBitmap()); }

		}

		protected override Image icon32
		{
			get { return (addinCRM.Properties.Resources.SalesBase32.ToBitmap()); }
		}

		protected override string name
		{
			get { return ("Integrate SalesBase"); }
		}

		protected override Image getPicture(string type, string state)
		{
			return (null);
		}

		protected override Object getProperty(string name)
		{
			// Names are matched case-insensitively, and any unknown name yields null.
			switch (name.ToLower())
			{
				case "cfgsalesbase":
					return (null);

				case "capabilities":
					return (new UCClient.dbPacket("Capabilities", "Cache=Yes"));

				case "beta":
					return (true);

				default:
					return (null);
			}
		}

		protected override void initialize()
		{
			// A missing Path gives an empty Data Source; nothing is opened until load runs.
			odcDatabase = new System.Data.OleDb.OleDbConnection(
				string.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Mode=1",
				m_config.get_Value("Path", "")));
		}

		protected override void unload()
		{
			if ((odcDatabase != null) && (odcDatabase.State == System.Data.ConnectionState.Open))
			{
				odcDatabase.Close();
			}
		}

		protected override void load()
		{
			odcDatabase.Open();
		}

		protected override void cacheStop()
		{
			if (cacheRecs != null)
			{
				if (!cacheRecs.IsClosed)
				{
					cacheRecs.Close();
				}

				cacheRecs.Dispose();
				cacheRecs = null;
			}
			cacheEntities = null;
			cacheEntity = null;
		}

		protected override void cacheStart()
		{
			//
			//copy entities (destroy on read) - real list is cached
			//
			cacheEntities = m_config.get_SubPacket("entities", false).Clone();
			cacheEntity = null;
			cacheRecs = null;

			//
			//fetch first entity and open a cursor
			//
			cacheEntity = cacheEntities.SubPackets[0].Name;
			// Taking the entry off turns the remaining list into the queue that cacheRecord works
			// through.
			cacheEntities.SubPackets[0].RemoveFromParent();

			// An entity other than contacts or companies opens no reader, so cacheRecs stays null
			// and cacheRecord answers WRONGSTATE.
			switch (cacheEntity.ToLower())
			{
				case "contacts":
					{
						string strQuery = QUERY_CONTACTS;
						OleDbCommand occCompany = new System.Data.OleDb.OleDbCommand(strQuery, odcDatabase);
						cacheRecs = occCompany.ExecuteReader();
					}
					break;

				case "companies":
					{
						string strQuery = QUERY_COMPANIES;
						OleDbCommand occCompany = new System.Data.OleDb.OleDbCommand(strQuery, odcDatabase);
						cacheRecs = occCompany.ExecuteReader();
					}
					break;
			}
		}

		protected override UCClient.dbResult cacheRecord()
		{
			
			if (cacheRecs == null)
			{
				return new UCClient.dbResult("FAILURE", "WRONGSTATE", "Cache is not initialized");
			}

			//
			//fetch next record (or next entity or return eof)
			//
			while (!cacheRecs.Read())
			{
				//
				//this cursor is eof
				//
				if (cacheEntities.SubPackets.Count == 0)
				{
					//
					//eof of all
					//
					cacheRecs.Close();
						// The reader is closed but left set; cacheStop still disposes it and
						// clears the field.
						return (new UCClient.dbResult(UCClient.Constants.Result.SUCCESS, new UCClient.dbValues("Eof=1")));
				}

				//
				//close the current entities cursor
				//
				cacheRecs.Close();

				//
				//fetch next entity and open a cursor
				//
				cacheEntity = cacheEntities.SubPackets[0].Name;
				// The loop re-reads because a new reader can also be empty: with entities contacts
				// then companies and no contact rows, the first Read fails, companies is opened,
				// and its first row is returned.
				cacheEntities.SubPackets[0].RemoveFromParent();

				switch (cacheEntity.ToLower())
				{
					case "contacts":
					// Unlike cacheStart, any unrecognised entity name here falls back to the
					// contacts query.
					default:
						{
							string strQuery = QUERY_CONTACTS;
							OleDbCommand occCompany = new System.Data.OleDb.OleDbCommand(strQuery, odcDatabase);
							cacheRecs = occCompany.ExecuteReader();
						}
						break;

					case "companies":
						{
							string strQuery = QUERY_COMPANIES;
							OleDbCommand occCompany = new System.Data.OleDb.OleDbCommand(strQuery, odcDatabase);
							cacheRecs = occCompany.ExecuteReader();
						}
						break;
				}
			}

			return (new UCClient.dbResult(UCClient.Constants.Result.SUCCESS, getContactForCache(cacheRecs, cacheEntity)));
		}
		#endregion

		#region local implementation

		private UCClient.dbPacket getContactForCache(OleDbDataReader rec, string entity)
		{
			return (null);
		}
		#endregion

		#region imports from IDeviceContacts

		protected override UCClient.dbResult find(UCClient.dbPacket vars)
		{
			return (null);
		}

		protected override UCClient.dbPacket getContactData(string id)
		{
			return (null);
		}

		protected override UCClient.dbResult actShowContact(string id)
		{
			return (errSuccess);
		}

		#endregion
	}
}
