// Stand-in for the directory (the users' groups) the web app signs users in against: an ASP.NET RoleProvider
// that gives each user the groups listed in its Web.config entry, one attribute per user:
//   <add name="DirectoryRoles" type="DirectoryRoles.ConfigRoleProvider, DirectoryRoles" user.alice="Operators,Viewers" />
// The directory is read-only here: adding or removing users and groups is refused.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Configuration.Provider;
using System.Linq;
using System.Web.Security;

namespace DirectoryRoles
{
	public class ConfigRoleProvider : RoleProvider
	{
		private const string UserPrefix = "user.";
		private readonly Dictionary<string, string[]> m_Groups = new Dictionary<string, string[]>(StringComparer.OrdinalIgnoreCase);

		public override string ApplicationName { get; set; } = "/";

		public override void Initialize(string name, NameValueCollection config)
		{
			if (config == null) throw new ArgumentNullException(nameof(config));
			base.Initialize(string.IsNullOrEmpty(name) ? "DirectoryRoles" : name, config);
			if (!string.IsNullOrEmpty(config["applicationName"])) ApplicationName = config["applicationName"];
			foreach (string key in config.AllKeys.Where(k => k.StartsWith(UserPrefix, StringComparison.OrdinalIgnoreCase)))
			{
				m_Groups[key.Substring(UserPrefix.Length)] = (config[key] ?? "")
					.Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries).Select(g => g.Trim()).Where(g => g.Length > 0).ToArray();
			}
		}

		public override string[] GetRolesForUser(string username)
		{
			return username != null && m_Groups.TryGetValue(username, out string[] groups) ? (string[])groups.Clone() : new string[0];
		}

		public override bool IsUserInRole(string username, string roleName)
		{
			return GetRolesForUser(username).Contains(roleName, StringComparer.OrdinalIgnoreCase);
		}

		public override string[] GetAllRoles()
		{
			return m_Groups.Values.SelectMany(g => g).Distinct(StringComparer.OrdinalIgnoreCase).ToArray();
		}

		public override bool RoleExists(string roleName)
		{
			return GetAllRoles().Contains(roleName, StringComparer.OrdinalIgnoreCase);
		}

		public override string[] GetUsersInRole(string roleName)
		{
			return m_Groups.Where(u => u.Value.Contains(roleName, StringComparer.OrdinalIgnoreCase)).Select(u => u.Key).ToArray();
		}

		public override string[] FindUsersInRole(string roleName, string usernameToMatch)
		{
			return GetUsersInRole(roleName).Where(u => u.IndexOf(usernameToMatch ?? "", StringComparison.OrdinalIgnoreCase) >= 0).ToArray();
		}

		public override void CreateRole(string roleName) { throw ReadOnly(); }
		public override bool DeleteRole(string roleName, bool throwOnPopulatedRole) { throw ReadOnly(); }
		public override void AddUsersToRoles(string[] usernames, string[] roleNames) { throw ReadOnly(); }
		public override void RemoveUsersFromRoles(string[] usernames, string[] roleNames) { throw ReadOnly(); }

		private static ProviderException ReadOnly() => new ProviderException("The directory's groups are read from Web.config and cannot be changed here.");
	}
}
