using System;
using System.IO;
using System.Web;
using System.Web.Hosting;
using Xunit.Sdk;

namespace FenleTia.Tests
{
	/// <summary>
	/// Runs test code inside an ASP.NET application domain (as the web server does), so that forms sign-in, Roles
	/// and the settings read this folder's Web.config. The code handed over must not capture locals; values go
	/// as arguments.
	/// </summary>
	static class Hosted
	{
		static readonly Lazy<Remote> s_Host = new Lazy<Remote>(() =>
		{
			string root = Path.Combine(Path.GetTempPath(), "FenleTia.Tests-" + Guid.NewGuid().ToString("N"));
			string bin = Path.Combine(root, "bin");
			Directory.CreateDirectory(bin);
			foreach (string file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory))
			{
				string name = Path.GetFileName(file);
				File.Copy(file, Path.Combine(name == "Web.config" || name.EndsWith(".xml") ? root : bin, name));
			}
			AppDomain.CurrentDomain.ProcessExit += (s, e) => { try { Directory.Delete(root, true); } catch (IOException) { } };
			return (Remote)ApplicationHost.CreateApplicationHost(typeof(Remote), "/", root);
		});

		public static void Run(Action Test) => Check(s_Host.Value.Run(Test));
		public static void Run<T1>(Action<T1> Test, T1 A) => Check(s_Host.Value.Run(Test, A));
		public static void Run<T1, T2>(Action<T1, T2> Test, T1 A, T2 B) => Check(s_Host.Value.Run(Test, A, B));
		public static void Run<T1, T2, T3>(Action<T1, T2, T3> Test, T1 A, T2 B, T3 C) => Check(s_Host.Value.Run(Test, A, B, C));

		static void Check(string Failure)
		{
			if (Failure != null) throw new XunitException(Failure);
		}

		/// <summary>A request of the hosted application, for code that needs HttpContext.Current.</summary>
		public static HttpContext NewRequest(string Url = "http://localhost/Account/Login")
		{
			return HttpContext.Current = new HttpContext(new HttpRequest("", Url, ""), new HttpResponse(new StringWriter()));
		}

		public class Remote : MarshalByRefObject
		{
			public string Run(Delegate Test, params object[] Args)
			{
				try { Test.DynamicInvoke(Args); return null; }
				catch (System.Reflection.TargetInvocationException ex) { return ex.InnerException.ToString(); }
				finally { HttpContext.Current = null; }
			}

			public override object InitializeLifetimeService() => null;
		}
	}
}
