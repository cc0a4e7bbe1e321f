// Plain stand-in for System.Web.Optimization: bundles of script and style files by virtual path, and the table
// that holds them. It records the files asked for; it neither combines nor minifies them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace System.Web.Optimization
{
	public class Bundle
	{
		private readonly List<string> m_Files = new List<string>();
		private readonly List<BundleDirectory> m_Directories = new List<BundleDirectory>();

		public Bundle(string virtualPath) { Path = virtualPath; }

		/// <summary>The virtual path the bundle is served at.</summary>
		public string Path { get; }

		/// <summary>The virtual paths included, in order; "{version}" and "*" are kept as written.</summary>
		public IList<string> Files => m_Files.AsReadOnly();

		public IList<BundleDirectory> Directories => m_Directories.AsReadOnly();

		public virtual Bundle Include(params string[] virtualPaths)
		{
			m_Files.AddRange(virtualPaths);
			return this;
		}

		public virtual Bundle IncludeDirectory(string directoryVirtualPath, string searchPattern, bool searchSubdirectories)
		{
			m_Directories.Add(new BundleDirectory(directoryVirtualPath, searchPattern, searchSubdirectories));
			return this;
		}
	}

	public class BundleDirectory
	{
		public BundleDirectory(string VirtualPath, string SearchPattern, bool SearchSubdirectories)
		{
			this.VirtualPath = VirtualPath; this.SearchPattern = SearchPattern; this.SearchSubdirectories = SearchSubdirectories;
		}
		public string VirtualPath { get; }
		public string SearchPattern { get; }
		public bool SearchSubdirectories { get; }
	}

	public class ScriptBundle : Bundle
	{
		public ScriptBundle(string virtualPath) : base(virtualPath) { }
	}

	public class StyleBundle : Bundle
	{
		public StyleBundle(string virtualPath) : base(virtualPath) { }
	}

	public class BundleCollection : IEnumerable<Bundle>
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

		public Bundle GetBundleFor(string bundleVirtualPath)
		{
			lock (m_Bundles) return m_Bundles.FirstOrDefault(b => string.Equals(b.Path, bundleVirtualPath, StringComparison.OrdinalIgnoreCase));
		}

		public int Count { get { lock (m_Bundles) return m_Bundles.Count; } }

		public IEnumerator<Bundle> GetEnumerator()
		{
			lock (m_Bundles) return m_Bundles.ToList().GetEnumerator();
		}

		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
	}

	public static class BundleTable
	{
		public static BundleCollection Bundles { get; } = new BundleCollection();
	}
}
