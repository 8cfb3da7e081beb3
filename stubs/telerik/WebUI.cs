// Stands in for Telerik.Web.UI (Telerik UI for ASP.NET AJAX): the controls the pages use, as plain
// controls on ASP.NET's own (buttons, text boxes, lists, panels, script manager) that render ordinary HTML
// and raise their events through ordinary postbacks; no skins, no AJAX. The grid is in Grid.cs.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public class RadScriptManager : ScriptManager { }
    /// <summary>
    /// These render nothing and apply no skin or decoration. Telerik's versions combine style
    /// sheets, apply skins and restyle the form's inputs.
    /// </summary>
    public class RadStyleSheetManager : Control { }
    public class RadSkinManager : Control { }
    public class RadFormDecorator : Control { }
    public class RadCodeBlock : PlaceHolder { }
    public class RadAjaxPanel : Panel { public string LoadingPanelID { get; set; } }

    /// <summary>Shown by the AJAX panels while they load; without AJAX there is nothing to show.</summary>
    public class RadAjaxLoadingPanel : Panel
    {
        protected override void Render(HtmlTextWriter writer) { }
    }

    public enum ButtonToggleType { None, CheckBox }

    /// <summary>A button; with NavigateUrl it opens the address, with ToggleType CheckBox it is a check box
    /// whose clicks post back and raise CheckedChanged.</summary>
    public class RadButton : Button
    {
        public string NavigateUrl { get { return (string)ViewState["NavigateUrl"] ?? ""; } set { ViewState["NavigateUrl"] = value; } }
        public string Target { get; set; }
        /// <summary>A client function called with the button before it opens NavigateUrl.</summary>
        public string OnClientClicking { get; set; }
        public ButtonToggleType ToggleType { get; set; }
        public bool Checked { get { return (bool?)ViewState["Checked"] ?? false; } set { ViewState["Checked"] = value; } }
        public event EventHandler CheckedChanged;

        protected override void RaisePostBackEvent(string eventArgument)
        {
            if (ToggleType != ButtonToggleType.None)
            {
                Checked = !Checked;
                CheckedChanged?.Invoke(this, EventArgs.Empty);
            }
            base.RaisePostBackEvent(eventArgument);
        }

        protected override void Render(HtmlTextWriter writer)
        {
            if (ToggleType == ButtonToggleType.None && NavigateUrl == "") { base.Render(writer); return; }
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            if (ToggleType != ButtonToggleType.None)
            {
                writer.RenderBeginTag(HtmlTextWriterTag.Label);
                writer.AddAttribute(HtmlTextWriterAttribute.Type, "checkbox");
                if (Checked) writer.AddAttribute(HtmlTextWriterAttribute.Checked, "checked");
                writer.AddAttribute(HtmlTextWriterAttribute.Onclick, Page.ClientScript.GetPostBackEventReference(this, ""));
                writer.RenderBeginTag(HtmlTextWriterTag.Input);
                writer.RenderEndTag();
                writer.WriteEncodedText(Text);
                writer.RenderEndTag();
                return;
            }
            string url = ResolveClientUrl(NavigateUrl).Replace("'", "\\'");
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "button");
            writer.AddAttribute(HtmlTextWriterAttribute.Value, Text);
            // Telerik passes OnClientClicking an argument whose set_cancel stops the click. Here
            // the argument is null and the handler's result is ignored, so it cannot stop the
            // navigation.
            writer.AddAttribute(HtmlTextWriterAttribute.Onclick, (string.IsNullOrEmpty(OnClientClicking) ? "" : OnClientClicking + "(this, null);") + (string.IsNullOrEmpty(Target) ? "location.href='" + url + "'" : "window.open('" + url + "','" + Target + "')"));
            writer.RenderBeginTag(HtmlTextWriterTag.Input);
            writer.RenderEndTag();
        }
    }

    /// <summary>A text box showing EmptyMessage while empty.</summary>
    public class RadTextBox : TextBox
    {
        public string EmptyMessage { get; set; }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            if (!string.IsNullOrEmpty(EmptyMessage)) writer.AddAttribute("placeholder", EmptyMessage);
            base.AddAttributesToRender(writer);
        }
    }

    public class DateInputSettings
    {
        public string DateFormat { get; set; }
        public string DisplayDateFormat { get; set; }
    }

    /// <summary>A date and time typed in DateInput.DateFormat.</summary>
    public class RadDateTimePicker : WebControl, IPostBackDataHandler
    {
        public DateInputSettings DateInput { get; } = new DateInputSettings();
        public DateTime? SelectedDate { get { return (DateTime?)ViewState["SelectedDate"]; } set { ViewState["SelectedDate"] = value; } }

        /// <summary>
        /// One format both shows and reads the date, and DisplayDateFormat is never used. Telerik
        /// shows DisplayDateFormat while the input is unfocused and DateFormat while editing, and
        /// adds a calendar and time popup that this plain input lacks.
        /// </summary>
        string Format { get { return DateInput.DateFormat ?? CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern + " " + CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern; } }

        protected override HtmlTextWriterTag TagKey { get { return HtmlTextWriterTag.Input; } }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "text");
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
            writer.AddAttribute(HtmlTextWriterAttribute.Value, SelectedDate.HasValue ? SelectedDate.Value.ToString(Format) : "");
            base.AddAttributesToRender(writer);
        }

        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            string text = postCollection[postDataKey];
            DateTime d;
            DateTime? value = null;
            if (DateTime.TryParseExact(text, Format, CultureInfo.CurrentCulture, DateTimeStyles.None, out d) || DateTime.TryParse(text, out d)) value = d;
            SelectedDate = value;
            return false;
        }

        public void RaisePostDataChangedEvent() { }

        // The format the date was shown in reads it back when posted, before the page sets it again.
        protected override object SaveViewState()
        {
            ViewState["DateFormat"] = DateInput.DateFormat;
            return base.SaveViewState();
        }

        protected override void LoadViewState(object savedState)
        {
            base.LoadViewState(savedState);
            DateInput.DateFormat = (string)ViewState["DateFormat"];
        }
    }

    /// <summary>An item of a list control; Selected and Checked are kept by the item itself.</summary>
    public class ControlItem
    {
        internal IList Owner;
        internal bool FromData;
        public string Text { get; set; }
        public string Value { get; set; }
        public bool Checked { get; set; }
        public System.Web.UI.AttributeCollection Attributes { get; } = new System.Web.UI.AttributeCollection(new StateBag());
        public int Index { get { return Owner == null ? -1 : Owner.IndexOf(this); } }

        bool selected;
        public bool Selected
        {
            get { return selected; }
            set
            {
                // Selecting an item clears the others, so a list holds at most one selected item.
                // A Telerik RadListBox with SelectionMode Multiple keeps several.
                if (value && Owner is IItemOwner o) o.ClearSelection();
                selected = value;
            }
        }
    }

    internal interface IItemOwner { void ClearSelection(); }

    public class ItemCollection<T> : Collection<T>, IItemOwner where T : ControlItem
    {
        protected override void InsertItem(int index, T item) { item.Owner = this; base.InsertItem(index, item); }
        public void ClearSelection() { foreach (T i in this) i.Selected = false; }
        public T FindItemByText(string text) { return this.FirstOrDefault(i => i.Text == text); }
        public T FindItemByValue(string value) { return this.FirstOrDefault(i => (i.Value ?? i.Text) == value); }
    }

    /// <summary>A list bound to its data source at load, before the page's event handlers run, so that
    /// they see the items. Items from the markup stay ahead of bound ones when AppendDataBoundItems.</summary>
    public abstract class ListControlBase<T> : DataBoundControl, IPostBackDataHandler where T : ControlItem, new()
    {
        readonly ItemCollection<T> items = new ItemCollection<T>();
        protected string[] Posted;

        [PersistenceMode(PersistenceMode.InnerProperty)]
        public ItemCollection<T> Items { get { return items; } }
        public string DataTextField { get; set; }
        public string DataValueField { get; set; }
        public bool AppendDataBoundItems { get; set; }
        public bool AutoPostBack { get; set; }

        public T SelectedItem { get { return items.FirstOrDefault(i => i.Selected); } }
        public int SelectedIndex
        {
            get { T i = SelectedItem; return i == null ? -1 : i.Index; }
            set { items.ClearSelection(); if (value >= 0 && value < items.Count) items[value].Selected = true; }
        }
        public virtual string SelectedValue
        {
            get { T i = SelectedItem; return i == null ? "" : i.Value ?? i.Text; }
            set { T i = items.FindItemByValue(value); if (i != null) i.Selected = true; }
        }
        public T FindItemByText(string text) { return items.FindItemByText(text); }
        public int FindItemIndexByText(string text) { T i = FindItemByText(text); return i == null ? -1 : i.Index; }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            if (IsBoundUsingDataSourceID) DataBind();
        }

        protected override void PerformDataBinding(IEnumerable data)
        {
            foreach (T old in items.Where(i => i.FromData || !AppendDataBoundItems).ToList()) items.Remove(old);
            if (data != null)
                foreach (object d in data)
                {
                    T item = new T { FromData = true };
                    item.Text = Convert.ToString(string.IsNullOrEmpty(DataTextField) ? d : DataBinder.GetPropertyValue(d, DataTextField));
                    item.Value = string.IsNullOrEmpty(DataValueField) ? item.Text : Convert.ToString(DataBinder.GetPropertyValue(d, DataValueField));
                    items.Add(item);
                }
            if (Posted != null) ApplyPosted();
        }

        protected abstract void ApplyPosted();
        protected virtual void LoadClientState(NameValueCollection postCollection) { }

        protected string AutoPostBackScript { get { return AutoPostBack ? Page.ClientScript.GetPostBackEventReference(this, "") : null; } }

        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            Posted = postCollection.GetValues(postDataKey) ?? new string[0];
            ApplyPosted();
            LoadClientState(postCollection);
            return false;
        }

        public void RaisePostDataChangedEvent() { }
    }

    public class RadComboBoxItem : ControlItem
    {
        public RadComboBoxItem() { }
        public RadComboBoxItem(string text) { Text = text; }
        public RadComboBoxItem(string text, string value) { Text = text; Value = value; }
    }

    /// <summary>A drop-down list; with AllowCustomText a text box offering the items, whose Text is what
    /// was typed.</summary>
    public class RadComboBox : ListControlBase<RadComboBoxItem>
    {
        public bool AllowCustomText { get; set; }
        public string Text
        {
            get { return (string)ViewState["Text"] ?? SelectedItem?.Text ?? ""; }
            set { ViewState["Text"] = value; }
        }

        protected override void ApplyPosted()
        {
            string v = Posted.FirstOrDefault() ?? "";
            SelectedIndex = -1;
            RadComboBoxItem i = AllowCustomText ? FindItemByText(v) : Items.FindItemByValue(v);
            if (i != null) i.Selected = true;
            Text = AllowCustomText ? v : i?.Text;
        }

        protected override HtmlTextWriterTag TagKey { get { return AllowCustomText ? HtmlTextWriterTag.Span : HtmlTextWriterTag.Select; } }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            if (!AllowCustomText)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
                if (AutoPostBack) writer.AddAttribute(HtmlTextWriterAttribute.Onchange, AutoPostBackScript);
            }
            base.AddAttributesToRender(writer);
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            if (AllowCustomText)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Type, "text");
                writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
                writer.AddAttribute(HtmlTextWriterAttribute.Value, Text);
                writer.AddAttribute("list", ClientID + "_list");
                if (AutoPostBack) writer.AddAttribute(HtmlTextWriterAttribute.Onchange, AutoPostBackScript);
                writer.RenderBeginTag(HtmlTextWriterTag.Input);
                writer.RenderEndTag();
                writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID + "_list");
                writer.RenderBeginTag("datalist");
            }
            foreach (RadComboBoxItem i in Items)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Value, AllowCustomText ? i.Text : i.Value ?? i.Text);
                if (i.Selected && !AllowCustomText) writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected");
                writer.RenderBeginTag(HtmlTextWriterTag.Option);
                writer.WriteEncodedText(i.Text ?? "");
                writer.RenderEndTag();
            }
            if (AllowCustomText) writer.RenderEndTag();
        }
    }

    public class RadListBoxItem : ControlItem
    {
        public RadListBoxItem() { }
        public RadListBoxItem(string text) { Text = text; }
        public RadListBoxItem(string text, string value) { Text = text; Value = value; }
    }

    /// <summary>A list of items to select or, with CheckBoxes, to check. Its items are kept in the view state.
    /// With AllowReorder the page's script may reorder the items and change their values in the hidden field
    /// UniqueID_ClientState ("index:value" of each item, in the new order).</summary>
    public class RadListBox : ListControlBase<RadListBoxItem>
    {
        public bool CheckBoxes { get; set; }
        public bool AllowReorder { get; set; }
        public int[] GetCheckedIndices() { return Items.Where(i => i.Checked).Select(i => i.Index).ToArray(); }
        public void Delete(RadListBoxItem item) { Items.Remove(item); }

        protected override object SaveViewState()
        {
            ViewState["Items"] = Items.Select(i => new object[] { i.Text, i.Value, i.Checked, i.Selected, i.FromData,
                i.Attributes.Keys.Cast<string>().SelectMany(k => new[] { k, i.Attributes[k] }).ToArray() }).ToArray();
            return base.SaveViewState();
        }

        protected override void LoadViewState(object savedState)
        {
            base.LoadViewState(savedState);
            if (!(ViewState["Items"] is object[] saved)) return;
            Items.Clear();
            foreach (object[] s in saved)
            {
                var item = new RadListBoxItem((string)s[0], (string)s[1]) { Checked = (bool)s[2], FromData = (bool)s[4] };
                Items.Add(item);
                item.Selected = (bool)s[3];
                string[] a = (string[])s[5];
                for (int k = 0; k < a.Length; k += 2) item.Attributes[a[k]] = a[k + 1];
            }
        }

        protected override void LoadClientState(NameValueCollection postCollection)
        {
            string state = AllowReorder ? postCollection[UniqueID + "_ClientState"] : null;
            if (string.IsNullOrEmpty(state)) return;
            var order = state.Split(',').Select(p => p.Split(':')).Select(p => new { Item = Items[int.Parse(p[0], CultureInfo.InvariantCulture)], Value = p[1] }).ToList();
            Items.Clear();
            foreach (var o in order) { o.Item.Value = o.Value; Items.Add(o.Item); }
        }

        protected override void ApplyPosted()
        {
            foreach (RadListBoxItem i in Items)
            {
                bool on = Posted.Contains(i.Index.ToString(CultureInfo.InvariantCulture));
                if (CheckBoxes) i.Checked = on; else if (on) i.Selected = true;
            }
        }

        // Items kept in the view state (a postback) are not bound again at load, so that added or removed
        // items stay as they are; an explicit DataBind still binds.
        bool keepItems;
        protected override void OnLoad(EventArgs e) { keepItems = ViewState["Items"] != null; base.OnLoad(e); keepItems = false; }
        protected override void PerformSelect() { if (keepItems) RequiresDataBinding = false; else base.PerformSelect(); }

        protected override HtmlTextWriterTag TagKey { get { return HtmlTextWriterTag.Div; } }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "hidden");
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
            writer.RenderBeginTag(HtmlTextWriterTag.Input);
            writer.RenderEndTag();
            // Only this hidden field is written; no reorder buttons or drag and drop are rendered,
            // unlike Telerik's AllowReorder. So only the page's own script can change the order.
            if (AllowReorder)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Type, "hidden");
                writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID + "_ClientState");
                writer.AddAttribute(HtmlTextWriterAttribute.Value, string.Join(",", Items.Select(i => i.Index + ":" + i.Value)));
                writer.RenderBeginTag(HtmlTextWriterTag.Input);
                writer.RenderEndTag();
            }
            // Each item is a radio button, or a check box with CheckBoxes, sharing one name and
            // posting its index. Telerik shows a list of clickable items instead.
            foreach (RadListBoxItem i in Items)
            {
                writer.RenderBeginTag(HtmlTextWriterTag.Label);
                writer.AddAttribute(HtmlTextWriterAttribute.Type, CheckBoxes ? "checkbox" : "radio");
                writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
                writer.AddAttribute(HtmlTextWriterAttribute.Value, i.Index.ToString(CultureInfo.InvariantCulture));
                if (CheckBoxes ? i.Checked : i.Selected) writer.AddAttribute(HtmlTextWriterAttribute.Checked, "checked");
                if (AutoPostBack) writer.AddAttribute(HtmlTextWriterAttribute.Onclick, AutoPostBackScript);
                writer.RenderBeginTag(HtmlTextWriterTag.Input);
                writer.RenderEndTag();
                writer.WriteEncodedText(i.Text ?? "");
                writer.RenderEndTag();
                writer.WriteBreak();
            }
        }
    }

    public class RadTab : ControlItem
    {
        public string NavigateUrl { get; set; }
        public bool Visible { get; set; } = true;
    }

    public class RadTabCollection : ItemCollection<RadTab> { }

    /// <summary>A row of tabs: links to their NavigateUrl, or postbacks that select the tab and the page view
    /// of the same index in the multi-page MultiPageID.</summary>
    public class RadTabStrip : WebControl, IPostBackEventHandler, IPostBackDataHandler
    {
        readonly RadTabCollection tabs = new RadTabCollection();

        [PersistenceMode(PersistenceMode.InnerProperty)]
        public RadTabCollection Tabs { get { return tabs; } }
        public string MultiPageID { get; set; }

        public int SelectedIndex
        {
            get { RadTab t = SelectedTab; return t == null ? -1 : t.Index; }
            set { tabs.ClearSelection(); if (value >= 0 && value < tabs.Count) tabs[value].Selected = true; }
        }
        public RadTab SelectedTab { get { return tabs.FirstOrDefault(t => t.Selected); } }
        public RadTab FindTabByValue(string value) { return tabs.FirstOrDefault(t => t.Value == value); }
        public RadTab FindTabByUrl(string url)
        {
            return tabs.FirstOrDefault(t => !string.IsNullOrEmpty(t.NavigateUrl) && string.Equals(ResolveUrl(t.NavigateUrl), url, StringComparison.OrdinalIgnoreCase));
        }

        protected override void LoadViewState(object savedState)
        {
            base.LoadViewState(savedState);
            if (ViewState["SelectedIndex"] != null) SelectedIndex = (int)ViewState["SelectedIndex"];
            // The tabs' texts and visibility, as the page set them, are kept across postbacks.
            if (ViewState["Tabs"] is object[] saved)
                for (int i = 0; i < saved.Length && i < tabs.Count; i++) { tabs[i].Text = (string)((object[])saved[i])[0]; tabs[i].Visible = (bool)((object[])saved[i])[1]; }
        }

        protected override object SaveViewState()
        {
            ViewState["SelectedIndex"] = SelectedIndex;
            ViewState["Tabs"] = tabs.Select(t => (object)new object[] { t.Text, t.Visible }).ToArray();
            return base.SaveViewState();
        }

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            Page.RegisterRequiresPostBack(this);
        }

        /// <summary>The clicked tab is selected before the page loads, as with the client state of the tabs.</summary>
        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            if (postCollection["__EVENTTARGET"] == UniqueID) SelectedIndex = int.Parse(postCollection["__EVENTARGUMENT"], CultureInfo.InvariantCulture);
            return false;
        }

        public void RaisePostDataChangedEvent() { }

        public void RaisePostBackEvent(string eventArgument)
        {
            SelectedIndex = int.Parse(eventArgument, CultureInfo.InvariantCulture);
            if (!string.IsNullOrEmpty(MultiPageID) && NamingContainer.FindControl(MultiPageID) is RadMultiPage m) m.SelectedIndex = SelectedIndex;
        }

        protected override HtmlTextWriterTag TagKey { get { return HtmlTextWriterTag.Div; } }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            writer.RenderBeginTag(HtmlTextWriterTag.Ul);
            foreach (RadTab t in tabs.Where(t => t.Visible))
            {
                if (t.Selected) writer.AddAttribute(HtmlTextWriterAttribute.Class, "selected");
                writer.RenderBeginTag(HtmlTextWriterTag.Li);
                writer.AddAttribute(HtmlTextWriterAttribute.Href, string.IsNullOrEmpty(t.NavigateUrl)
                    ? "javascript:" + Page.ClientScript.GetPostBackEventReference(this, t.Index.ToString(CultureInfo.InvariantCulture))
                    : ResolveClientUrl(t.NavigateUrl));
                writer.RenderBeginTag(HtmlTextWriterTag.A);
                writer.WriteEncodedText(t.Text ?? "");
                writer.RenderEndTag();
                writer.RenderEndTag();
            }
            writer.RenderEndTag();
        }
    }

    public class RadPageView : Panel { }

    /// <summary>Shows only its page view at SelectedIndex.</summary>
    public class RadMultiPage : Panel
    {
        public int SelectedIndex { get { return (int?)ViewState["SelectedIndex"] ?? 0; } set { ViewState["SelectedIndex"] = value; } }
        public IList<RadPageView> PageViews { get { return Controls.OfType<RadPageView>().ToList(); } }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            IList<RadPageView> views = PageViews;
            // Only the selected page view is rendered, so controls in other views are neither in
            // the HTML nor posted. Telerik by default renders every view and switches them on the
            // client.
            if (SelectedIndex >= 0 && SelectedIndex < views.Count) views[SelectedIndex].RenderControl(writer);
        }
    }
}
