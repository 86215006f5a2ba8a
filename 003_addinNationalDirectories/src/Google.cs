/*
 * Searches a Google Maps web endpoint for businesses and turns the JSON markers it returns into
 * dbPacket contact records. find picks a country host from the countries table that load fills,
 * keeps only the digits of the telephone, and passes everything to findGoogleMaps. findGoogleMaps
 * builds the query, downloads the reply and walks it with the small hand-written helpers
 * jsonSelectValue, jsonGetArray and jsonUnescape, then keeps each record that testResult accepts
 * until MaxRows are collected. initialize may replace the process-wide default proxy, which both
 * getPicture and findGoogleMaps read, and load must run before find because countries is null
 * until then. Cache operations and getContactData throw NotSupportedException, and getProperty
 * reports Cache=No.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using System.Drawing;
using UCClient;
using System.IO;
using System.Net;
using System.Web;

namespace addinNationalDirectories
{
	public class Google : ContactsBase
	{
		#region Properties
		/// <summary>
		/// Places16 is converted with ToBitmap on every read, so each access yields a new Image
		/// object.
		/// </summary>
		protected override Image icon16
		{
			get { return addinNationalDirectories.Properties.Resources.Places16.ToBitmap(); }
		}

		protected override Image icon32
		{
			get { return addinNationalDirectories.Properties.Resources.Places32.ToBitmap(); }
		}
		#endregion

		/// <summary>
		/// Results come wholly from find, so there is no second lookup by id.
		/// </summary>
		protected override dbPacket getContactData(string id)
		{
			throw new NotSupportedException();
		}

		/// <summary>
		/// The display name goes through trans, so it follows the host's translation.
		/// </summary>
		protected override string name
		{
			get { return trans.Translate("Google Places"); }
		}

		private dbPacket _configControls;
		/// <summary>
		/// Built once from inline XML and then reused; its single page id cfgPoweredByGoogle is the
		/// name that getProperty resolves to the cfgPoweredByGoogle control.
		/// </summary>
		protected override dbPacket m_configurationControls
		{
			get
			{
				if (_configControls == null)
				{
					_configControls = new dbPacket(XmlHelper.StringToElement("<ConfigurationControls><Page1><Id>cfgPoweredByGoogle</Id><Name>Disclaimer - Third Party Content</Name></Page1></ConfigurationControls>"));
				}
				return _configControls;
			}
		}

		/// <summary>
		/// state is treated as an absolute image URL and type is ignored; a relative or malformed
		/// URL, any network error and any body that is not an image all give null.
		/// </summary>
		protected override Image getPicture(string type, string state)
		{
			Uri address;
			if (Uri.TryCreate(state, UriKind.Absolute, out address))
			{
				try
				{
					WebRequest wr = WebRequest.Create(address);
					wr.Proxy = WebRequest.DefaultWebProxy;
					using (WebResponse wresp = wr.GetResponse())
					using (Stream rs = wresp.GetResponseStream())
					{
						// The body is copied into a MemoryStream that is left open, because
						// Image.FromStream needs its stream alive for the life of the image, while
						// the response stream is disposed when the using blocks end.
						MemoryStream ms = new MemoryStream();
						rs.CopyTo(ms);
						ms.Position = 0;
						return Image.FromStream(ms);
					}
				}
				catch
				{
					return null;
				}
			}
			else
			{
				return null;
			}
		}

		/// <summary>
		/// Caching is not offered, matching the Cache=No capability in getProperty, so cacheStop,
		/// cacheStart and cacheRecord all throw.
		/// </summary>
		protected override void cacheStop()
		{
			throw new NotSupportedException();
		}

		protected override void cacheStart()
		{
			throw new NotSupportedException();
		}

		/// <summary>
		/// id is expected to be the place address built in findGoogleMaps. Only absolute http or
		/// https addresses are accepted, so other schemes never reach the shell; vars is ignored.
		/// </summary>
		protected override dbResult actShowContact(string id, dbPacket vars)
		{
			Uri address;
			if (!Uri.TryCreate(id, UriKind.Absolute, out address) ||
				(address.Scheme != Uri.UriSchemeHttp && address.Scheme != Uri.UriSchemeHttps))
			{
				return new dbResult("FAILURE", "DATAERROR", "Invalid address");
			}
			// On Unix the URL is handed to xdg-open; elsewhere Process.Start with the URL opens
			// the default handler.
			if (Environment.OSVersion.Platform == PlatformID.Unix) System.Diagnostics.Process.Start("xdg-open", address.AbsoluteUri); else System.Diagnostics.Process.Start(address.AbsoluteUri);
			return errSuccess;
		}

		protected override dbResult cacheRecord()
		{
			throw new NotSupportedException();
		}

		/// <summary>
		/// No dialog is shown and cfg is left unchanged.
		/// </summary>
		protected override DialogResult configure(ref dbPacket cfg)
		{
			return DialogResult.OK;
		}

		protected override dbResult find(dbPacket vars)
		{
			string url = "";
			string country = "";
			for (int i = 0; i < countries.GetLength(0); i++)
			{
                string host = countries[i, 0];
                if (host.EndsWith(vars.get_Value("CountryCode", m_config.get_Value("CountryCode", "us")).ToString(), StringComparison.CurrentCultureIgnoreCase))
				{
					url = "http://" + host;
					country = countries[i, 1];
                    break;
				}
			}
			// No host in the table ends with "us", so the default code lands here.
			if (url == "")
			{
                url = "http://www.google.com";
                country = "United States of America";
			}

			string tel = "";
			// Only digits are kept, so "+44 (0)20 7946" becomes "44020 7946" without the space,
			// i.e. "440207946".
			foreach (char c in vars.get_Value("Telephone", "").ToString())
			{
				if (c >= '0' && c <= '9') tel += c;
			}
			string who = vars.get_Value("Who", "").ToString();
			string where = vars.get_Value("Where", "").ToString();
			string what = vars.get_Value("What", "").ToString();
			// MaxRows defaults to 1; see findGoogleMaps for how zero or less is treated.
			int maxRows = Convert.ToInt32(vars.get_Value("MaxRows", 1));

            return findGoogleMaps(url, tel, who, what, where, maxRows, country);
		}

		/// <summary>
		/// Compares digits only. Leading zeros are trimmed from a test longer than four digits, and
		/// found matches when it ends with either test. Example: test "020 7946 0000" gives
		/// "2079460000", which "+44 20 7946 0000" (digits "442079460000") ends with. Since
		/// EndsWith("") is true, a blank test or test2 alone also returns true.
		/// </summary>
		private bool telMatch(string found, string test, string test2)
		{
            string digFound = "";
            foreach (char digit in found)
            {
                if (digit >= '0' && digit <= '9') digFound += digit;
            }
            string digTest = "";
            foreach (char digit in test)
            {
                if (digit >= '0' && digit <= '9') digTest += digit;
            }
            string digTest2 = "";
            foreach (char digit in test2)
            {
                if (digit >= '0' && digit <= '9') digTest2 += digit;
            }
            if (digTest == "" && digTest2 == "") return true;
            if (digTest.Length > 4) digTest = digTest.TrimStart(new char[] {'0'});
            if (digTest2.Length > 4) digTest2 = digTest2.TrimStart(new char[] { '0' });
            if (digFound.EndsWith(digTest)) return true;
            if (digFound.EndsWith(digTest2)) return true;
            return false;
		}

		/// <summary>
		/// Splits a JSON array into the raw text of its top-level elements, cutting at commas that
		/// lie outside braces, brackets and quotes. Example: "[{a},{b}]" becomes "{a}" and "{b}",
		/// each still unparsed.
		/// </summary>
		private string[] jsonGetArray(string json)
		{
			if (json == "") return new string[0];
			List<string> privs = new List<string>();
			string testString = json;
			int bracketCount = 0;
			int squareCount = 0;
			int quoteCount = 0;
			int i = 0;
			// When the text starts with '[', the last character is removed as the closing bracket
			// without being checked.
			if (testString[0] == '[')
			{
				testString = testString.Remove(0, 1);
				testString = testString.Remove(testString.Length - 1);
			}
			while (i < testString.Length)
			{
				bracketCount = 0;
				squareCount = 0;
				quoteCount = 0;
				for (; i < testString.Length; i++)
				{
					switch (testString[i])
					{
						case '{': bracketCount++; break;
						case '}': bracketCount--; break;
						case '[': squareCount++; break;
						case ']': squareCount--; break;
						case '"': quoteCount = 1 - quoteCount; break;
						// A backslash before a quote flips quoteCount, and the quote itself flips
						// it back on the next step, so an escaped quote does not end the string.
						case '\\': if (testString[i + 1] == '"') quoteCount = 1 - quoteCount; break;
					}
					if (testString[i] == ',' && bracketCount == 0 && squareCount == 0 && quoteCount == 0)
					{
						privs.Add(testString.Substring(0, i));
						testString = testString.Remove(0, i + 1);
						i = 0;
						break;
					}
				}
			}
			// The tail after the last separating comma is added here. "[]" therefore yields one
			// empty element, while "" yields none because of the early return.
			privs.Add(testString.Substring(0, i));
			return privs.ToArray();
		}

		/// <summary>
		/// Only \xHH sequences are decoded; every other character, including other backslash
		/// escapes, is copied as is. The extra i += 3 plus the loop's i++ skips all four
		/// characters, so "\x26" becomes the single character with code 0x26.
		/// </summary>
		private string jsonUnescape(string escaped)
		{
			string unescaped = "";
			for (int i = 0; i < escaped.Length; i++)
			{
				if (escaped[i] == '\\' && escaped[i+1] == 'x')
				{
					unescaped += (char)(Convert.ToByte(escaped.Substring(i+2, 2), 16));
					i += 3;
				}
				else
				{
					unescaped += escaped[i];
				}
			}
			return unescaped;
		}

        /// <summary>
        /// Follows a slash-separated path such as "latlng/lat" through nested objects. At each
        /// level an outer brace pair is stripped and the "key:value" pairs are scanned. The key is
        /// the raw text before the colon, so it matches only when written exactly like the path
        /// entry, unquoted and without spaces. A missing key returns def.
        /// </summary>
        private string jsonSelectValue(string json, string path, string def)
        {
            string testString = json;
            string propName = "";
            string retVal = "";
            int i = 0;
            int bracketCount = 0;
            int squareCount = 0;
            int quoteCount = 0;

            foreach (string pathEntry in path.Split('/'))
            {
                if (testString[0] == '{')
                {
                    testString = testString.Substring(1, testString.Length - 2);
                }
                while (testString != "")
                {
                    i = testString.IndexOf(':');
                    if (i == -1) return def;
                    propName = testString.Substring(0, i);
                    bracketCount = 0;
                    squareCount = 0;
                    quoteCount = 0;
                    // The value runs from after the colon to the next comma at nesting depth zero
                    // and outside quotes, or to the end of the text.
                    for (i++; i < testString.Length; i++)
                    {
                        switch (testString[i])
                        {
                            case '{': bracketCount++; break;
                            case '}': bracketCount--; break;
                            case '[': squareCount++; break;
                            case ']': squareCount--; break;
                            case '"': quoteCount = 1 - quoteCount; break;
                            case '\\': if (testString[i + 1] == '"') quoteCount = 1 - quoteCount; break;
                        }
                        if (testString[i] == ',' && bracketCount == 0 && squareCount == 0 && quoteCount == 0)
                        {
                            break;
                        }
                    }
                    if (propName == pathEntry)
                    {
                        // On a match the following pairs are cut off and the key and colon
                        // removed, leaving only the value text for the next path entry. Example:
                        // "overlays:{markers:[..]},x:1" with "overlays" leaves "{markers:[..]}".
                        if (i < testString.Length)
                        {
                            testString = testString.Remove(i);
                            testString = testString.Remove(0, testString.IndexOf(':') + 1);
                        }
                        else
                            testString = testString.Remove(0, testString.IndexOf(':') + 1);
                        break;
                    }
                    else
                    {
                        // If the last pair did not match, there is nothing left to search.
                        if (i >= testString.Length) return def;
                        testString = testString.Remove(0, i + 1);
                    }
                }
            }

            // A quoted string value loses its surrounding quotes; objects, arrays and numbers are
            // returned as raw text. Either way \xHH escapes are then decoded.
            if (testString[0] == '"')
            {
                retVal = testString.Substring(1, testString.Length - 2);
            }
            else
            {
                retVal = testString;
            }
            return jsonUnescape(retVal);
        }

		/// <summary>
		/// Queries the maps endpoint on the chosen host and maps each returned marker to a
		/// dbPacket. Errors from GetResponse are not caught here and reach the caller.
		/// </summary>
		private dbResult findGoogleMaps(string url, string tel, string who, string what, string where, int limit, string near)
		{
			dbPacket p;
			// The %20 checks keep single separators between parts. Example: tel "", who "Acme",
			// what "" gives "q=" (no separator after "="), then "Acme", then "%20", so
			// "q=Acme%20". UrlEncode writes spaces as '+', so near "United Kingdom" becomes
			// "United+Kingdom".
			string query = url + "/maps?q=" + tel;
			if (!query.EndsWith("=")) query += "%20";
			query += HttpUtility.UrlEncode(who);
			if (!query.EndsWith("%20")) query += "%20";
			query += HttpUtility.UrlEncode(what);
			// Where takes precedence; otherwise the country name from the table is used, which is
			// empty for some rows.
			if (where != "")
				query += "&near=" + HttpUtility.UrlEncode(where);
			else
				query += "&near=" + HttpUtility.UrlEncode(near);
			query += "&output=json";
			HttpWebRequest req = (HttpWebRequest)WebRequest.Create(query);
			req.Proxy = WebRequest.DefaultWebProxy;
			HttpWebResponse resp = (HttpWebResponse)req.GetResponse();
			string output;
			try
			{
				Encoding enc;
				// The declared charset is used when present, else the system default; the
				// StreamReader still lets a byte-order mark override it.
				if (resp.CharacterSet != "")
					enc = Encoding.GetEncoding(resp.CharacterSet);
				else
					enc = Encoding.Default;
				using (TextReader tinput = new StreamReader(resp.GetResponseStream(), enc, true))
				{
					output = tinput.ReadToEnd();
				}
			}
			finally
			{
				resp.Close();
			}
			// The first nine characters are removed before parsing, because jsonSelectValue only
			// strips an outer object when the text begins with '{'. A shorter reply throws here.
			output = output.Substring(9);

            string[] entities = new string[0];
            string markers = jsonSelectValue(output, "overlays/markers", "");
            // Markers are split only when the value is an array; otherwise entities stays empty
            // and the result is "No results".
            if (markers != "" && markers[0] == '[')
            {
                entities = jsonGetArray(markers);
            }

            dbPacket results = null;
            int found = 0;
            foreach (string entity in entities)
            {
                p = new dbPacket();
                // The Id is an absolute http address on the same host, which is the form
                // actShowContact accepts and opens.
                p.set_Value("Id", null, url + "/maps/place?cid=" + jsonSelectValue(entity, "cid", ""));
                p.set_Value("CompanyName", null, jsonSelectValue(entity, "name", ""));
                // With both parts missing the street is a single space, which testResult treats as
                // blank through Trim.
                p.set_Value("Address\\Business\\Street", null, jsonSelectValue(entity, "sxsn", "") + " " + jsonSelectValue(entity, "sxst", ""));
                p.set_Value("Address\\Business\\County", null, jsonSelectValue(entity, "sxpr", ""));
                p.set_Value("Address\\Business\\PostalCode", null, jsonSelectValue(entity, "sxpo", ""));
                p.set_Value("Address\\Business\\Country", null, jsonSelectValue(entity, "sxcn", ""));
                p.set_Value("Address\\Business\\Town", null, jsonSelectValue(entity, "sxct", ""));
                p.set_Value("Latitude", null, jsonSelectValue(entity, "latlng/lat", ""));
                p.set_Value("Longitude", null, jsonSelectValue(entity, "latlng/lng", ""));
                string extra = jsonSelectValue(entity, "infoWindow", "");
                if (extra != "")
                {
                    p.set_Value("Web", null, jsonSelectValue(extra, "hp/actual_url", ""));
                    string phones = jsonSelectValue(extra, "phones", "");
                    if (phones != "")
                    {
                        int count = 1;
                        // Each phone object becomes Telephone\Phone1, Phone2 and so on, in array
                        // order.
                        foreach (string phone in jsonGetArray(phones))
                        {
                            p.set_Value("Telephone\\Phone" + count, null, jsonSelectValue(phone, "number", ""));
                            count++;
                        }
                    }
                    p.set_Value("Photo", null, jsonSelectValue(extra, "photoUrl", ""));
                    // Only the first category is used, and its name defaults to "Company". When
                    // cat2 is missing, jsonGetArray("") returns nothing and ContactType is left
                    // unset.
                    foreach (string category in jsonGetArray(jsonSelectValue(extra, "cat2", "")))
                    {
                        p.set_Value("ContactType", null, jsonSelectValue(category, "name", "Company"));
                        break;
                    }
                }

                if (testResult(p, tel, who, where))
                {
                    // The Entities packet is created only on the first accepted record, so a null
                    // here later means no record passed testResult.
                    if (results == null) results = new dbPacket("Entities");
                    results.SubPackets.Add(p);
                    found++;
                    // found is at least 1 when compared, so a limit of zero or less never stops
                    // the loop and every accepted record is kept.
                    if (found == limit) break;
                }
            }
			if (results != null)
			{
				// Entities is wrapped in an outer "packet" node before being returned with
				// SUCCESS.
				p = new dbPacket("packet");
				p.SubPackets.Add(results);
				return new dbResult("SUCCESS", p);
			}
			else
				return new dbResult("FAILURE", "DATAERROR", "No results");
		}

		/// <summary>
		/// Like the digit filters elsewhere, but '+' is kept as well.
		/// </summary>
		private string cleanTel(string dirtyTel)
		{
			string telephone = "";
            foreach (char c in dirtyTel)
			{
				if ((c >= '0' && c <= '9') || c == '+')
					telephone += c;
			}
			return telephone;
		}

		/// <summary>
		/// Accepts a record only when every supplied criterion holds: the telephone, the name, and
		/// the location.
		/// </summary>
		private bool testResult(dbPacket p, string tel, string who, string where)
		{
			bool foundTel = false;
			bool foundWho = false;
			bool foundWhere = false;

			string telephone = "";
			string name = "";
            foreach (char c in tel)
            {
                if (c >= '0' && c <= '9') telephone += c;
            }
            // Leading zeros are trimmed only above four digits. Example: "02079460000" becomes
            // "2079460000", which the candidate "+44 20 7946 0000" (digits "442079460000") ends
            // with; a short "0123" keeps its zero.
            if (telephone.Length > 4) telephone = telephone.TrimStart(new char[] { '0' });
            // With no telephone given, digits in who are used as a number instead. For example,
            // who "0123 456" gives "123456", and then the name check below is skipped.
            if (telephone == "")
            {
                foreach (char c in who)
                {
                    if (c >= '0' && c <= '9') name += c;
                }
                if (name.Length > 4) name = name.TrimStart(new char[] { '0' });
            }

			if (telephone != "" || name != "")
			{
				foreach (dbPacket tp in p.get_SubPacket("Telephone", false).SubPackets)
				{
					string telephoneCandidate = "";
					foreach (char c in tp.InnerText)
					{
						if (c >= '0' && c <= '9')
							telephoneCandidate += c;
					}
					if (telephone != "" && telephoneCandidate.EndsWith(telephone))
					{
                        foundTel = true;
						break;
					}
                    if (name != "" && telephoneCandidate.EndsWith(name))
                    {
                        foundTel = true;
                        break;
                    }
				}
			}

			// Matches a case-insensitive substring of ContactName or CompanyName; records from
			// findGoogleMaps set only CompanyName.
			if (who != "")
			{
				if (p.get_Value("ContactName", "").ToString().IndexOf(who, StringComparison.CurrentCultureIgnoreCase) != -1)
					foundWho = true;
				if (p.get_Value("CompanyName", "").ToString().IndexOf(who, StringComparison.CurrentCultureIgnoreCase) != -1)
					foundWho = true;
			}

			// where must appear in some business address field. A record whose address fields are
			// all blank is still accepted, since it cannot be ruled out.
			if (where != "")
			{
				bool allBlank = true;
				foreach (dbPacket ap in p.get_SubPacket("Address\\Business", false).SubPackets)
				{
					if (ap.InnerText.Trim() != "") allBlank = false;
					if (ap.InnerText.IndexOf(where, StringComparison.CurrentCultureIgnoreCase) != -1)
					{
						foundWhere = true;
						allBlank = false;
						break;
					}
				}
				if (allBlank) foundWhere = true;
			}

			if (telephone != "" || name != "")
			{
				if (!foundTel)
				{
					return false;
				}
			}
			// name != "" means who held a number, so who has already been tested as a telephone.
			if (who != "" && name == "" && !foundWho)
			{
				return false;
			}
			if (where != "" && !foundWhere)
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Names are matched after ToLower, so "cfgPoweredByGoogle" and "capabilities" work in any
		/// case; unknown names give null.
		/// </summary>
		protected override object getProperty(string name)
		{
			switch (name.ToLower())
			{
				case "capabilities": return new dbPacket("Capabilities", "Cache=No");
				case "cfgpoweredbygoogle":
					// The page is created once and then reused.
					if (pagePoweredByGoogle == null) pagePoweredByGoogle = new cfgPoweredByGoogle();
					return pagePoweredByGoogle;
			}
			return null;
		}

		/// <summary>
		/// A non-empty Proxy setting replaces WebRequest.DefaultWebProxy for the whole process.
		/// Both request paths here assign DefaultWebProxy to their requests, so they pick it up.
		/// </summary>
		protected override void initialize()
		{
			if (m_config.get_Value("Proxy", "").ToString() != "") WebRequest.DefaultWebProxy = new WebProxy(m_config.get_Value("Proxy", "").ToString());
		}

		protected override void load()
		{
			countries = new string[,]
			{
				{ "www.google.ad", "Andorra" },
				{ "www.google.ae", "Al Imarata al Arabiyah al Muttahidah" },
				{ "www.google.am", "Hayastan" },
				{ "www.google.as", "American Samoa" },
				{ "www.google.at", "Österreich" },
				{ "www.google.az", "Azarbaycan" },
				{ "www.google.ba", "Bosna i Hercegovina" },
				{ "www.google.be", "Belgique" },
				{ "www.google.bg", "Balgariya" },
				{ "www.google.bi", "Burundi" },
				{ "www.google.bs", "Bahamas" },
				{ "www.google.by", "Беларусь" },
				{ "www.google.ca", "Canada" },
				{ "www.google.cd", "Republique Democratique du Congo" },
				{ "www.google.cg", "Republique du Congo" },
				{ "www.google.ci", "Cote d'Ivoire" },
				{ "www.google.ch", "Schweiz" },
				{ "www.google.cl", "Chile" },
				{ "www.google.cn", "Zhong Guo" },
				{ "www.google.co.bw", "Botswana" },
				{ "www.google.co.ck", "Cook Islands" },
				{ "www.google.co.cr", "Costa Rica" },
				{ "www.google.co.id", "Indonesia" },
				{ "www.google.co.il", "Yisrael" },
				{ "www.google.co.in", "Bharat" },
				{ "www.google.co.jp", "Nihon" },
				{ "www.google.co.ke", "Kenya" },
				{ "www.google.co.kr", "Hanguk" },
				{ "www.google.co.ls", "Lesotho" },
				{ "www.google.co.ma", "Al Maghrib" },
				{ "www.google.co.nz", "New Zealand" },
				{ "www.google.co.th", "Prathet Thai" },
				{ "www.google.co.ug", "Uganda" },
				{ "www.google.co.uk", "United Kingdom" },
				{ "www.google.co.uz", "" },
				{ "www.google.co.ve", "Venezuela" },
				{ "www.google.co.vi", "" },
				{ "www.google.co.za", "South Africa" },
				{ "www.google.co.zm", "Zambia" },
				{ "www.google.co.zw", "Zimbabwe" },
				{ "www.google.com.af", "Afghanestan" },
				{ "www.google.com.ag", "Antigua and Barbuda" },
				{ "www.google.com.ai", "Anguilla" },
				{ "www.google.com.ar", "Argentina" },
				{ "www.google.com.au", "Australia" },
				{ "www.google.com.bd", "Banladesh" },
				{ "www.google.com.bh", "Al Bahrayn" },
				{ "www.google.com.bn", "Brunei" },
				{ "www.google.com.bo", "Bolivia" },
				{ "www.google.com.br", "Brasil" },
				{ "www.google.com.bz", "Belize" },
				{ "www.google.com.co", "Colombia" },
				{ "www.google.com.cu", "Cuba" },
				{ "www.google.com.do", "Replublica Dominicana" },
				{ "www.google.com.ec", "Ecuador" },
				{ "www.google.com.eg", "Misr" },
				{ "www.google.com.et", "Ityop'iya" },
				{ "www.google.com.fj", "Fiji" },
				{ "www.google.com.gh", "Ghana" },
				{ "www.google.com.gi", "Gibraltar" },
				{ "www.google.com.gt", "Guatemala" },
				{ "www.google.com.gy", "Guyana" },
				{ "www.google.com.hk", "Xianggang" },
				{ "www.google.com.jm", "Jamaica" },
				{ "www.google.com.ly", "Libiyah" },
				{ "www.google.com.mx", "Mexico" },
				{ "www.google.com.my", "Malaysia" },
				{ "www.google.com.na", "Namibia" },
				{ "www.google.com.nf", "Norfolk Island" },
				{ "www.google.com.ng", "Nigeria" },
				{ "www.google.com.ni", "Nicaragua" },
				{ "www.google.com.np", "Nepala" },
				{ "www.google.com.om", "Uman" },
				{ "www.google.com.pa", "Panama" },
				{ "www.google.com.pe", "Peru" },
				{ "www.google.com.ph", "Pilipinas" },
				{ "www.google.com.pk", "Pakistan" },
				{ "www.google.com.pr", "" },
				{ "www.google.com.py", "Paraguay" },
				{ "www.google.com.qa", "Qatar" },
				{ "www.google.com.tr", "Türkiye" },
				{ "www.google.com.sa", "Al Arabiyah as Sa'udiyah" },
				{ "www.google.com.sb", "Solomon Islands" },
				{ "www.google.com.sg", "Singapore" },
				{ "www.google.com.sv", "El Salvador" },
				{ "www.google.com.tj", "Tojikistan" },
				{ "www.google.com.tw", "T'ai-wan" },
				{ "www.google.com.ua", "Ukrayina" },
				{ "www.google.com.uy", "Uruguay" },
				{ "www.google.com.vc", "St Vincent and the Grenadines" },
				{ "www.google.com.vn", "Viêt Nam" },
				{ "www.google.cz", "Ceska Republika" },
				{ "www.google.de", "Deutschland" },
				{ "www.google.dj", "Djibouti" },
				{ "www.google.dk", "Danmark" },
				{ "www.google.dm", "Dominica" },
				{ "www.google.ee", "Eesti" },
				{ "www.google.es", "España" },
				{ "www.google.fi", "Suomi" },
				{ "www.google.fm", "Micronesia" },
				{ "www.google.fr", "France" },
				{ "www.google.ge", "Sak'art'velo" },
				{ "www.google.gg", "" },
				{ "www.google.gl", "Grønland" },
				{ "www.google.gm", "Gambia" },
				{ "www.google.gp", "Guadeloupe" },
				{ "www.google.gr", "Ellás" },
				{ "www.google.hn", "Honduras" },
				{ "www.google.hr", "Hrvatska" },
				{ "www.google.ht", "Haiti" },
				{ "www.google.hu", "Magyarország" },
				{ "www.google.ie", "Éire" },
				{ "www.google.im", "" },
				{ "www.google.is", "Ísland" },
				{ "www.google.it", "Italia" },
				{ "www.google.co.ao", "Angola" },
				{ "www.google.je", "" },
				{ "www.google.jo", "Al 'Urdun" },
				{ "www.google.kz", "Qazaqstan" },
				{ "www.google.kh", "Kampuchea" },
				{ "www.google.ki", "Kiribati" },
				{ "www.google.kz", "" },
				{ "www.google.la", "Pathet Lao" },
				{ "www.google.li", "Liechtenstein" },
				{ "www.google.lk", "Shri Lamka" },
				{ "www.google.lt", "Lietuva" },
				{ "www.google.lu", "Luxembourg" },
				{ "www.google.lv", "Latvija" },
				{ "www.google.md", "Moldova" },
				{ "www.google.mn", "Mongol Uls" },
				{ "www.google.ms", "Montserrat" },
				{ "www.google.mt", "Malta" },
				{ "www.google.mu", "Mauritius" },
				{ "www.google.my", "" },
				{ "www.google.mv", "Dhivehi Raajje" },
				{ "www.google.mw", "Malawi" },
				{ "www.google.nl", "Nederland" },
				{ "www.google.no", "Norge" },
				{ "www.google.nr", "Naoero" },
				{ "www.google.nu", "Niue" },
				{ "www.google.pl", "Polska" },
				{ "www.google.pn", "" },
				{ "www.google.pt", "Portugal" },
				{ "www.google.ro", "România" },
				{ "www.google.ru", "Rossiya" },
				{ "www.google.rw", "Rwanda" },
				{ "www.google.sc", "Seychelles" },
				{ "www.google.se", "Sverige" },
				{ "www.google.sh", "St Helena" },
				{ "www.google.sk", "Slovensko" },
				{ "www.google.sm", "San Marino" },
				{ "www.google.sn", "Sénégal" },
				{ "www.google.st", "Sao Tome e Principe" },
				{ "www.google.td", "Tchad" },
				{ "www.google.tk", "Tokelau" },
				{ "www.google.tl", "" },
				{ "www.google.tm", "Turkmenistan" },
				{ "www.google.to", "Tonga" },
				{ "www.google.tt", "Trinidad and Tobago" },
				{ "www.google.uz", "Uzbekiston" },
				{ "www.google.vg", "British Virgin Islands" },
				{ "www.google.vu", "Vanuatu" },
				{ "www.google.ws", "Samoa" }
			};
		}

		protected override void unload()
		{
		}

        /// <summary>
        /// Created lazily by getProperty and returned as the configuration page.
        /// </summary>
        private cfgPoweredByGoogle pagePoweredByGoogle;

        /// <summary>
        /// Null until load runs; column 0 is the host and column 1 is the default location name.
        /// </summary>
        private string[,] countries;
	}
}
