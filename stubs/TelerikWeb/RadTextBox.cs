// Stand-in for Telerik.Web.UI.RadTextBox: a text box (single or multi-line through TextMode) that posts back its text.
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
	public class RadTextBox : TextBox
	{
		/// <summary>A multi-line box shows its text exactly, lines and all, without the writer's indenting.</summary>
		protected override void Render(HtmlTextWriter writer)
		{
			if (TextMode != TextBoxMode.MultiLine)
			{
				base.Render(writer);
				return;
			}
			RenderBeginTag(writer);
			// The line break right after <textarea> is not part of the text.
			writer.InnerWriter.Write(writer.NewLine);
			HttpUtility.HtmlEncode(Text, writer.InnerWriter);
			RenderEndTag(writer);
		}
	}
}
