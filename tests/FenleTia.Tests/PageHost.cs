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

namespace FenleTia.Tests
{
	/// <summary>
	/// The web application (its markup, Web.config and assemblies, with the scheduler data below) run in an ASP.NET
	/// application domain of its own, asked page by page as a browser would: GET, then POST of the page's form with
	/// its view state, cookies kept per browser.
	/// </summary>
	static class PageHost
	{
		public const string SyncDB = "6f1d3c2a-0b7e-4d55-9a61-2c3e8f0a1c01";
		public const string HubDB = "6f1d3c2a-0b7e-4d55-9a61-2c3e8f0a1c03";
		public const string RuleSet = "3c9e4b7a-2222-4d1e-9b00-00000000c004";
		public static readonly DateTime Now = DateTime.UtcNow;

		/// <summary>
		/// The schedulers of the hosted application. Job 5 (Payroll Copy): alerts of executions 2 and 3, one resolved,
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

		/// <summary>The application, started on first use.</summary>
		public static Remote App => s_App.Value;

		static readonly Lazy<Remote> s_App = new Lazy<Remote>(() =>
		{
			string app = AppFolder();
			string root = Path.Combine(Path.GetTempPath(), "FenleTia.Pages-" + Guid.NewGuid().ToString("N"));
			foreach (string file in Directory.GetFiles(app, "*", SearchOption.AllDirectories))
			{
				string rel = file.Substring(app.Length + 1);
				if (rel.StartsWith("obj") || !Regex.IsMatch(rel, @"\.(aspx|Master|asax|config)$|^bin[/\\]")) continue;
				Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(root, rel)));
				File.Copy(file, Path.Combine(root, rel));
			}
			foreach (string file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll"))
				File.Copy(file, Path.Combine(root, "bin", Path.GetFileName(file)), true);
			File.WriteAllText(Path.Combine(root, "bin", "SchedulerStandInData.xml"), SchedulerData);
			AppDomain.CurrentDomain.ProcessExit += (s, e) => { try { Directory.Delete(root, true); } catch (IOException) { } };
			var host = (Remote)ApplicationHost.CreateApplicationHost(typeof(Remote), "/", root);
			// The first request starts the application (and its scheduler connection) before the tests ask.
			host.Send("GET", "/Account/Login", null, new Dictionary<string, string>());
			return host;
		});

		static string AppFolder()
		{
			for (var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); dir != null; dir = dir.Parent)
			{
				string app = Path.Combine(dir.FullName, "003_FenleTia", "src");
				if (Directory.Exists(app)) return app;
			}
			throw new DirectoryNotFoundException("003_FenleTia/src");
		}

		public class Remote : MarshalByRefObject
		{
			/// <summary>Cookies a browser signed in as that user holds (the forms sign-in cookie).</summary>
			public Dictionary<string, string> SignedIn(string UserName)
			{
				HttpCookie auth = FormsAuthentication.GetAuthCookie(UserName, false);
				return new Dictionary<string, string> { [auth.Name] = auth.Value };
			}

			/// <summary>Runs one request; the answer carries the cookies sent, updated with those set.</summary>
			public Answer Send(string Verb, string PathAndQuery, string Form, Dictionary<string, string> Cookies)
			{
				string[] parts = PathAndQuery.TrimStart('/').Split(new[] { '?' }, 2);
				var output = new StringWriter();
				var wr = new Worker(parts[0], parts.Length > 1 ? parts[1] : "", output, Verb, Encoding.UTF8.GetBytes(Form ?? ""),
					string.Join("; ", Cookies.Select(c => c.Key + "=" + c.Value)));
				HttpRuntime.ProcessRequest(wr);
				wr.Done.WaitOne(60000);
				foreach (string set in wr.SetCookies)
				{
					string[] nv = set.Split(';')[0].Split(new[] { '=' }, 2);
					Cookies[nv[0].Trim()] = nv.Length > 1 ? nv[1] : "";
				}
				return new Answer { Status = wr.Status, Location = wr.Location, Body = output.ToString(), Cookies = Cookies };
			}

			public override object InitializeLifetimeService() => null;
		}

		[Serializable]
		public class Answer
		{
			public int Status;
			public string Location;
			public string Body;
			public Dictionary<string, string> Cookies;
		}

		class Worker : SimpleWorkerRequest
		{
			readonly string m_Verb;
			readonly byte[] m_Body;
			readonly string m_Cookies;
			public readonly ManualResetEvent Done = new ManualResetEvent(false);
			public readonly List<string> SetCookies = new List<string>();
			public int Status = 200;
			public string Location;

			public Worker(string Page, string Query, TextWriter Output, string Verb, byte[] Body, string Cookies) : base(Page, Query, Output)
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

			public override void SendStatus(int statusCode, string statusDescription) { Status = statusCode; }

			public override void SendKnownResponseHeader(int index, string value)
			{
				if (index == HeaderSetCookie) SetCookies.Add(value);
				else if (index == HeaderLocation) Location = value;
			}

			public override void SendUnknownResponseHeader(string name, string value)
			{
				if (string.Equals(name, "Set-Cookie", StringComparison.OrdinalIgnoreCase)) SetCookies.Add(value);
				else if (string.Equals(name, "Location", StringComparison.OrdinalIgnoreCase)) Location = value;
			}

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
	}

	/// <summary>One browser: its cookies, and the last page it got.</summary>
	class Browser
	{
		public const string Content = "ctl00$ContentPlaceHolder1$";
		readonly PageHost.Remote m_Host;
		Dictionary<string, string> m_Cookies;
		string m_Url = "";
		public PageHost.Answer Last;

		public Browser(string UserName, params KeyValuePair<string, string>[] Cookies)
		{
			m_Host = PageHost.App;
			m_Cookies = m_Host.SignedIn(UserName);
			foreach (var c in Cookies) m_Cookies[c.Key] = c.Value;
		}

		public PageHost.Answer Get(string Url)
		{
			m_Url = Url;
			return Keep(m_Host.Send("GET", Url, null, m_Cookies));
		}

		/// <summary>Posts the last page back with its hidden fields and these fields (names under the content placeholder;
		/// a null value is not sent, as an unchecked box).</summary>
		public PageHost.Answer Post(params string[] NamesAndValues)
		{
			var form = new StringBuilder();
			foreach (Match hidden in Regex.Matches(Last.Body, "<input type=\"hidden\" name=\"(__[A-Z]+)\" id=\"[^\"]*\" value=\"([^\"]*)\""))
				form.Append(hidden.Groups[1].Value).Append('=').Append(HttpUtility.UrlEncode(HttpUtility.HtmlDecode(hidden.Groups[2].Value))).Append('&');
			for (int i = 0; i + 1 < NamesAndValues.Length; i += 2)
				if (NamesAndValues[i + 1] != null) form.Append(HttpUtility.UrlEncode(Content + NamesAndValues[i])).Append('=').Append(HttpUtility.UrlEncode(NamesAndValues[i + 1])).Append('&');
			return Keep(m_Host.Send("POST", m_Url, form.ToString(), m_Cookies));
		}

		PageHost.Answer Keep(PageHost.Answer Answer)
		{
			m_Cookies = Answer.Cookies;
			return Last = Answer;
		}

		/// <summary>The text of the page's message (WebErrorMessage), lines joined by newlines; empty when none shows.</summary>
		public string Message
		{
			get
			{
				Match m = Regex.Match(Last.Body, "class=\"WebErrorMessage\">(.*?)</div>", RegexOptions.Singleline);
				return m.Success ? HttpUtility.HtmlDecode(Regex.Replace(m.Groups[1].Value.Trim(), @"\s*<br />\s*", "\n")) : "";
			}
		}

		/// <summary>The text a multi-line box shows.</summary>
		public string TextArea(string Id)
		{
			Match m = Regex.Match(Last.Body, "<textarea[^>]*id=\"ctl00_ContentPlaceHolder1_" + Id + "\">\r?\n(.*?)</textarea>", RegexOptions.Singleline);
			return HttpUtility.HtmlDecode(m.Groups[1].Value);
		}

		public string Cookie(string Name) => m_Cookies.TryGetValue(Name, out string value) ? value : null;
	}
}
