// Plain stand-in for System.Web.Optimization: bundles of script and style files by virtual path, and the table
// that holds them. It records the bundles made; it neither combines nor minifies their files.
using System.Collections.Generic;

namespace System.Web.Optimization
{
	public class Bundle
	{
		public Bundle(string virtualPath) { Path = virtualPath; }

		/// <summary>The virtual path the bundle is served at.</summary>
		public string Path { get; }

		public virtual Bundle Include(params string[] virtualPaths) => this;

		public virtual Bundle IncludeDirectory(string directoryVirtualPath, string searchPattern, bool searchSubdirectories) => this;
	}

	public class ScriptBundle : Bundle
	{
		public ScriptBundle(string virtualPath) : base(virtualPath) { }
	}

	public class StyleBundle : Bundle
	{
		public StyleBundle(string virtualPath) : base(virtualPath) { }
	}

	public class BundleCollection
	{
		private readonly List<Bundle> m_Bundles = new List<Bundle>();

		/// <summary>Adds the bundle, replacing one of the same path.</summary>
		public void Add(Bundle bundle)
		{
			lock (m_Bundles)
			{
				m_Bundles.RemoveAll(b => string.Equals(b.Path, bundle.Path, StringComparison.OrdinalIgnoreCase));
				m_Bundles.Add(bundle);
			}
		}
	}

	public static class BundleTable
	{
		public static BundleCollection Bundles { get; } = new BundleCollection();
	}
}
