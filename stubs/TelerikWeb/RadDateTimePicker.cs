// Stand-in for Telerik.Web.UI.RadDateTimePicker: a date and time field whose SelectedDate is posted back.
using System;
using System.Collections.Specialized;
using System.Globalization;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
	/// <summary>
	/// Renders a text input showing SelectedDate in DateFormat and reads the posted text back
	/// (exact form, then a loose parse, else null); unlike Telerik, it raises no
	/// SelectedDateChanged.
	/// </summary>
	public class RadDateTimePicker : WebControl, IPostBackDataHandler
	{
		/// <summary>The form the field shows and reads back.</summary>
		public const string DateFormat = "yyyy-MM-dd HH:mm:ss";

		public RadDateTimePicker() : base(HtmlTextWriterTag.Input) { }

		/// <summary>Null when the field is empty or holds no date.</summary>
		public DateTime? SelectedDate
		{
			get { return (DateTime?)ViewState["SelectedDate"]; }
			set { ViewState["SelectedDate"] = value; }
		}

		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender(e);
			Page?.RegisterRequiresPostBack(this);
		}

		protected override void AddAttributesToRender(HtmlTextWriter writer)
		{
			writer.AddAttribute(HtmlTextWriterAttribute.Type, "text");
			writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
			writer.AddAttribute(HtmlTextWriterAttribute.Value, SelectedDate?.ToString(DateFormat, CultureInfo.InvariantCulture) ?? "");
			base.AddAttributesToRender(writer);
		}

		public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
		{
			string text = (postCollection[postDataKey] ?? "").Trim();
			DateTime? posted = null;
			if (DateTime.TryParseExact(text, DateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime exact))
				posted = exact;
			else if (DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime loose))
				posted = loose;
			SelectedDate = posted;
			return false;
		}

		public void RaisePostDataChangedEvent() { }
	}
}
