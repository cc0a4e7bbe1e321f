using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web;
using System.Web.Hosting;

namespace FenleTia.Tests
{
	/// <summary>
	/// The web app as its host runs it: 003_FenleTia/src's Web.config, Global.asax, Site.Master and log pages with the
	/// built assemblies, in an ASP.NET application domain of its own, on the scheduler data of LogTestData.xml.
	/// </summary>
	static class LogSite
	{
		static readonly Lazy<Host> s_Host = new Lazy<Host>(() =>
		{
			string src = AppDomain.CurrentDomain.BaseDirectory;
			while (!File.Exists(Path.Combine(src, "003_FenleTia", "src", "Web.config"))) src = Path.GetDirectoryName(src.TrimEnd('/'));
			src = Path.Combine(src, "003_FenleTia", "src");
			string root = Path.Combine(Path.GetTempPath(), "FenleTia.LogTests-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(Path.Combine(root, "bin"));
			Directory.CreateDirectory(Path.Combine(root, "Views", "JobLog"));
			foreach (string file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory))
				File.Copy(file, Path.Combine(root, "bin", Path.GetFileName(file)));
			File.Copy(Path.Combine(root, "bin", "LogTestData.xml"), Path.Combine(root, "bin", "SchedulerStandInData.xml"), true);
			foreach (string file in new[] { "Web.config", "Global.asax", "Site.Master", "Views/JobLog/ViewJobLog.aspx", "Views/JobLog/ViewMFTLog.aspx" })
				File.Copy(Path.Combine(src, file), Path.Combine(root, file));
			AppDomain.CurrentDomain.ProcessExit += (s, e) => { try { Directory.Delete(root, true); } catch (IOException) { } };
			return (Host)ApplicationHost.CreateApplicationHost(typeof(Host), "/", root);
		});

		public static Reply Send(string Method, string Path, string Body, string Cookies) => s_Host.Value.Send(Method, Path, Body, Cookies);

		public class Host : MarshalByRefObject
		{
			public override object InitializeLifetimeService() => null;

			public Reply Send(string Method, string Path, string Body, string Cookies)
			{
				string[] parts = Path.Split(new[] { '?' }, 2);
				var request = new Request(parts[0], parts.Length > 1 ? parts[1] : "", Method, Body, Cookies);
				HttpRuntime.ProcessRequest(request);
				request.Done.WaitOne(TimeSpan.FromMinutes(2));
				request.Reply.Body = Encoding.UTF8.GetString(request.Output.ToArray());
				return request.Reply;
			}
		}

		/// <summary>One request: a GET, or a POST of a form; the reply is kept.</summary>
		class Request : SimpleWorkerRequest
		{
			readonly string m_Method, m_Cookies;
			readonly byte[] m_Body;

			public Request(string Page, string Query, string Method, string Body, string Cookies) : base(Page, Query, new StringWriter())
			{
				m_Method = Method; m_Cookies = Cookies; m_Body = Encoding.UTF8.GetBytes(Body ?? "");
			}

			public readonly ManualResetEvent Done = new ManualResetEvent(false);
			public readonly MemoryStream Output = new MemoryStream();
			public readonly Reply Reply = new Reply();

			public override string GetHttpVerbName() => m_Method;
			public override byte[] GetPreloadedEntityBody() => m_Body;
			public override int GetPreloadedEntityBodyLength() => m_Body.Length;
			public override bool IsEntireEntityBodyIsPreloaded() => true;

			public override string GetKnownRequestHeader(int index)
			{
				switch (index)
				{
					case HeaderCookie: return m_Cookies;
					case HeaderContentType: return m_Method == "POST" ? "application/x-www-form-urlencoded" : null;
					case HeaderContentLength: return m_Body.Length.ToString();
					default: return base.GetKnownRequestHeader(index);
				}
			}

			public override void SendStatus(int statusCode, string statusDescription) { Reply.Status = statusCode; }
			public override void SendKnownResponseHeader(int index, string value) { SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value); }
			public override void SendUnknownResponseHeader(string name, string value) { Reply.Headers.Add(name + ": " + value); }
			public override void SendResponseFromMemory(byte[] data, int length) { Output.Write(data, 0, length); }
			public override void EndOfRequest() { Done.Set(); }
		}
	}

	[Serializable]
	public class Reply
	{
		public int Status;
		public List<string> Headers = new List<string>();
		public string Body = "";

		public string Header(string Name) => Headers.Where(h => h.StartsWith(Name + ": ", StringComparison.OrdinalIgnoreCase)).Select(h => h.Substring(Name.Length + 2)).FirstOrDefault();

		/// <summary>The value of a hidden field of the page.</summary>
		public string Hidden(string Name) => Regex.Match(Body, "name=\"" + Name + "\" id=\"" + Name + "\" value=\"([^\"]*)\"").Groups[1].Value;

		/// <summary>The options of a combo: value, text (with "*" before the selected one).</summary>
		public List<string> Options(string Combo)
		{
			Match select = Regex.Match(Body, "<select name=\"[^\"]*\\$" + Combo + "\"[^>]*>(.*?)</select>", RegexOptions.Singleline);
			return Regex.Matches(select.Groups[1].Value, "<option value=\"([^\"]*)\"( selected=\"selected\")?>\\s*([^<]*?)\\s*</option>")
				.Cast<Match>().Select(m => (m.Groups[2].Success ? "*" : "") + m.Groups[1].Value + " " + HttpUtility.HtmlDecode(m.Groups[3].Value)).ToList();
		}

		/// <summary>The grid's rows, each as its cells' text joined by "|".</summary>
		public List<string> Rows()
		{
			string body = Regex.Match(Body, "<tbody>(.*?)</tbody>", RegexOptions.Singleline).Groups[1].Value;
			return Regex.Matches(body, "<tr>(.*?)</tr>", RegexOptions.Singleline).Cast<Match>()
				.Select(r => string.Join("|", Regex.Matches(r.Groups[1].Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast<Match>()
					.Select(c => HttpUtility.HtmlDecode(Regex.Replace(c.Groups[1].Value, "<img[^>]*alt=\"([^\"]*)\"[^>]*>|<[^>]*>", "$1")).Trim()))).ToList();
		}

		public string ErrorMessage => HttpUtility.HtmlDecode(Regex.Match(Body, "class=\"WebErrorMessage\">\\s*([^<]*?)\\s*</div>").Groups[1].Value);
	}

	/// <summary>A signed-in browser on the site: keeps its cookies and posts pages back with their hidden fields.</summary>
	class LogBrowser
	{
		public const string Prefix = "ctl00$ContentPlaceHolder1$";
		readonly Dictionary<string, string> m_Cookies = new Dictionary<string, string>();

		public LogBrowser(string User = "alice", string Password = "alice-pass")
		{
			Reply signIn = Send("POST", "Account/Login", Form(("UserName", User), ("Password", Password), ("ReturnUrl", "")));
			if (signIn.Status != 302) throw new InvalidOperationException("Sign-in failed: " + signIn.Status);
		}

		public Reply Get(string Path) => Send("GET", Path, "");

		public void SetCookie(string Name, string Value) { m_Cookies[Name] = Value; }

		/// <summary>Posts the page back to its address; the fields are the page's controls (without the content prefix).</summary>
		public Reply PostBack(string Path, Reply Page, params (string Name, string Value)[] Fields)
		{
			var all = new List<(string, string)> { ("__VIEWSTATE", Page.Hidden("__VIEWSTATE")), ("__EVENTVALIDATION", Page.Hidden("__EVENTVALIDATION")) };
			all.AddRange(Fields.Select(f => (f.Name.StartsWith("__") ? f.Name : Prefix + f.Name, f.Value.StartsWith("$") ? Prefix + f.Value.Substring(1) : f.Value)));
			return Send("POST", Path, Form(all.ToArray()));
		}

		static string Form(params (string Name, string Value)[] Fields) => string.Join("&", Fields.Select(f => HttpUtility.UrlEncode(f.Name) + "=" + HttpUtility.UrlEncode(f.Value)));

		Reply Send(string Method, string Path, string Body)
		{
			Reply reply = LogSite.Send(Method, Path, Body, string.Join("; ", m_Cookies.Select(c => c.Key + "=" + c.Value)));
			foreach (string cookie in reply.Headers.Where(h => h.StartsWith("Set-Cookie: ")).Select(h => h.Substring(12).Split(';')[0]))
			{
				string[] pair = cookie.Split(new[] { '=' }, 2);
				m_Cookies[pair[0]] = pair.Length > 1 ? pair[1] : "";
			}
			return reply;
		}
	}
}
