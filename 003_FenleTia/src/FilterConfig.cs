/*
 * Adds the MVC error-handling filter globally for all controller actions.
 */
using System.Web;
using System.Web.Mvc;

namespace FenleTia
{
	public class FilterConfig
	{
		public static void RegisterGlobalFilters(GlobalFilterCollection filters)
		{
			filters.Add(new HandleErrorAttribute());
		}
	}
}
