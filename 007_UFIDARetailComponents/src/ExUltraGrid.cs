/*
 * Template-driven grid. InitGrid or InitGridMutiSelect reads the template's Band/Field nodes into
 * bandsList, putting a checkbox field first for multi-select. InitDataSource builds matching empty
 * tables and binds the detail table. ApplyLayout, run at init and again on each InitializeLayout,
 * applies the first band's field settings to the shown columns. Row positions given to callers are
 * indexes in the bound DataTable, not display order, so sorting the grid does not change them.
 * Grid events are relayed as the template's named events, wrapped in gerenalEventAgrs.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;

using Infragistics.Win;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 模板网格：按模板 DataGrid/ListGrid 节点（Field，或 Band 下的 Field）建列，
    /// 绑定 DataSet 的明细表（ApplicationConstraints.DetailTableName），
    /// 行号按明细表的行序（CurrentRowIndex、Select、IsSelected），并把网格事件转成模板事件。
    /// </summary>
    public class ExUltraGrid : UltraGrid
    {
        /// <summary>
        /// One field list per template band; index 0 is the detail table and is the only band
        /// ApplyLayout and the select column use. It stays null until an InitGrid call.
        /// </summary>
        private List<UltraGridFieldCollection> bandsList;
        private int currentPage = 1;
        private string template;
        private string templateDirectoty;
        /// <summary>
        /// Set by InitGridMutiSelect and read by InitDataSource, so the grid must be initialised
        /// before the data source is built for the select column to exist.
        /// </summary>
        private bool multiSelect;
        private DataTable checkDatas;

        public event CustomEventHandler DataGridClick;
        public event CustomEventHandler DataGridDoubleClick;
        public event CustomEventHandler DataGridSelectChanged;
        public event CustomEventHandler CurrentCellChanged;
        public event CustomEventHandler DataGridModified;
        public event CustomEventHandler DataGridAfterRowInsert;

        public ExUltraGrid()
        {
            // Preset so that DetailTable finds the detail table inside a bound DataSet even before
            // DataBind or InitDataSource names a member.
            this.DataMember = ApplicationConstraints.DetailTableName;
            this.InitializeLayout += new InitializeLayoutEventHandler(ExUltraGrid_InitializeLayout);
            this.Click += delegate (object sender, EventArgs e) { RaiseEvent(DataGridClick, "DataGridClick", e); };
            this.DoubleClickRow += delegate (object sender, DoubleClickRowEventArgs e) { RaiseEvent(DataGridDoubleClick, "DataGridDoubleClick", e); };
            this.AfterSelectChange += delegate (object sender, EventArgs e) { RaiseEvent(DataGridSelectChanged, "DataGridSelectChanged", e); };
            this.AfterCellActivate += delegate (object sender, EventArgs e) { RaiseEvent(CurrentCellChanged, "CurrentCellChanged", e); };
            this.AfterRowUpdate += new RowEventHandler(OnDataGridModified);
            this.AfterRowInsert += new RowEventHandler(OnDataGridAfterRowInsert);
        }

        #region 属性

        /// <summary>
        /// 模板中各层的列定义（第一层为明细表）
        /// </summary>
        public List<UltraGridFieldCollection> BandsList
        {
            get { return bandsList; }
            set { bandsList = value; }
        }

        /// <summary>
        /// 当前页号（分页的列表网格）
        /// </summary>
        public int CurrentPage
        {
            get { return currentPage; }
            set { currentPage = value; }
        }

        /// <summary>
        /// 模板名称（保存列布局用）
        /// </summary>
        public string Template
        {
            get { return template; }
            set { template = value; }
        }

        /// <summary>
        /// 模板所在目录（保存列布局用）
        /// </summary>
        public string TemplateDirectoty
        {
            get { return templateDirectoty; }
            set { templateDirectoty = value; }
        }

        /// <summary>
        /// 多选网格中已勾选的行（跨页保留）
        /// </summary>
        public DataTable dtCheckDatas
        {
            get { return checkDatas; }
            set { checkDatas = value; }
        }

        /// <summary>
        /// 当前行在明细表中的序号，无当前行为 -1
        /// </summary>
        public int CurrentRowIndex
        {
            get
            {
                UltraGridRow row = this.ActiveRow;
                // Gives the row's index in its DataTable, not its screen position; in a three-row
                // table sorted in reverse, the top row reports 2.
                return row == null ? -1 : TableIndexOf(row);
            }
            set
            {
                // A negative or unmatched index clears the active row instead of throwing.
                UltraGridRow row = RowOfTableIndex(value);
                if (row == null)
                {
                    this.ActiveRow = null;
                    return;
                }
                // 激活该行第一个显示的单元格（隐藏列在前时也能定位到该行）
                foreach (UltraGridColumn column in this.DisplayLayout.Bands[0].Columns)
                {
                    if (!column.Hidden)
                    {
                        row.Cells[column].Activate();
                        return;
                    }
                }
                // Reached only when every first-band column is hidden; the row is then made active
                // without an active cell.
                this.ActiveRow = row;
            }
        }

        /// <summary>
        /// 当前单元格的列名
        /// </summary>
        public string CurrentColumnValue
        {
            get
            {
                UltraGridCell cell = this.ActiveCell;
                // This is the active column's key, not a cell value; it is an empty string when no
                // cell is active.
                return cell == null ? string.Empty : cell.Column.Key;
            }
        }

        #endregion

        #region 行选择

        public void Select(int rowIndex)
        {
            // Unlike UnSelect, Select also makes the row active; an index with no matching grid
            // row is ignored.
            UltraGridRow row = RowOfTableIndex(rowIndex);
            if (row != null)
            {
                row.Selected = true;
                this.ActiveRow = row;
            }
        }

        public void UnSelect(int rowIndex)
        {
            UltraGridRow row = RowOfTableIndex(rowIndex);
            if (row != null)
            {
                row.Selected = false;
            }
        }

        public void UnSelectAll()
        {
            // Clears only the grid's own selection; the select column values of a multi-select
            // grid are untouched, and SetSelection changes those.
            this.Selected.Rows.Clear();
        }

        public bool IsSelected(int rowIndex)
        {
            UltraGridRow row = RowOfTableIndex(rowIndex);
            return row != null && row.Selected;
        }

        /// <summary>
        /// 多选网格：全部勾选或全部取消
        /// </summary>
        public void SetSelection(bool check)
        {
            DataTable table = DetailTable;
            if (table == null || !table.Columns.Contains(ApplicationConstraints.SelectColumnName))
            {
                return;
            }
            foreach (DataRow row in table.Rows)
            {
                // Deleted rows are skipped because writing a field of a deleted DataRow throws.
                if (row.RowState != DataRowState.Deleted)
                {
                    row[ApplicationConstraints.SelectColumnName] = check;
                }
            }
        }

        private DataTable DetailTable
        {
            get
            {
                DataSet ds = this.DataSource as DataSet;
                if (ds != null)
                {
                    // With a DataSet source, the table named by DataMember is used, or null when
                    // the set lacks it; otherwise the source itself, if it is a DataTable.
                    return ds.Tables.Contains(this.DataMember) ? ds.Tables[this.DataMember] : null;
                }
                return this.DataSource as DataTable;
            }
        }

        private int TableIndexOf(UltraGridRow row)
        {
            DataRowView view = row.ListObject as DataRowView;
            // Rows bound through a DataRowView map back to their DataRow's index in its table;
            // other list objects fall back to ListIndex.
            return view == null ? row.ListIndex : view.Row.Table.Rows.IndexOf(view.Row);
        }

        private UltraGridRow RowOfTableIndex(int tableIndex)
        {
            if (tableIndex < 0)
            {
                return null;
            }
            // Only the top-level rows are searched, so rows of child bands are never found by
            // index.
            foreach (UltraGridRow row in this.Rows)
            {
                if (TableIndexOf(row) == tableIndex)
                {
                    return row;
                }
            }
            return null;
        }

        #endregion

        #region 数据绑定

        public void DataBind(DataSet ds, string tableName)
        {
            this.SetDataBinding(ds, tableName);
        }

        /// <summary>
        /// 按模板的列定义建立空的数据集（第一层为明细表，其余层为相应的子表）
        /// </summary>
        public void InitDataSource()
        {
            DataSet ds = new DataSet(ApplicationConstraints.Data);
            if (bandsList != null)
            {
                for (int i = 0; i < bandsList.Count; i++)
                {
                    UltraGridFieldCollection band = bandsList[i];
                    // The first band always becomes the detail table, whatever its TableName. A
                    // later band without TableName would repeat that name, and
                    // DataTableCollection.Add rejects a repeated name with an exception.
                    DataTable table = ds.Tables.Add(i == 0 || string.IsNullOrEmpty(band.TableName) ? ApplicationConstraints.DetailTableName : band.TableName);
                    foreach (UltraGridField field in band)
                    {
                        // Fields without a MappingName get no column, and a name repeated within
                        // one band is added once, with its first DataType.
                        if (field.MappingName.Length > 0 && !table.Columns.Contains(field.MappingName))
                        {
                            table.Columns.Add(field.MappingName, field.DataType);
                        }
                    }
                    if (i == 0 && multiSelect && !table.Columns.Contains(ApplicationConstraints.SelectColumnName))
                    {
                        // The select column defaults to false, so newly added rows start
                        // unchecked.
                        table.Columns.Add(ApplicationConstraints.SelectColumnName, typeof(bool)).DefaultValue = false;
                    }
                }
            }
            // With no bands, for example before InitGrid, an empty detail table is still created
            // so the binding has a member to bind to.
            if (ds.Tables.Count == 0)
            {
                ds.Tables.Add(ApplicationConstraints.DetailTableName);
            }
            this.SetDataBinding(ds, ApplicationConstraints.DetailTableName);
        }

        #endregion

        #region 初始化

        /// <summary>
        /// 按模板节点初始化网格的列
        /// </summary>
        public void InitGrid(XmlElement root)
        {
            InitGridMutiSelect(root, false);
        }

        /// <summary>
        /// 按模板节点初始化网格的列；多选时第一列为选择框
        /// </summary>
        public void InitGridMutiSelect(XmlElement root, bool multiSelectField)
        {
            // bandsList is rebuilt on every call, so calling again discards the earlier
            // definitions.
            this.multiSelect = multiSelectField;
            this.bandsList = new List<UltraGridFieldCollection>();
            XmlNodeList bands = root.SelectNodes("Band");
            // A template without Band nodes is read as one band from its own Field children.
            if (bands.Count == 0)
            {
                bandsList.Add(ReadBand(root));
            }
            else
            {
                foreach (XmlElement band in bands)
                {
                    bandsList.Add(ReadBand(band));
                }
            }
            if (bandsList[0].TableName == null || bandsList[0].TableName.Length == 0)
            {
                bandsList[0].TableName = ApplicationConstraints.DetailTableName;
            }
            if (multiSelect)
            {
                UltraGridField select = new UltraGridField();
                select.MappingName = ApplicationConstraints.SelectColumnName;
                select.Caption = "选择";
                select.DataType = typeof(bool);
                select.Style = Infragistics.Win.UltraWinGrid.ColumnStyle.CheckBox;
                select.AllowEdit = true;
                select.Width = 40;
                // Inserted at position 0 so that ApplyLayout gives the checkbox the first visible
                // position.
                bandsList[0].Insert(0, select);
            }
            LoadUltraGridStyle();
            // Covers a grid that is already bound; binding later raises InitializeLayout, which
            // applies the layout again.
            ApplyLayout();
        }

        private static UltraGridFieldCollection ReadBand(XmlElement node)
        {
            UltraGridFieldCollection fields = new UltraGridFieldCollection();
            fields.TableName = node.GetAttribute("TableName");
            fields.PrimaryKey = node.GetAttribute("PrimaryKey");
            fields.ForeignKey = node.GetAttribute("ForeignKey");
            foreach (XmlElement field in node.SelectNodes("Field"))
            {
                fields.Add(new UltraGridField(field));
            }
            return fields;
        }

        /// <summary>
        /// 网格的外观
        /// </summary>
        public void LoadUltraGridStyle()
        {
            this.BackColor = Color.White;
            this.Font = new Font("宋体", 10.5F);
        }

        private void ExUltraGrid_InitializeLayout(object sender, InitializeLayoutEventArgs e)
        {
            ApplyLayout();
        }

        /// <summary>
        /// 第一层的列按模板设置：标题、宽度、格式、对齐、可编辑、合计；模板中没有的列隐藏
        /// </summary>
        private void ApplyLayout()
        {
            if (bandsList == null || bandsList.Count == 0)
            {
                return;
            }
            UltraGridFieldCollection fields = bandsList[0];
            UltraGridBand band = this.DisplayLayout.Bands[0];
            foreach (UltraGridColumn column in band.Columns)
            {
                // Columns the data has but the template lacks stay hidden; template columns are
                // shown or hidden below according to field.Hidden.
                column.Hidden = fields[column.Key] == null;
            }
            // Visible positions follow template order and count only fields that have a column, so
            // a missing field leaves no gap: for fields A, B (absent) and C, A gets 0 and C gets
            // 1.
            int position = 0;
            band.Summaries.Clear();
            foreach (UltraGridField field in fields)
            {
                if (!band.Columns.Exists(field.MappingName))
                {
                    continue;
                }
                UltraGridColumn column = band.Columns[field.MappingName];
                column.Header.Caption = field.Caption;
                column.Header.VisiblePosition = position++;
                column.Hidden = field.Hidden;
                if (field.Width > 0)
                {
                    column.Width = field.Width;
                }
                column.Format = field.Format;
                column.MaxLength = field.MaxLength;
                column.Style = field.Style;
                column.SupportMultiLanguage = field.SupportMultiLanguage;
                // When Controls is set, Tag packs Controls, Properties and MappingName joined by
                // colons, such as "X:Y:Qty"; otherwise Tag is null.
                column.Tag = field.Controls.Length > 0 ? field.Controls + ":" + field.Properties + ":" + field.MappingName : null;
                column.CellActivation = field.AllowEdit ? Activation.AllowEdit : Activation.NoEdit;
                // Align "1" centres, "2" right-aligns, and any other value aligns left.
                column.CellAppearance.TextHAlign = field.Align == "1" ? HAlign.Center : field.Align == "2" ? HAlign.Right : HAlign.Left;
                if (field.ShowSummary)
                {
                    // ShowSummaryType "COUNT" in any letter case gives a count; every other value
                    // gives a sum.
                    band.Summaries.Add(field.ShowSummaryType.ToUpper() == "COUNT" ? SummaryType.Count : SummaryType.Sum, column);
                }
            }
        }

        #endregion

        #region 事件

        /// <summary>
        /// 通知网格某行已修改（触发模板的 DataGridModified 事件）
        /// </summary>
        public void OnDataGridModified(object sender, RowEventArgs e)
        {
            RaiseEvent(DataGridModified, "DataGridModified", e);
        }

        /// <summary>
        /// 通知网格已插入一行（触发模板的 DataGridAfterRowInsert 事件）
        /// </summary>
        public void OnDataGridAfterRowInsert(object sender, RowEventArgs e)
        {
            RaiseEvent(DataGridAfterRowInsert, "DataGridAfterRowInsert", e);
        }

        private void RaiseEvent(CustomEventHandler handler, string eventName, object e)
        {
            if (handler != null)
            {
                // The args carry the grid's Name, its type name, the template event name and the
                // original grid event args.
                handler(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), eventName, e));
            }
        }

        #endregion
    }
}
