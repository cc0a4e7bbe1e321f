// Stand-in for Telerik.Web.UI.RadSkinManager (the skin manager). Pages here post back whole, so it renders nothing of its own.
using System.Web.UI;

namespace Telerik.Web.UI
{
	[ParseChildren(true), PersistChildren(false)]
	public class RadSkinManager : Control
	{
		protected override void Render(HtmlTextWriter writer) { }
	}
}
