/*
 * Copies two job-permission minute values from the application's generated settings into static
 * properties once, on the first use of the class. The setters stay public, so a later write
 * replaces the configured value.
 */
using System.Web;

namespace FenleTia.App_Code
{
    public class Settings
    {
        static Settings()
        {
            JobPermissionsTtlInMinutes = (uint)FenleTia.Properties.Settings.Default.JobPermissionsTtlInMinutes;
            JobPermissionsExpireIntervalInMinutes = (uint)FenleTia.Properties.Settings.Default.JobPermissionsExpireIntervalInMinutes;
        }

        public static uint JobPermissionsTtlInMinutes { get; set; }
        public static uint JobPermissionsExpireIntervalInMinutes { get; set; }

    }
}
