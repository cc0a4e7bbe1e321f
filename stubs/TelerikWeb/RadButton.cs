// Stand-in for Telerik.Web.UI.RadButton: a submit button that posts back and raises Click.
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
	public class RadButton : Button
	{
	}
}
