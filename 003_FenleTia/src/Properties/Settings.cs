namespace FenleTia.Properties
{
	/// <summary>
	/// The application settings of the web part; the values are in Web.config (applicationSettings), the defaults
	/// below apply when it has none.
	/// </summary>
	public sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase
	{
		private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

		public static Settings Default
		{
			get { return defaultInstance; }
		}

		/// <summary>How long a job's effective permissions for a connection are kept before they are worked out again.</summary>
		[global::System.Configuration.ApplicationScopedSettingAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("5")]
		public int JobPermissionsTtlInMinutes
		{
			get { return ((int)(this["JobPermissionsTtlInMinutes"])); }
		}

		/// <summary>How long a browser session may go unused before it is released.</summary>
		[global::System.Configuration.ApplicationScopedSettingAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("20")]
		public int JobPermissionsExpireIntervalInMinutes
		{
			get { return ((int)(this["JobPermissionsExpireIntervalInMinutes"])); }
		}
	}
}
