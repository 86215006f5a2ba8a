namespace addinAccess.Properties
{
	/// <summary>The add-in's icons (Resources.resx).</summary>
	internal class Resources
	{
		private static global::System.Resources.ResourceManager resourceMan;

		internal static global::System.Resources.ResourceManager ResourceManager
		{
			get
			{
				if (resourceMan == null) resourceMan = new global::System.Resources.ResourceManager("addinAccess.Properties.Resources", typeof(Resources).Assembly);
				return resourceMan;
			}
		}

		internal static global::System.Drawing.Icon Access16 { get { return (global::System.Drawing.Icon)ResourceManager.GetObject("Access16"); } }
		internal static global::System.Drawing.Icon Access32 { get { return (global::System.Drawing.Icon)ResourceManager.GetObject("Access32"); } }
	}
}
