using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web;
using System.Web.Hosting;
using System.Web.Security;
using Xunit.Sdk;

namespace FenleTia.Tests
{
	/// <summary>
	/// The web application run in an ASP.NET application domain of its own, as the web server does. With scheduler data:
	/// its markup, Web.config and assemblies on that data, asked page by page as a browser would (GET, then POST of the
	/// page's form with its view state, cookies kept per browser). Without: the assemblies with this folder's Web.config
	/// and data files, for test code run inside it (forms sign-in, Roles and the settings read that Web.config); the
	/// code handed to Run must not capture locals, values go as arguments.
	/// </summary>
	static class PageHost
	{
		public const string SyncDB = "6f1d3c2a-0b7e-4d55-9a61-2c3e8f0a1c01";
		public const string HubDB = "6f1d3c2a-0b7e-4d55-9a61-2c3e8f0a1c03";
		public const string RuleSet = "3c9e4b7a-2222-4d1e-9b00-00000000c004";
		public static readonly DateTime Now = DateTime.UtcNow;

		/// <summary>
		/// The schedulers of the alerts and job filter pages. Job 5 (Payroll Copy): alerts of executions 2 and 3, one resolved,
		/// one older than the alerts page's default range, one of a kind the page does not ask for. Job 6 and the hub's
		/// rule set: alerts to retry and resolve.
		/// </summary>
		public static readonly string SchedulerData = string.Format(CultureInfo.InvariantCulture, @"<SchedulerStandInData LicensedOrgName='Test Org'>
  <Scheduler Name='SCHED1' Product='SPISync' DBGuid='{0}'>
    <Job Name='Payroll Copy' ScheduleId='5'>
      <Alert Id='11' Type='Job_Aborted' EventTime='{2:o}' ExecId='3' Message='Aborted in exec 3' />
      <Alert Id='12' Type='Folder_FailedScan' EventTime='{3:o}' ExecId='2' Message='Scan failed in exec 2' />
      <Alert Id='13' Type='Job_CompletedWithErrors' EventTime='{4:o}' ExecId='2' Resolved='true' ResolvedBy='carol' Message='Resolved errors' />
      <Alert Id='14' Type='Folder_DriveIsNotReady' EventTime='{5:o}' ExecId='1' Message='Too old' />
      <Alert Id='15' Type='LoginFailure' EventTime='{2:o}' ExecId='3' Message='Login kind' />
    </Job>
    <Job Name='Ids Job' ScheduleId='6'>
      <Alert Id='21' Type='Job_Aborted' EventTime='{2:o}' ExecId='1' Message='first' />
      <Alert Id='22' Type='Job_Aborted' EventTime='{3:o}' ExecId='1' Message='second' />
    </Job>
  </Scheduler>
  <Scheduler Name='SCHED1' Product='MFTHub' DBGuid='{1}'>
    <Job Name='Hub Rules' RuleSetId='{6}'>
      <Alert Guid='5d2a8f10-3333-4e2f-8c00-00000000c001' Type='Job_VerificationFailed' EventTime='{2:o}' ExecId='1' Message='first' />
      <Alert Guid='5d2a8f10-3333-4e2f-8c00-00000000c002' Type='Job_VerificationFailed' EventTime='{3:o}' ExecId='1' Message='second' />
    </Job>
  </Scheduler>
</SchedulerStandInData>", SyncDB, HubDB, Now.AddDays(-1), Now.AddDays(-2), Now.AddDays(-10), Now.AddDays(-200), RuleSet);

		/// <summary>The scheduler data of the log pages (page size 3).</summary>
		public static readonly string LogData = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LogTestData.xml"));

		static readonly Dictionary<string, Remote> s_Apps = new Dictionary<string, Remote>();

		/// <summary>The application on this scheduler data (null: this folder's Web.config and data, no markup), started on first use.</summary>
		public static Remote App(string Data = null)
		{
			lock (s_Apps)
			{
				if (!s_Apps.TryGetValue(Data ?? "", out Remote host)) s_Apps[Data ?? ""] = host = Start(Data);
				return host;
			}
		}

		static Remote Start(string Data)
		{
			// Beside the test output, one folder a setup, made anew at each run.
			string root = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "hosted", s_Apps.Count.ToString());
			if (Directory.Exists(root)) Directory.Delete(root, true);
			Directory.CreateDirectory(Path.Combine(root, "bin"));
			foreach (string file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory))
			{
				string name = Path.GetFileName(file);
				File.Copy(file, Path.Combine(Data == null && (name == "Web.config" || name.EndsWith(".xml")) ? root : Path.Combine(root, "bin"), name));
			}
			if (Data != null)
			{
				string app = AppFolder();
				foreach (string file in Directory.GetFiles(app, "*", SearchOption.AllDirectories))
				{
					string rel = file.Substring(app.Length + 1);
					if (rel.StartsWith("obj") || rel.StartsWith("bin") || !Regex.IsMatch(rel, @"\.(aspx|Master|asax|config)$")) continue;
					Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(root, rel)));
					File.Copy(file, Path.Combine(root, rel));
				}
				File.WriteAllText(Path.Combine(root, "bin", "SchedulerStandInData.xml"), Data);
			}
			var host = (Remote)ApplicationHost.CreateApplicationHost(typeof(Remote), "/", root);
			// The first request starts the application (and its scheduler connection) before the tests ask.
			if (Data != null) host.Send("GET", "/Account/Login", null, "");
			return host;
		}

		static string AppFolder()
		{
			for (var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); dir != null; dir = dir.Parent)
			{
				string app = Path.Combine(dir.FullName, "003_FenleTia", "src");
				if (Directory.Exists(app)) return app;
			}
			throw new DirectoryNotFoundException("003_FenleTia/src");
		}

		public static void Run(Action Test) => Check(App().Run(Test));
		public static void Run<T1>(Action<T1> Test, T1 A) => Check(App().Run(Test, A));
		public static void Run<T1, T2>(Action<T1, T2> Test, T1 A, T2 B) => Check(App().Run(Test, A, B));
		public static void Run<T1, T2, T3>(Action<T1, T2, T3> Test, T1 A, T2 B, T3 C) => Check(App().Run(Test, A, B, C));

		static void Check(string Failure)
		{
			if (Failure != null) throw new XunitException(Failure);
		}

		/// <summary>A request of the hosted application, for code run in it that needs HttpContext.Current.</summary>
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

			/// <summary>The forms sign-in cookie of a browser signed in as that user.</summary>
			public KeyValuePair<string, string> SignedIn(string UserName)
			{
				HttpCookie auth = FormsAuthentication.GetAuthCookie(UserName, false);
				return new KeyValuePair<string, string>(auth.Name, auth.Value);
			}

			/// <summary>Runs one request: a GET, or a POST of a form.</summary>
			public Answer Send(string Verb, string PathAndQuery, string Form, string Cookies)
			{
				string[] parts = PathAndQuery.TrimStart('/').Split(new[] { '?' }, 2);
				var wr = new Worker(parts[0], parts.Length > 1 ? parts[1] : "", Verb, Encoding.UTF8.GetBytes(Form ?? ""), Cookies);
				HttpRuntime.ProcessRequest(wr);
				wr.Done.WaitOne(60000);
				wr.Answer.Body = Encoding.UTF8.GetString(wr.Output.ToArray());
				return wr.Answer;
			}

			public override object InitializeLifetimeService() => null;
		}

		class Worker : SimpleWorkerRequest
		{
			readonly string m_Verb;
			readonly byte[] m_Body;
			readonly string m_Cookies;
			public readonly ManualResetEvent Done = new ManualResetEvent(false);
			public readonly MemoryStream Output = new MemoryStream();
			public readonly Answer Answer = new Answer();

			public Worker(string Page, string Query, string Verb, byte[] Body, string Cookies) : base(Page, Query, new StringWriter())
			{
				m_Verb = Verb; m_Body = Body; m_Cookies = Cookies;
			}

			public override string GetHttpVerbName() => m_Verb;
			public override byte[] GetPreloadedEntityBody() => m_Body;
			public override int GetPreloadedEntityBodyLength() => m_Body.Length;
			public override bool IsEntireEntityBodyIsPreloaded() => true;
			public override int ReadEntityBody(byte[] buffer, int size) => 0;

			public override string GetKnownRequestHeader(int index)
			{
				switch (index)
				{
					case HeaderCookie: return m_Cookies;
					case HeaderContentType: return m_Verb == "POST" ? "application/x-www-form-urlencoded" : null;
					case HeaderContentLength: return m_Body.Length.ToString();
					default: return base.GetKnownRequestHeader(index);
				}
			}

			public override void SendStatus(int statusCode, string statusDescription) { Answer.Status = statusCode; }
			public override void SendKnownResponseHeader(int index, string value) { SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value); }
			public override void SendUnknownResponseHeader(string name, string value) { Answer.Headers.Add(name + ": " + value); }
			public override void SendResponseFromMemory(byte[] data, int length) { Output.Write(data, 0, length); }

			public override void FlushResponse(bool finalFlush)
			{
				base.FlushResponse(finalFlush);
				if (finalFlush) Done.Set();
			}

			public override void EndOfRequest()
			{
				base.EndOfRequest();
				Done.Set();
			}
		}

		/// <summary>A page as the browser got it, and the bits of it the tests read.</summary>
		[Serializable]
		public class Answer
		{
			public int Status = 200;
			public List<string> Headers = new List<string>();
			public string Body = "";

			public string Header(string Name) => Headers.Where(h => h.StartsWith(Name + ": ", StringComparison.OrdinalIgnoreCase)).Select(h => h.Substring(Name.Length + 2)).FirstOrDefault();
			public string Location => Header("Location");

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

			/// <summary>The text of the page's message (WebErrorMessage), lines joined by newlines; empty when none shows.</summary>
			public string Message
			{
				get
				{
					Match m = Regex.Match(Body, "class=\"WebErrorMessage\">(.*?)</div>", RegexOptions.Singleline);
					return m.Success ? HttpUtility.HtmlDecode(Regex.Replace(m.Groups[1].Value.Trim(), @"\s*<br />\s*", "\n")) : "";
				}
			}

			/// <summary>The text a multi-line box shows.</summary>
			public string TextArea(string Id)
			{
				Match m = Regex.Match(Body, "<textarea[^>]*id=\"ctl00_ContentPlaceHolder1_" + Id + "\">\r?\n(.*?)</textarea>", RegexOptions.Singleline);
				return HttpUtility.HtmlDecode(m.Groups[1].Value);
			}
		}
	}

	/// <summary>A browser signed in on the site: keeps its cookies and the last page it got, and posts pages back with their hidden fields.</summary>
	class Browser
	{
		public const string Content = "ctl00$ContentPlaceHolder1$";
		readonly PageHost.Remote m_Host;
		readonly Dictionary<string, string> m_Cookies = new Dictionary<string, string>();
		string m_Url = "";
		public PageHost.Answer Last;

		/// <summary>A browser of the site on this scheduler data (PageHost.SchedulerData when none is given).</summary>
		public Browser(string Data = null, string UserName = "alice")
		{
			m_Host = PageHost.App(Data ?? PageHost.SchedulerData);
			KeyValuePair<string, string> auth = m_Host.SignedIn(UserName);
			m_Cookies[auth.Key] = auth.Value;
		}

		public void SetCookie(string Name, string Value) { m_Cookies[Name] = Value; }

		public string Cookie(string Name) => m_Cookies.TryGetValue(Name, out string value) ? value : null;

		public PageHost.Answer Get(string Url)
		{
			m_Url = Url;
			return Send("GET", "");
		}

		/// <summary>Posts the last page back (or the given one) with its hidden fields and these fields: names under the
		/// content placeholder (those starting "__" as they are), a value starting "$" names such a control; a null value
		/// is not sent, as an unchecked box.</summary>
		public PageHost.Answer Post(params string[] NamesAndValues) => PostBack(Last, NamesAndValues);

		public PageHost.Answer PostBack(PageHost.Answer Page, params string[] NamesAndValues)
		{
			var fields = new Dictionary<string, string>();
			foreach (Match hidden in Regex.Matches(Page.Body, "<input type=\"hidden\" name=\"(__[A-Z]+)\" id=\"[^\"]*\" value=\"([^\"]*)\""))
				fields[hidden.Groups[1].Value] = HttpUtility.HtmlDecode(hidden.Groups[2].Value);
			for (int i = 0; i + 1 < NamesAndValues.Length; i += 2)
			{
				string name = NamesAndValues[i], value = NamesAndValues[i + 1];
				if (value != null) fields[name.StartsWith("__") ? name : Content + name] = value.StartsWith("$") ? Content + value.Substring(1) : value;
			}
			return Send("POST", string.Join("&", fields.Select(f => HttpUtility.UrlEncode(f.Key) + "=" + HttpUtility.UrlEncode(f.Value))));
		}

		PageHost.Answer Send(string Verb, string Form)
		{
			Last = m_Host.Send(Verb, m_Url, Form, string.Join("; ", m_Cookies.Select(c => c.Key + "=" + c.Value)));
			foreach (string cookie in Last.Headers.Where(h => h.StartsWith("Set-Cookie: ", StringComparison.OrdinalIgnoreCase)).Select(h => h.Substring(12).Split(';')[0]))
			{
				string[] pair = cookie.Split(new[] { '=' }, 2);
				m_Cookies[pair[0].Trim()] = pair.Length > 1 ? pair[1] : "";
			}
			return Last;
		}
	}
}
