using System;
using System.Web;
using System.Web.UI;

namespace FenleTia.Controls
{
	/// <summary>
	/// Shows a page's error or result message; renders nothing while Text is empty. The text is not kept across
	/// postbacks, so a message shows only on the response of the request that set it.
	/// </summary>
	public class WebErrorMessage : Control
	{
		public string Text { get; set; } = "";

		public string CssClass { get; set; } = "WebErrorMessage";

		protected override void Render(HtmlTextWriter writer)
		{
			if (string.IsNullOrEmpty(Text))
				return;

			writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
			writer.AddAttribute(HtmlTextWriterAttribute.Class, CssClass);
			writer.RenderBeginTag(HtmlTextWriterTag.Div);
			// Each line of the message shows on its own line.
			string[] lines = Text.Replace("\r\n", "\n").Split('\n');
			for (int i = 0; i < lines.Length; i++)
			{
				if (i > 0)
					writer.WriteBreak();
				writer.WriteEncodedText(lines[i]);
			}
			writer.RenderEndTag();
		}
	}
}
