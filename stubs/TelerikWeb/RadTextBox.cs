// Stand-in for Telerik.Web.UI.RadTextBox: a text box (single or multi-line through TextMode) that posts back its text.
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
	public class RadTextBox : TextBox
	{
	}
}
