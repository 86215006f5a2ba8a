namespace addinCRM.Properties
{
	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
	internal class Resources
	{
		private static global::System.Resources.ResourceManager resourceMan;

		private static global::System.Globalization.CultureInfo resourceCulture;

		internal Resources()
		{
		}

		[global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Advanced)]
		internal static global::System.Resources.ResourceManager ResourceManager
		{
			get
			{
				if (object.ReferenceEquals(resourceMan, null))
				{
					global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("addinCRM.Properties.Resources", typeof(Resources).Assembly);
					resourceMan = temp;
				}
				return resourceMan;
			}
		}

		[global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Advanced)]
		internal static global::System.Globalization.CultureInfo Culture
		{
			get { return resourceCulture; }
			set { resourceCulture = value; }
		}

		private static global::System.Drawing.Icon GetIcon(string name)
		{
			object obj = ResourceManager.GetObject(name, resourceCulture);
			return ((global::System.Drawing.Icon)(obj));
		}

		internal static global::System.Drawing.Icon act16 { get { return GetIcon("act16"); } }
		internal static global::System.Drawing.Icon act32 { get { return GetIcon("act32"); } }
		internal static global::System.Drawing.Icon adapt16 { get { return GetIcon("adapt16"); } }
		internal static global::System.Drawing.Icon adapt32 { get { return GetIcon("adapt32"); } }
		internal static global::System.Drawing.Icon AFAS16 { get { return GetIcon("AFAS16"); } }
		internal static global::System.Drawing.Icon AFAS32 { get { return GetIcon("AFAS32"); } }
		internal static global::System.Drawing.Icon DBFACT16 { get { return GetIcon("DBFACT16"); } }
		internal static global::System.Drawing.Icon DBFACT32 { get { return GetIcon("DBFACT32"); } }
		internal static global::System.Drawing.Icon Dynamics16 { get { return GetIcon("Dynamics16"); } }
		internal static global::System.Drawing.Icon Dynamics32 { get { return GetIcon("Dynamics32"); } }
		internal static global::System.Drawing.Icon EGroupware16 { get { return GetIcon("EGroupware16"); } }
		internal static global::System.Drawing.Icon EGroupware32 { get { return GetIcon("EGroupware32"); } }
		internal static global::System.Drawing.Icon EMIS16 { get { return GetIcon("EMIS16"); } }
		internal static global::System.Drawing.Icon EMIS32 { get { return GetIcon("EMIS32"); } }
		internal static global::System.Drawing.Icon EMISWeb16 { get { return GetIcon("EMISWeb16"); } }
		internal static global::System.Drawing.Icon EMISWeb32 { get { return GetIcon("EMISWeb32"); } }
		internal static global::System.Drawing.Icon Filemaker16 { get { return GetIcon("Filemaker16"); } }
		internal static global::System.Drawing.Icon Filemaker32 { get { return GetIcon("Filemaker32"); } }
		internal static global::System.Drawing.Icon gm16 { get { return GetIcon("gm16"); } }
		internal static global::System.Drawing.Icon gm32 { get { return GetIcon("gm32"); } }
		internal static global::System.Drawing.Icon GRIP16 { get { return GetIcon("GRIP16"); } }
		internal static global::System.Drawing.Icon GRIP32 { get { return GetIcon("GRIP32"); } }
		internal static global::System.Drawing.Icon KONTAKT16 { get { return GetIcon("KONTAKT16"); } }
		internal static global::System.Drawing.Icon KONTAKT32 { get { return GetIcon("KONTAKT32"); } }
		internal static global::System.Drawing.Icon Mamut16 { get { return GetIcon("Mamut16"); } }
		internal static global::System.Drawing.Icon Mamut32 { get { return GetIcon("Mamut32"); } }
		internal static global::System.Drawing.Icon MatchMaker16 { get { return GetIcon("MatchMaker16"); } }
		internal static global::System.Drawing.Icon MatchMaker32 { get { return GetIcon("MatchMaker32"); } }
		internal static global::System.Drawing.Icon max16 { get { return GetIcon("max16"); } }
		internal static global::System.Drawing.Icon max32 { get { return GetIcon("max32"); } }
		internal static global::System.Drawing.Icon Notes16 { get { return GetIcon("Notes16"); } }
		internal static global::System.Drawing.Icon Notes32 { get { return GetIcon("Notes32"); } }
		internal static global::System.Drawing.Icon Peachtree16 { get { return GetIcon("Peachtree16"); } }
		internal static global::System.Drawing.Icon Peachtree32 { get { return GetIcon("Peachtree32"); } }
		internal static global::System.Drawing.Icon QB16 { get { return GetIcon("QB16"); } }
		internal static global::System.Drawing.Icon QB32 { get { return GetIcon("QB32"); } }
		internal static global::System.Drawing.Icon RDB16 { get { return GetIcon("RDB16"); } }
		internal static global::System.Drawing.Icon RDB32 { get { return GetIcon("RDB32"); } }
		internal static global::System.Drawing.Icon RTC16 { get { return GetIcon("RTC16"); } }
		internal static global::System.Drawing.Icon RTC32 { get { return GetIcon("RTC32"); } }
		internal static global::System.Drawing.Icon Sage20016 { get { return GetIcon("Sage20016"); } }
		internal static global::System.Drawing.Icon Sage20032 { get { return GetIcon("Sage20032"); } }
		internal static global::System.Drawing.Icon sage5016 { get { return GetIcon("sage5016"); } }
		internal static global::System.Drawing.Icon sage5032 { get { return GetIcon("sage5032"); } }
		internal static global::System.Drawing.Icon SalesBase16 { get { return GetIcon("SalesBase16"); } }
		internal static global::System.Drawing.Icon SalesBase32 { get { return GetIcon("SalesBase32"); } }
		internal static global::System.Drawing.Icon SAP16 { get { return GetIcon("SAP16"); } }
		internal static global::System.Drawing.Icon SAP32 { get { return GetIcon("SAP32"); } }
		internal static global::System.Drawing.Icon Sims16 { get { return GetIcon("Sims16"); } }
		internal static global::System.Drawing.Icon Sims32 { get { return GetIcon("Sims32"); } }
		internal static global::System.Drawing.Icon slx16 { get { return GetIcon("slx16"); } }
		internal static global::System.Drawing.Icon slx32 { get { return GetIcon("slx32"); } }
		internal static global::System.Drawing.Icon so16 { get { return GetIcon("so16"); } }
		internal static global::System.Drawing.Icon so32 { get { return GetIcon("so32"); } }
		internal static global::System.Drawing.Icon StudioPlus16 { get { return GetIcon("StudioPlus16"); } }
		internal static global::System.Drawing.Icon StudioPlus32 { get { return GetIcon("StudioPlus32"); } }
	}
}
