// Stand-in for Telerik.Web.UI.RadAjaxLoadingPanel (the panel shown while an AJAX request runs). Pages here post back whole, so it renders nothing of its own.
using System.Web.UI;

namespace Telerik.Web.UI
{
	[ParseChildren(true), PersistChildren(false)]
	public class RadAjaxLoadingPanel : Control
	{
		protected override void Render(HtmlTextWriter writer) { }
	}
}
