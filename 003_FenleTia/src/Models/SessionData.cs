using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Principal;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.Security;
using SPIEnumLib;

namespace FenleTia.Models
{
	/// <summary>
	/// One browser's session, found again by its SPISessionId cookie: who is signed in, the user's groups, the job
	/// and group filters kept for the browser, the SignalR connections of its pages and the effective permissions
	/// worked out for them. Shared by the pages and the hub.
	/// </summary>
	public class SessionData
	{
		public const string SessionCookieName = "SPISessionId";
		public const string JobFiltersCookieName = "SPIJobFilters";
		public const string GroupFiltersCookieName = "SPIGroupFilters";

		private static string ModuleName = "SessionData";

		//                                 SPISessionId
		private static Dictionary<Guid, SessionData> Sessions = new Dictionary<Guid, SessionData>();

		/// <summary>Effective permissions by connection id and job key, with the time they stop being valid.</summary>
		private Dictionary<string, KeyValuePair<SPIEnums.PermissionGrantedFlags, DateTime>> PermissionCache = new Dictionary<string, KeyValuePair<SPIEnums.PermissionGrantedFlags, DateTime>>();

		private SessionData(Guid SPISessionId)
		{
			this.SPISessionId = SPISessionId;
			LastUsedUtc = DateTime.UtcNow;
		}

		public Guid SPISessionId { get; }

		private bool IdentityKnown;

		/// <summary>The signed-in user's name; empty while nobody is signed in.</summary>
		public string IdentityName { get; private set; } = "";

		/// <summary>The signed-in user's groups, from ASP.NET Roles.</summary>
		public List<string> GroupsForUser { get; private set; } = new List<string>();

		/// <summary>Job name patterns (* and ?); with any set, only jobs matching one are viewed.</summary>
		public List<string> JobFilters { get; private set; } = new List<string>();

		/// <summary>Group name patterns (* and ?); with any set, only jobs of a matching group are viewed.</summary>
		public List<string> GroupFilters { get; private set; } = new List<string>();

		/// <summary>The SignalR connections of this browser's pages; lock it while using it.</summary>
		public List<string> SignalRConnectionIds { get; } = new List<string>();

		public DateTime LastUsedUtc { get; private set; }

		/// <summary>
		/// The session of the browser's SPISessionId cookie, or a new one (with the filters from the browser's
		/// cookies) whose id is then sent back in that cookie.
		/// </summary>
		public static SessionData FindOrCreateSessionData(HttpRequest Request, HttpResponse Response, IIdentity Identity)
		{
			return FindOrCreateSessionData(new HttpRequestWrapper(Request), new HttpResponseWrapper(Response), Identity);
		}

		public static SessionData FindOrCreateSessionData(HttpRequestBase Request, HttpResponseBase Response, IIdentity Identity)
		{
			Guid SPISessionId = Guid.Empty;
			HttpCookie SessionCookie = Request.Cookies[SessionCookieName];
			if (SessionCookie != null)
				Guid.TryParse(SessionCookie.Value, out SPISessionId);

			bool Created;
			SessionData Session = FindOrCreate(SPISessionId, Identity, out Created);
			if (Created)
			{
				Session.JobFilters = FiltersFromCookie(Request.Cookies[JobFiltersCookieName]);
				Session.GroupFilters = FiltersFromCookie(Request.Cookies[GroupFiltersCookieName]);
			}

			if (Session.SPISessionId != SPISessionId)
				Response.Cookies.Set(new HttpCookie(SessionCookieName, Session.SPISessionId.ToString()) { HttpOnly = true, Path = CookiePath(Request) });

			return Session;
		}

		/// <summary>The session of that id (as the hub reads it from the cookie), or a new one.</summary>
		public static SessionData FindOrCreateSessionData(Guid SPISessionId, IIdentity Identity)
		{
			bool Created;
			return FindOrCreate(SPISessionId, Identity, out Created);
		}

		private static SessionData FindOrCreate(Guid SPISessionId, IIdentity Identity, out bool Created)
		{
			SessionData Session;
			lock (Sessions)
			{
				Created = SPISessionId == Guid.Empty || !Sessions.TryGetValue(SPISessionId, out Session);
				if (Created)
				{
					Session = new SessionData(SPISessionId == Guid.Empty ? Guid.NewGuid() : SPISessionId);
					Sessions.Add(Session.SPISessionId, Session);
				}
				else
				{
					Session = Sessions[SPISessionId];
				}
				Session.LastUsedUtc = DateTime.UtcNow;
			}

			Session.SetIdentity(Identity);
			return Session;
		}

		/// <summary>Takes the request's user; a different user than before gets their own groups and permissions.</summary>
		private void SetIdentity(IIdentity Identity)
		{
			string Name = (Identity != null && Identity.IsAuthenticated) ? (Identity.Name ?? "") : "";
			lock (this)
			{
				if (IdentityKnown && Name == IdentityName)
					return;

				List<string> Groups = new List<string>();
				if (Name.Length > 0 && Roles.Enabled)
					Groups.AddRange(Roles.GetRolesForUser(Name));

				IdentityName = Name;
				GroupsForUser = Groups;
				IdentityKnown = true;
				ClearPermissions();
			}
		}

		/// <summary>
		/// Keeps the filters (one per line) for this session and in the browser's cookies.
		/// </summary>
		public void SaveFilters(HttpRequest Request, HttpResponse Response, string JobFiltersText, string GroupFiltersText)
		{
			SaveFilters(new HttpRequestWrapper(Request), new HttpResponseWrapper(Response), JobFiltersText, GroupFiltersText);
		}

		public void SaveFilters(HttpRequestBase Request, HttpResponseBase Response, string JobFiltersText, string GroupFiltersText)
		{
			int RoutineId = 0;
			try
			{
				RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + "." + "SaveFilters");

				lock (this)
				{
					JobFilters = FiltersFromText(JobFiltersText);
					GroupFilters = FiltersFromText(GroupFiltersText);
					ClearPermissions();
				}

				DateTime Expires = DateTime.Now.AddYears(1);
				Response.Cookies.Set(new HttpCookie(JobFiltersCookieName, HttpUtility.UrlEncode(string.Join("\n", JobFilters))) { Expires = Expires, Path = CookiePath(Request) });
				Response.Cookies.Set(new HttpCookie(GroupFiltersCookieName, HttpUtility.UrlEncode(string.Join("\n", GroupFilters))) { Expires = Expires, Path = CookiePath(Request) });
			}
			finally
			{
				SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId);
			}
		}

		/// <summary>
		/// Releases the sessions unused for Settings.JobPermissionsExpireIntervalInMinutes that hold no SignalR
		/// connection.
		/// </summary>
		public static void ReleaseObsoleteSessions()
		{
			DateTime OldestUse = DateTime.UtcNow.AddMinutes(-(double)App_Code.Settings.JobPermissionsExpireIntervalInMinutes);
			lock (Sessions)
			{
				foreach (SessionData Session in Sessions.Values.ToList())
				{
					bool Connected;
					lock (Session.SignalRConnectionIds)
					{
						Connected = Session.SignalRConnectionIds.Count > 0;
					}
					if (!Connected && Session.LastUsedUtc < OldestUse)
						Sessions.Remove(Session.SPISessionId);
				}
			}
		}

		/// <summary>
		/// What this session's user may do with the job on that connection: the permissions the job gives the
		/// user's groups, or none when the session's filters leave the job out. Kept for
		/// Settings.JobPermissionsTtlInMinutes.
		/// </summary>
		public SPIEnums.PermissionGrantedFlags EffectivePermissions(SPIStatusMonLib.JobStatusItem Job, string ConnectionId)
		{
			string Key = ConnectionId + "\n" + Job.EntKey;
			DateTime Now = DateTime.UtcNow;
			lock (this)
			{
				KeyValuePair<SPIEnums.PermissionGrantedFlags, DateTime> Cached;
				if (PermissionCache.TryGetValue(Key, out Cached) && Cached.Value > Now)
					return Cached.Key;

				SPIEnums.PermissionGrantedFlags Permissions = SPIEnums.PermissionGrantedFlags.None;
				var JobGroups = Job.GroupPermissions ?? new Dictionary<string, SPIEnums.PermissionGrantedFlags>();
				bool Filtered = (JobFilters.Count > 0 && !JobFilters.Any(f => MatchesPattern(Job.ScheduleName, f)))
					|| (GroupFilters.Count > 0 && !JobGroups.Keys.Any(g => GroupFilters.Any(f => MatchesPattern(g, f))));
				if (!Filtered)
				{
					foreach (var Group in JobGroups)
					{
						if (GroupsForUser.Contains(Group.Key, StringComparer.OrdinalIgnoreCase))
							Permissions |= Group.Value;
					}
				}

				PermissionCache[Key] = new KeyValuePair<SPIEnums.PermissionGrantedFlags, DateTime>(Permissions, Now.AddMinutes(App_Code.Settings.JobPermissionsTtlInMinutes));
				return Permissions;
			}
		}

		private void ClearPermissions()
		{
			lock (this)
			{
				PermissionCache.Clear();
			}
		}

		/// <summary>True when the name matches the pattern, * standing for any run of characters and ? for one; case is ignored.</summary>
		public static bool MatchesPattern(string Name, string Pattern)
		{
			string Expression = "^" + Regex.Escape(Pattern).Replace("\\*", ".*").Replace("\\?", ".") + "$";
			return Regex.IsMatch(Name ?? "", Expression, RegexOptions.IgnoreCase | RegexOptions.Singleline);
		}

		private static List<string> FiltersFromText(string Text)
		{
			return (Text ?? "").Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries).Select(f => f.Trim()).Where(f => f.Length > 0).ToList();
		}

		private static List<string> FiltersFromCookie(HttpCookie Cookie)
		{
			return Cookie == null ? new List<string>() : FiltersFromText(HttpUtility.UrlDecode(Cookie.Value));
		}

		private static string CookiePath(HttpRequestBase Request)
		{
			return string.IsNullOrEmpty(Request.ApplicationPath) ? "/" : Request.ApplicationPath;
		}
	}
}
