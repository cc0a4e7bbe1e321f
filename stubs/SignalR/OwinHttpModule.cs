// Plain stand-in for the host's part of OWIN (Microsoft.Owin.Host.SystemWeb): an IHttpModule, registered in
// Web.config, that calls the startup class named by the appSetting owin:appStartup once, at the first request.
using System;
using System.Configuration;
using System.Linq;
using System.Reflection;
using System.Web;
using System.Web.Compilation;
using System.Web.Hosting;
using Owin;

namespace Microsoft.Owin.Host.SystemWeb
{
	public sealed class OwinHttpModule : IHttpModule
	{
		private static readonly object s_Lock = new object();
		private static bool s_Started;

		/// <summary>The builder the startup class was handed; null until it ran.</summary>
		public static IAppBuilder App { get; private set; }

		public void Init(HttpApplication context)
		{
			// At the first request, not at Init: the application's own start (Global.asax) has run by then.
			context.BeginRequest += (sender, e) => EnsureStarted();
		}

		public void Dispose() { }

		/// <summary>Calls the startup class once in this application.</summary>
		public static void EnsureStarted()
		{
			lock (s_Lock)
			{
				if (s_Started) return;
				s_Started = true;
				string name = ConfigurationManager.AppSettings["owin:appStartup"];
				if (string.IsNullOrEmpty(name))
					throw new ConfigurationErrorsException("The appSetting owin:appStartup names no startup class.");
				App = RunStartup(FindType(name));
			}
		}

		/// <summary>Makes the startup class and calls its Configuration(IAppBuilder) with a new builder.</summary>
		public static IAppBuilder RunStartup(Type StartupType)
		{
			var app = new AppBuilder();
			MethodInfo configuration = StartupType.GetMethod("Configuration", new[] { typeof(IAppBuilder) })
				?? throw new MissingMethodException(StartupType.FullName, "Configuration");
			configuration.Invoke(configuration.IsStatic ? null : Activator.CreateInstance(StartupType), new object[] { app });
			return app;
		}

		/// <summary>The type of that name in the application's assemblies (those of its bin folder when hosted).</summary>
		private static Type FindType(string Name)
		{
			var assemblies = HostingEnvironment.IsHosted
				? BuildManager.GetReferencedAssemblies().Cast<Assembly>()
				: AppDomain.CurrentDomain.GetAssemblies();
			Type type = Type.GetType(Name) ?? assemblies.Select(a => a.GetType(Name)).FirstOrDefault(t => t != null);
			return type ?? throw new TypeLoadException("The OWIN startup class " + Name + " was not found.");
		}
	}
}
