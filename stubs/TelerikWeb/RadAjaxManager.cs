// Stand-in for Telerik.Web.UI.RadAjaxManager (the page's AJAX manager). Pages here post back whole, so it renders nothing of its own.
using System.Web.UI;

namespace Telerik.Web.UI
{
	[ParseChildren(true), PersistChildren(false)]
	public class RadAjaxManager : Control
	{
		protected override void Render(HtmlTextWriter writer) { }
	}
}
