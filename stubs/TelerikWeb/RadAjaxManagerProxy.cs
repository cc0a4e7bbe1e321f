// Stand-in for Telerik.Web.UI.RadAjaxManagerProxy (a content page's AJAX manager proxy). Pages here post back whole, so it renders nothing of its own.
using System.Web.UI;

namespace Telerik.Web.UI
{
	[ParseChildren(true), PersistChildren(false)]
	public class RadAjaxManagerProxy : Control
	{
		protected override void Render(HtmlTextWriter writer) { }
	}
}
