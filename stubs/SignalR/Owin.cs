// Plain stand-in for Owin (IAppBuilder) and SignalR's MapSignalR extension: the app builder a startup class is
// handed, which records what it was asked to map. It serves nothing to browsers.
using System;
using System.Collections.Generic;

namespace Owin
{
	public interface IAppBuilder
	{
		IDictionary<string, object> Properties { get; }
	}

	/// <summary>The builder the host hands to the startup class.</summary>
	public class AppBuilder : IAppBuilder
	{
		public IDictionary<string, object> Properties { get; } = new Dictionary<string, object>();
	}

	public static class OwinExtensions
	{
		/// <summary>The property key under which MapSignalR records the path of the hubs.</summary>
		public const string SignalRPathKey = "signalr.path";

		/// <summary>Maps the hubs at /signalr.</summary>
		public static IAppBuilder MapSignalR(this IAppBuilder builder)
		{
			if (builder == null) throw new ArgumentNullException(nameof(builder));
			builder.Properties[SignalRPathKey] = "/signalr";
			return builder;
		}
	}
}
