namespace addinNationalDirectories.Properties
{
	/// <summary>The add-ins' icons (Resources.resx).</summary>
	internal class Resources
	{
		private static global::System.Resources.ResourceManager resourceMan;

		internal static global::System.Resources.ResourceManager ResourceManager
		{
			get
			{
				if (resourceMan == null) resourceMan = new global::System.Resources.ResourceManager("addinNationalDirectories.Properties.Resources", typeof(Resources).Assembly);
				return resourceMan;
			}
		}

		internal static global::System.Drawing.Icon ab16 { get { return (global::System.Drawing.Icon)ResourceManager.GetObject("ab16"); } }
		internal static global::System.Drawing.Icon ab32 { get { return (global::System.Drawing.Icon)ResourceManager.GetObject("ab32"); } }
		internal static global::System.Drawing.Icon Places16 { get { return (global::System.Drawing.Icon)ResourceManager.GetObject("Places16"); } }
		internal static global::System.Drawing.Icon Places32 { get { return (global::System.Drawing.Icon)ResourceManager.GetObject("Places32"); } }
	}
}
