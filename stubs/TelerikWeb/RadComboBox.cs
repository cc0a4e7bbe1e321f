// Stand-in for Telerik.Web.UI.RadComboBox: a drop-down list bound from a data source (text and value fields) or
// filled with RadComboBoxItems, keeping its items and selection across postbacks and raising SelectedIndexChanged.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
	/// <summary>
	/// Renders a plain select whose options come from DataSource when bound or from added items;
	/// the items are kept in view state as text and value pairs beside SelectedIndex, and on
	/// postback the posted value is looked up with FindIndexByValue, so that a changed index raises
	/// SelectedIndexChanged.
	/// </summary>
	public class RadComboBoxItem
	{
		public RadComboBoxItem(string text, string value) { Text = text; Value = value; }
		public string Text { get; set; } = "";
		public string Value { get; set; } = "";
	}

	public class RadComboBoxItemCollection : IEnumerable<RadComboBoxItem>
	{
		private readonly List<RadComboBoxItem> m_Items = new List<RadComboBoxItem>();
		public void Add(RadComboBoxItem item) { m_Items.Add(item); }
		public void Clear() { m_Items.Clear(); }
		public int Count => m_Items.Count;
		public RadComboBoxItem this[int index] => m_Items[index];
		public int FindIndexByValue(string value) => m_Items.FindIndex(i => i.Value == value);
		public IEnumerator<RadComboBoxItem> GetEnumerator() => m_Items.GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
	}

	/// <summary>
	/// Carries nothing in this stub, unlike Telerik, whose args give the old and new text and value
	/// of the selection.
	/// </summary>
	public class RadComboBoxSelectedIndexChangedEventArgs : EventArgs
	{
	}

	public delegate void RadComboBoxSelectedIndexChangedEventHandler(object sender, RadComboBoxSelectedIndexChangedEventArgs e);

	public class RadComboBox : WebControl, IPostBackDataHandler
	{
		public RadComboBox() : base(HtmlTextWriterTag.Select) { }

		public RadComboBoxItemCollection Items { get; } = new RadComboBoxItemCollection();

		public object DataSource { get; set; }
		public string DataTextField { get; set; } = "";
		public string DataValueField { get; set; } = "";
		public bool AutoPostBack { get; set; }

		/// <summary>-1 when nothing is selected.</summary>
		public int SelectedIndex
		{
			get { return (int?)ViewState["SelectedIndex"] ?? -1; }
			set { ViewState["SelectedIndex"] = value; }
		}

		public string SelectedValue => SelectedIndex >= 0 && SelectedIndex < Items.Count ? Items[SelectedIndex].Value : "";

		public event RadComboBoxSelectedIndexChangedEventHandler SelectedIndexChanged;

		/// <summary>Raises DataBinding (whose handlers may set DataSource), then fills the items from DataSource.</summary>
		protected override void OnDataBinding(EventArgs e)
		{
			base.OnDataBinding(e);
			if (!(DataSource is IEnumerable rows)) return;
			Items.Clear();
			foreach (object row in rows)
			{
				string text = string.IsNullOrEmpty(DataTextField) ? Convert.ToString(row) : DataBinder.GetPropertyValue(row, DataTextField, null);
				string value = string.IsNullOrEmpty(DataValueField) ? text : DataBinder.GetPropertyValue(row, DataValueField, null);
				Items.Add(new RadComboBoxItem(text, value));
			}
			SelectedIndex = -1;
		}

		protected override object SaveViewState()
		{
			var items = new List<string[]>();
			foreach (RadComboBoxItem item in Items) items.Add(new[] { item.Text, item.Value });
			return new Pair(base.SaveViewState(), items.ToArray());
		}

		protected override void LoadViewState(object savedState)
		{
			var pair = savedState as Pair;
			if (pair == null) { base.LoadViewState(savedState); return; }
			base.LoadViewState(pair.First);
			Items.Clear();
			foreach (string[] item in (string[][])pair.Second) Items.Add(new RadComboBoxItem(item[0], item[1]));
		}

		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender(e);
			Page?.RegisterRequiresPostBack(this);
		}

		protected override void AddAttributesToRender(HtmlTextWriter writer)
		{
			writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
			if (AutoPostBack && Page != null)
				writer.AddAttribute(HtmlTextWriterAttribute.Onchange, Page.ClientScript.GetPostBackEventReference(this, ""));
			base.AddAttributesToRender(writer);
		}

		protected override void RenderContents(HtmlTextWriter writer)
		{
			for (int i = 0; i < Items.Count; i++)
			{
				writer.AddAttribute(HtmlTextWriterAttribute.Value, Items[i].Value);
				if (i == SelectedIndex) writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected");
				writer.RenderBeginTag(HtmlTextWriterTag.Option);
				writer.WriteEncodedText(Items[i].Text);
				writer.RenderEndTag();
			}
		}

		public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
		{
			string posted = postCollection[postDataKey];
			if (posted == null) return false;
			int index = Items.FindIndexByValue(posted);
			if (index == SelectedIndex) return false;
			SelectedIndex = index;
			return true;
		}

		public void RaisePostDataChangedEvent()
		{
			SelectedIndexChanged?.Invoke(this, new RadComboBoxSelectedIndexChangedEventArgs());
		}
	}
}
