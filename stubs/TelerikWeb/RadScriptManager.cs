// Stand-in for Telerik.Web.UI.RadScriptManager (the page's script manager). Pages here post back whole, so it renders nothing of its own.
using System.Web.UI;

namespace Telerik.Web.UI
{
	[ParseChildren(true), PersistChildren(false)]
	public class RadScriptManager : Control
	{
		protected override void Render(HtmlTextWriter writer) { }
	}
}
