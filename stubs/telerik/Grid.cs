// Stands in for the grid of Telerik.Web.UI (RadGrid and its items, columns, table view and events): a
// table of the bound rows, rebound on every request at load, whose rows are GridItems (table rows) raising
// ItemCreated and ItemDataBound, and whose child commands bubble up as ItemCommand, UpdateCommand,
// InsertCommand and DeleteCommand. No paging, sorting or edit forms yet.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public enum GridItemType { Item, AlternatingItem, Header, Footer, CommandItem, Pager, EditItem, EditFormItem, NoRecordsItem }

    /// <summary>A row of the grid; its cells are reached by column unique name.</summary>
    public class GridItem : TableRow, INamingContainer
    {
        internal readonly Dictionary<string, TableCell> CellsByName = new Dictionary<string, TableCell>();
        public GridItem(GridTableView ownerTableView, int itemIndex, GridItemType itemType)
        {
            OwnerTableView = ownerTableView; ItemIndex = itemIndex; ItemType = itemType;
        }
        public GridTableView OwnerTableView { get; }
        public int ItemIndex { get; }
        public GridItemType ItemType { get; }
        public object DataItem { get; set; }
        public TableCell this[string columnUniqueName] { get { return CellsByName[columnUniqueName]; } }
    }

    public class GridDataItem : GridItem
    {
        public GridDataItem(GridTableView owner, int itemIndex, GridItemType itemType) : base(owner, itemIndex, itemType) { }
    }

    public class GridHeaderItem : GridItem
    {
        public GridHeaderItem(GridTableView owner) : base(owner, -1, GridItemType.Header) { }
    }

    public class GridCommandItem : GridItem
    {
        public GridCommandItem(GridTableView owner) : base(owner, -1, GridItemType.CommandItem) { }
    }

    /// <summary>The data item of the insert form.</summary>
    public class GridInsertionObject { }

    public class GridItemEventArgs : EventArgs
    {
        public GridItemEventArgs(GridItem item) { Item = item; }
        public GridItem Item { get; }
    }

    public class GridCommandEventArgs : CommandEventArgs
    {
        public GridCommandEventArgs(GridItem item, object commandSource, CommandEventArgs e) : base(e)
        {
            Item = item; CommandSource = commandSource;
        }
        public GridItem Item { get; }
        public object CommandSource { get; }
        public bool Canceled { get; set; }
    }

    public enum GridRebindReason { InitialLoad, PostBackEvent, ExplicitRebind }

    public class GridNeedDataSourceEventArgs : EventArgs
    {
        public GridNeedDataSourceEventArgs(GridRebindReason reason) { RebindReason = reason; }
        public GridRebindReason RebindReason { get; }
    }

    public delegate void GridItemEventHandler(object sender, GridItemEventArgs e);
    public delegate void GridCommandEventHandler(object sender, GridCommandEventArgs e);
    public delegate void GridNeedDataSourceEventHandler(object sender, GridNeedDataSourceEventArgs e);

    public class GridColumn
    {
        string uniqueName;
        public string UniqueName { get { return uniqueName ?? DefaultName; } set { uniqueName = value; } }
        protected virtual string DefaultName { get { return HeaderText; } }
        public string HeaderText { get; set; }
        public bool Visible { get; set; } = true;
        public virtual string GetText(object dataItem) { return ""; }
    }

    public class GridBoundColumn : GridColumn
    {
        public string DataField { get; set; }
        public string DataFormatString { get; set; }
        protected override string DefaultName { get { return DataField; } }
        public override string GetText(object dataItem)
        {
            object v = DataBinder.GetPropertyValue(dataItem, DataField);
            return string.IsNullOrEmpty(DataFormatString) ? Convert.ToString(v) : string.Format(DataFormatString, v);
        }
    }

    public class GridColumnCollection : List<GridColumn> { }

    public class GridEditFormSettings
    {
        public string CaptionFormatString { get; set; }
        public string UserControlName { get; set; }
    }

    public class GridPagerStyle
    {
        public string PagerTextFormat { get; set; }
        public string PageSizeLabelText { get; set; }
    }

    /// <summary>The grid's table: its columns, data keys and items.</summary>
    public class GridTableView
    {
        internal readonly List<GridItem> Items = new List<GridItem>();
        internal RadGrid OwnerGrid;

        [PersistenceMode(PersistenceMode.InnerProperty)]
        public GridColumnCollection Columns { get; } = new GridColumnCollection();
        [TypeConverter(typeof(StringArrayConverter))]
        public string[] DataKeyNames { get; set; } = new string[0];
        public DataKeyArray DataKeyValues { get; internal set; } = new DataKeyArray(new ArrayList());
        [PersistenceMode(PersistenceMode.InnerProperty)]
        public GridEditFormSettings EditFormSettings { get; } = new GridEditFormSettings();
        public string NoMasterRecordsText { get; set; } = "No records to display.";
        public bool IsItemInserted { get; set; }
        public bool AutoGenerateColumns { get; set; } = true;

        public GridItem[] GetItems(params GridItemType[] types) { return Items.Where(i => types.Contains(i.ItemType)).ToArray(); }
        public GridColumn GetColumn(string uniqueName) { return Columns.FirstOrDefault(c => c.UniqueName == uniqueName); }
        public void ClearEditItems() { }
    }

    /// <summary>A grid of the rows of DataSourceID, or of DataSource as set by NeedDataSource.</summary>
    public class RadGrid : DataBoundControl, INamingContainer
    {
        public RadGrid() { MasterTableView.OwnerGrid = this; }

        [PersistenceMode(PersistenceMode.InnerProperty)]
        public GridTableView MasterTableView { get; } = new GridTableView();
        [PersistenceMode(PersistenceMode.InnerProperty)]
        public GridPagerStyle PagerStyle { get; } = new GridPagerStyle();
        public int PageSize { get; set; } = 10;
        public int CurrentPageIndex { get; set; }
        public bool AllowPaging { get; set; }
        public bool AutoGenerateColumns { get { return MasterTableView.AutoGenerateColumns; } set { MasterTableView.AutoGenerateColumns = value; } }

        public event GridItemEventHandler ItemCreated;
        public event GridItemEventHandler ItemDataBound;
        public event GridCommandEventHandler ItemCommand;
        public event GridCommandEventHandler UpdateCommand;
        public event GridCommandEventHandler InsertCommand;
        public event GridCommandEventHandler DeleteCommand;
        public event GridNeedDataSourceEventHandler NeedDataSource;

        GridRebindReason reason = GridRebindReason.InitialLoad;

        public void Rebind() { reason = GridRebindReason.ExplicitRebind; DataBind(); }

        protected override HtmlTextWriterTag TagKey { get { return HtmlTextWriterTag.Div; } }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            if (Page.IsPostBack) reason = GridRebindReason.PostBackEvent;
            DataBind();
        }

        protected override void PerformSelect()
        {
            if (!IsBoundUsingDataSourceID) NeedDataSource?.Invoke(this, new GridNeedDataSourceEventArgs(reason));
            base.PerformSelect();
        }

        protected override void PerformDataBinding(IEnumerable data)
        {
            GridTableView view = MasterTableView;
            List<object> rows = data == null ? new List<object>() : data.Cast<object>().ToList();
            List<GridColumn> columns = view.Columns.Count == 0 && view.AutoGenerateColumns && rows.Count > 0
                ? TypeDescriptor.GetProperties(rows[0]).Cast<PropertyDescriptor>().Select(p => (GridColumn)new GridBoundColumn { DataField = p.Name, HeaderText = p.Name }).ToList()
                : view.Columns.ToList();
            Controls.Clear();
            view.Items.Clear();
            Table table = new Table();
            Controls.Add(table);

            GridHeaderItem header = new GridHeaderItem(view);
            foreach (GridColumn c in columns)
            {
                TableHeaderCell cell = new TableHeaderCell { Text = HttpUtility.HtmlEncode(c.HeaderText), Visible = c.Visible };
                header.Cells.Add(cell);
                header.CellsByName[c.UniqueName] = cell;
            }
            AddItem(table, header, false);

            ArrayList keys = new ArrayList();
            for (int i = 0; i < rows.Count; i++)
            {
                GridDataItem item = new GridDataItem(view, i, i % 2 == 0 ? GridItemType.Item : GridItemType.AlternatingItem) { DataItem = rows[i] };
                foreach (GridColumn c in columns)
                {
                    TableCell cell = new TableCell { Text = HttpUtility.HtmlEncode(c.GetText(rows[i])), Visible = c.Visible };
                    item.Cells.Add(cell);
                    item.CellsByName[c.UniqueName] = cell;
                }
                OrderedDictionary key = new OrderedDictionary();
                foreach (string name in view.DataKeyNames) key[name] = DataBinder.GetPropertyValue(rows[i], name);
                keys.Add(new DataKey(key, view.DataKeyNames));
                AddItem(table, item, true);
            }
            view.DataKeyValues = new DataKeyArray(keys);
            if (rows.Count == 0)
            {
                TableRow none = new TableRow();
                none.Cells.Add(new TableCell { Text = HttpUtility.HtmlEncode(view.NoMasterRecordsText), ColumnSpan = Math.Max(1, columns.Count) });
                table.Rows.Add(none);
            }
        }

        void AddItem(Table table, GridItem item, bool bound)
        {
            MasterTableView.Items.Add(item);
            table.Rows.Add(item);
            ItemCreated?.Invoke(this, new GridItemEventArgs(item));
            if (bound) ItemDataBound?.Invoke(this, new GridItemEventArgs(item));
        }

        protected override bool OnBubbleEvent(object source, EventArgs args)
        {
            CommandEventArgs ce = args as CommandEventArgs;
            if (ce == null) return false;
            Control c = source as Control;
            while (c != null && !(c is GridItem)) c = c.Parent;
            GridCommandEventArgs e = new GridCommandEventArgs(c as GridItem, source, ce);
            ItemCommand?.Invoke(this, e);
            if (e.Canceled) return true;
            switch (e.CommandName)
            {
                case "Update": UpdateCommand?.Invoke(this, e); break;
                case "PerformInsert": InsertCommand?.Invoke(this, e); break;
                case "Delete": DeleteCommand?.Invoke(this, e); break;
            }
            return true;
        }
    }
}
