/*
 * A grid selection dialog driven by a refer template file. The template supplies the caption, the
 * columns, the AssignValue id/no/name fields, optional parsers, and an optional ConfigDocument
 * method that can replace the template. Init loads the template and queries page one through one
 * of three paths: the template parsers, SQLSource.GetReferData with server paging, or CustomSQL
 * with in-memory filtering. From the row count it decides whether to cancel, auto-pick a single
 * row, or show the dialog modally. OK or double-click turns the chosen rows into RefID, RefNo,
 * RefName, SelectedDataSet and extra elements appended to the template, which ResultXml returns.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;

using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 参照选择窗体（网格式）：按参照模板 DataPath\xml\Refer\模板.xml 查询（SQLSource.GetReferData 或自定义SQL），
    /// 在网格中分页显示（模板 Grid 节点为列），单选或多选（勾选列），结果写入 RefID/RefNo/RefName 和 ResultXml。
    /// 触摸屏样式的选择窗体为 UFormSelect。
    /// </summary>
    public class frmSelect : Form
    {
        /// <summary>
        /// This separator joins values from several rows and also splits the comma-separated field
        /// lists in AssignValue.
        /// </summary>
        private const string REF_FILE_SPLITE = ",";
        /// <summary>
        /// This separator joins the fields within one row, and KeyValue also uses it to cut "code -
        /// name" filter text.
        /// </summary>
        private const string DISPLAY_SPLITE = " - ";
        /// <summary>
        /// Rows per page sent to GetReferData and used for the page label and the Next button.
        /// </summary>
        private const int pageSize = 50;

        /// <summary>
        /// This flag is static, so a change made through IsQueryNoData affects every later
        /// frmSelect in the process.
        /// </summary>
        private static bool isQueryNoData = true;

        private XmlDocument templateDocument;
        private RefParserManager refParsers = new RefParserManager();
        private DataSet dsDataSource = new DataSet();
        private DataSet selectedDataSet;
        private int totalRecord;
        private int pageNumber = 1;
        private int maxSelectCount = int.MaxValue;
        private string parentCondition = string.Empty;
        private string parserParentCondition = string.Empty;
        private string customWhereCondition = string.Empty;
        private string customSQL = string.Empty;
        private string referTemplate = string.Empty;
        private string refID = string.Empty;
        private string refNo = string.Empty;
        private string refName = string.Empty;
        private bool quickQuery;

        private TextBox txtFilter;
        private Button btnFilter;
        private Button btnPrevious;
        private Button btnNext;
        private Label lblPage;
        private CheckBox chkExclude;
        private ExUltraGrid dataGrid;
        private Button btnOK;
        private Button btnCancel;
        private Panel panelTop;
        private Panel panelBottom;

        public frmSelect()
        {
            InitializeComponent();
            this.SelectedPanelHeight = 100;
        }

        /// <summary>
        /// 按传入的参照参数（TemplateID、KeyValue、MustShowForm、MultiSelect、ParentCondition）查询并显示
        /// </summary>
        public frmSelect(XmlDocument document)
            : this()
        {
            try
            {
                // The KeyValue attribute pre-fills the filter box, so the first query is already
                // filtered by it.
                this.txtFilter.Text = document.DocumentElement.GetAttribute("KeyValue");
                this.TemplateID = document.DocumentElement.GetAttribute("TemplateID");
                // Without a TemplateID the constructor warns and returns before Init, leaving
                // DialogResult as None.
                if (this.TemplateID.Length == 0)
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_Components.RES_STR_INFO_0248);
                    return;
                }
                this.MustShowForm = Tools.GetBoolColumnValue(document.DocumentElement.GetAttribute("MustShowForm"));
                this.MultiSelect = Tools.GetBoolColumnValue(document.DocumentElement.GetAttribute("MultiSelect"));
                this.ParentCondition = Tools.GetStringAttribute(document.DocumentElement, "ParentCondition");
                this.quickQuery = Tools.GetBoolColumnValue(document.DocumentElement.GetAttribute("IsQuikeQueryPromotionGroup"));
                // Init runs inside the constructor, so the modal dialog may already have been
                // shown and closed when the constructor returns. Callers read the results
                // afterwards.
                this.Init();
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowError(ex.Message);
            }
        }

        #region 属性

        /// <summary>
        /// 上次查询是否没有数据时也弹出窗体（触摸屏选择窗体按参照设置改写）
        /// </summary>
        public static bool IsQueryNoData
        {
            get { return isQueryNoData; }
            set { isQueryNoData = value; }
        }

        public event CustomEventHandler DataGridDoubleClicked;

        public ExUltraGrid DataGrid
        {
            get { return dataGrid; }
        }

        public string TemplateID { get; set; }

        public string ParentCondition
        {
            get { return parentCondition; }
            set { parentCondition = value ?? string.Empty; }
        }

        public string ParserParentCondition
        {
            get { return parserParentCondition; }
            set { parserParentCondition = value ?? string.Empty; }
        }

        public string CustomWhereCondition
        {
            get { return customWhereCondition; }
            set { customWhereCondition = value ?? string.Empty; }
        }

        public string CustomSQL
        {
            get { return customSQL; }
            set { customSQL = value ?? string.Empty; }
        }

        public string FilterText
        {
            get { return txtFilter.Text; }
            set { txtFilter.Text = value; }
        }

        public bool FocusOnFilter { get; set; }

        public bool MustShowForm { get; set; }

        public bool TextLeaving { get; set; }

        public bool AlwaysShowSelForm { get; set; }

        public bool MultiSelect { get; set; }

        /// <summary>
        /// 查询没有数据时不显示窗体（参照控件的 RecordNoData 处理）；NoData 为查询是否没有数据
        /// </summary>
        public bool CloseWhenNoData { get; set; }

        public bool NoData { get; private set; }

        public bool CustomDataGridDoubleClick { get; set; }

        public bool AllowExclude { get; set; }

        public bool IsExclude
        {
            get { return chkExclude.Checked; }
            set { chkExclude.Checked = value; }
        }

        public bool SelectedPanelVisible { get; set; }

        public int SelectedPanelHeight { get; set; }

        public bool IsShowType { get; set; }

        public string TypeTemplateID { get; set; }

        public Form OwnerForm { get; set; }

        public int PageNumber
        {
            get { return pageNumber; }
            // Values below 1 are clamped to page 1.
            set { pageNumber = value < 1 ? 1 : value; }
        }

        public int MaxSelectCount
        {
            get { return maxSelectCount; }
            // Zero or a negative value means there is no limit.
            set { maxSelectCount = value <= 0 ? int.MaxValue : value; }
        }

        public string RefID
        {
            get { return refID; }
        }

        public string RefNo
        {
            get { return refNo; }
        }

        public string RefName
        {
            get { return refName; }
        }

        /// <summary>
        /// 参照模板连同选中行的各字段
        /// </summary>
        public string ResultXml
        {
            // After SetResult this also contains the appended field elements of the chosen rows.
            get { return templateDocument == null ? string.Empty : templateDocument.OuterXml; }
        }

        /// <summary>
        /// 选中的行数
        /// </summary>
        public int RowCount
        {
            get { return selectedDataSet == null || selectedDataSet.Tables.Count == 0 ? 0 : selectedDataSet.Tables[0].Rows.Count; }
        }

        /// <summary>
        /// 选中的行（打开前为已选的行）
        /// </summary>
        public DataSet SelectedDataSet
        {
            get { return selectedDataSet; }
            set { selectedDataSet = value; }
        }

        #endregion

        /// <summary>
        /// Find and Enter both restart at page 1. Previous stops at page 1, and Next is allowed
        /// only while pageNumber * pageSize &lt; totalRecord. For example, with 120 records page 2
        /// allows page 3 because 100 &lt; 120, but page 3 stops because 150 is not below 120.
        /// </summary>
        private void InitializeComponent()
        {
            this.panelTop = new Panel();
            this.txtFilter = new TextBox();
            this.btnFilter = new Button();
            this.btnPrevious = new Button();
            this.btnNext = new Button();
            this.lblPage = new Label();
            this.chkExclude = new CheckBox();
            this.dataGrid = new ExUltraGrid();
            this.panelBottom = new Panel();
            this.btnOK = new Button();
            this.btnCancel = new Button();
            this.SuspendLayout();
            this.panelTop.Dock = DockStyle.Top;
            this.panelTop.Height = 36;
            this.txtFilter.Location = new Point(8, 8);
            this.txtFilter.Size = new Size(200, 21);
            this.txtFilter.Name = "txtFilter";
            this.txtFilter.KeyDown += new KeyEventHandler(txtFilter_KeyDown);
            this.btnFilter.Name = "btnFilter";
            this.btnFilter.Location = new Point(214, 6);
            this.btnFilter.Size = new Size(60, 24);
            this.btnFilter.Text = "查找";
            this.btnFilter.Click += delegate { this.pageNumber = 1; Query(); };
            this.btnPrevious.Name = "btnPrevious";
            this.btnPrevious.Location = new Point(280, 6);
            this.btnPrevious.Size = new Size(60, 24);
            this.btnPrevious.Text = "上一页";
            this.btnPrevious.Click += delegate { if (this.pageNumber > 1) { this.pageNumber--; Query(); } };
            this.btnNext.Name = "btnNext";
            this.btnNext.Location = new Point(346, 6);
            this.btnNext.Size = new Size(60, 24);
            this.btnNext.Text = "下一页";
            this.btnNext.Click += delegate { if (this.pageNumber * pageSize < this.totalRecord) { this.pageNumber++; Query(); } };
            this.lblPage.Name = "lblPage";
            this.lblPage.Location = new Point(412, 10);
            this.lblPage.AutoSize = true;
            this.chkExclude.Name = "chkExclude";
            this.chkExclude.Location = new Point(520, 8);
            this.chkExclude.AutoSize = true;
            this.chkExclude.Text = "排除";
            this.chkExclude.Visible = false;
            this.panelTop.Controls.AddRange(new Control[] { this.txtFilter, this.btnFilter, this.btnPrevious, this.btnNext, this.lblPage, this.chkExclude });
            this.dataGrid.Dock = DockStyle.Fill;
            this.dataGrid.Name = "dataGrid";
            this.dataGrid.DataGridDoubleClick += new CustomEventHandler(dataGrid_DataGridDoubleClick);
            this.panelBottom.Dock = DockStyle.Bottom;
            this.panelBottom.Height = 40;
            this.btnOK.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            this.btnOK.Name = "btnOK";
            this.btnOK.Location = new Point(this.panelBottom.Width - 170, 8);
            this.btnOK.Size = new Size(75, 26);
            this.btnOK.Text = "确定";
            this.btnOK.Click += new EventHandler(btnOK_Click);
            this.btnCancel.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Location = new Point(this.panelBottom.Width - 88, 8);
            this.btnCancel.Size = new Size(75, 26);
            this.btnCancel.Text = "取消";
            this.btnCancel.Click += delegate { this.DialogResult = DialogResult.Cancel; this.Close(); };
            this.panelBottom.Controls.AddRange(new Control[] { this.btnOK, this.btnCancel });
            this.Controls.Add(this.dataGrid);
            this.Controls.Add(this.panelTop);
            this.Controls.Add(this.panelBottom);
            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(640, 480);
            this.Name = "frmSelect";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.ResumeLayout(false);
        }

        #region 查询

        /// <summary>
        /// 载入参照模板，查询第一页；只有一行且不必显示窗体时直接返回该行，否则显示窗体
        /// </summary>
        public void Init()
        {
            // The order is load template, then query, then decide. If loading fails,
            // templateDocument is null and nothing is queried.
            LoadTemplate();
            if (templateDocument == null)
            {
                return;
            }
            this.chkExclude.Visible = this.AllowExclude;
            // A failed query has already shown its error, and DialogResult stays None.
            if (!Query())
            {
                return;
            }
            DataTable detail = dsDataSource.Tables[ApplicationConstraints.DetailTableName];
            int count = detail == null ? 0 : detail.Rows.Count;
            this.NoData = count == 0;
            if (count == 0 && this.quickQuery)
            {
                // 快捷查询没有数据：不显示窗体，DialogResult 为 None
                return;
            }
            // This is reached only when quickQuery is off. With zero rows it cancels without
            // showing the dialog if the shared flag is off or the caller asked to close on no
            // data.
            if (count == 0 && (!isQueryNoData || this.CloseWhenNoData))
            {
                this.DialogResult = DialogResult.Cancel;
                return;
            }
            // A single row is picked automatically unless MustShowForm is set, and the result
            // fields are filled from it.
            if (count == 1 && !this.MustShowForm)
            {
                SetResult(new DataRow[] { detail.Rows[0] });
                this.DialogResult = DialogResult.OK;
                return;
            }
            // This point is reached with two or more rows, with one row under MustShowForm, or
            // with zero rows while the shared flag is on. When text is being left, it cancels
            // unless AlwaysShowSelForm forces the dialog.
            if (this.TextLeaving && !this.AlwaysShowSelForm)
            {
                this.DialogResult = DialogResult.Cancel;
                return;
            }
            if (this.FocusOnFilter)
            {
                this.ActiveControl = this.txtFilter;
            }
            if (this.OwnerForm == null)
            {
                this.ShowDialog();
            }
            else
            {
                this.ShowDialog(this.OwnerForm);
            }
        }

        private void LoadTemplate()
        {
            try
            {
                // The template is read from DataPath\xml\Refer\<TemplateID>.xml.
                string templateFile = SysPara.GetSysPara("DataPath") + "\\xml\\Refer\\" + this.TemplateID + ".xml";
                templateDocument = Tools.LoadXml(templateFile, true);
                XmlNode configNode = templateDocument.DocumentElement.SelectSingleNode("ConfigDocument");
                if (configNode != null)
                {
                    // The ConfigDocument node names a method that receives the loaded template and
                    // must return the XmlDocument used from here on. A null return is treated as a
                    // failure.
                    XmlDocument newDoc = HandleEventHelper.CallMethod(configNode, new object[] { templateDocument }) as XmlDocument;
                    if (newDoc == null)
                    {
                        RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0224);
                        templateDocument = null;
                        return;
                    }
                    templateDocument = newDoc;
                }
            }
            catch (Exception ex)
            {
                // Any load error leaves templateDocument null, and Init stops on that.
                RetailMessageBox.ShowExclamation(UFIDA_Retail_Components.RES_STR_INFO_0247 + ex.Message);
                templateDocument = null;
                return;
            }
            // The parsers are rebuilt from whichever template document is final, including one
            // returned by ConfigDocument.
            refParsers = new RefParserManager();
            refParsers.LoadParsers(templateDocument);
            // DataSourceLink is the template name passed to GetReferData as TemplateName.
            referTemplate = templateDocument.DocumentElement.GetAttribute("DataSourceLink");
            this.Text = templateDocument.DocumentElement.GetAttribute("Caption");
            XmlElement grid = templateDocument.DocumentElement.SelectSingleNode("Grid") as XmlElement;
            if (grid != null)
            {
                this.dataGrid.InitGridMutiSelect(grid, this.MultiSelect);
            }
        }

        private string Condition
        {
            get
            {
                // If both conditions are blank, the result is " 1=1 ". With parent "a=1" and
                // custom "b=2" it becomes "(a=1) AND (b=2)", and a custom condition alone gives "(
                // 1=1 ) AND (b=2)".
                string condition = parentCondition.Trim().Length > 0 ? parentCondition : " 1=1 ";
                if (customWhereCondition.Trim().Length > 0)
                {
                    condition = "(" + condition + ") AND (" + customWhereCondition + ")";
                }
                return condition;
            }
        }

        /// <summary>
        /// 查询当前页；出错时提示并返回 false
        /// </summary>
        private bool Query()
        {
            DataSet result = new DataSet();
            string errMessage = string.Empty;
            try
            {
                // Without CustomSQL, the parsers are tried first and the server query runs only if
                // they decline. Parse returns false for pages after the first and for an empty
                // filter.
                if (customSQL.Length == 0 && Parse(result))
                {
                    totalRecord = Tools.GetIntColumnValue(result.ExtendedProperties["TotalRecord"]);
                }
                else if (customSQL.Length == 0)
                {
                    XmlDocument query = new XmlDocument();
                    query.LoadXml("<Data/>");
                    query.DocumentElement.SetAttribute("TemplateName", referTemplate);
                    query.DocumentElement.SetAttribute("KeyValue", KeyValue);
                    query.DocumentElement.SetAttribute("PageSize", pageSize.ToString());
                    query.DocumentElement.SetAttribute("PageIndex", pageNumber.ToString());
                    query.DocumentElement.SetAttribute("ParentCondition", Condition);
                    SQLSource source = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
                    // Errors from GetReferData come back through errMessage, not as exceptions,
                    // and are handled below together with caught exceptions.
                    source.GetReferData(query.DocumentElement.OuterXml, result, out errMessage);
                    totalRecord = Tools.GetIntColumnValue(result.ExtendedProperties["TotalRecord"]);
                }
                else
                {
                    // The custom SQL result is loaded whole with no paging, so totalRecord is the
                    // full filtered count.
                    SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text, customSQL, result, new string[] { ApplicationConstraints.DetailTableName });
                    DataTable table = result.Tables[ApplicationConstraints.DetailTableName];
                    string key = KeyValue;
                    if (key.Length > 0)
                    {
                        // Select() returns a separate array, so rows can be deleted while looping.
                        // AcceptChanges then removes the deleted rows from the table.
                        foreach (DataRow row in table.Select())
                        {
                            // A row is kept if any column contains the key, ignoring case.
                            if (!RowContains(row, key))
                            {
                                row.Delete();
                            }
                        }
                        table.AcceptChanges();
                    }
                    totalRecord = table.Rows.Count;
                }
            }
            catch (Exception ex)
            {
                errMessage = ex.Message;
            }
            if (!string.IsNullOrEmpty(errMessage))
            {
                RetailMessageBox.ShowError(errMessage);
                return false;
            }
            if (!result.Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                // An empty detail table is added when the query returns none, so the binding, the
                // row count and SelectedRows always find it.
                result.Tables.Add(ApplicationConstraints.DetailTableName);
            }
            DataTable detail = result.Tables[ApplicationConstraints.DetailTableName];
            if (this.MultiSelect && !detail.Columns.Contains(ApplicationConstraints.SelectColumnName))
            {
                // In multi-select mode a bool check column is added and preset from the rows
                // chosen before the dialog opened.
                detail.Columns.Add(ApplicationConstraints.SelectColumnName, typeof(bool)).DefaultValue = false;
                foreach (DataRow row in detail.Rows)
                {
                    row[ApplicationConstraints.SelectColumnName] = IsPreselected(row);
                }
            }
            dsDataSource = result;
            this.dataGrid.DataBind(dsDataSource, ApplicationConstraints.DetailTableName);
            // The page count is rounded up with a minimum of 1. For example, 0 records give 1 page
            // and 101 records give (101 + 49) / 50 = 3 pages.
            int pages = Math.Max(1, (totalRecord + pageSize - 1) / pageSize);
            this.lblPage.Text = string.Format("{0}/{1}", pageNumber, pages);
            return true;
        }

        /// <summary>
        /// 模板定义了解析器（<Parsers>）时先按解析器解析过滤文字（如条码、电子秤标签），解析成功的数据代替查询结果
        /// </summary>
        private bool Parse(DataSet result)
        {
            // Parsers are used only when the template defines them, the query is on page 1 and
            // there is filter text.
            if (!refParsers.IsParserDefined || pageNumber != 1 || KeyValue.Length == 0)
            {
                return false;
            }
            refParsers.ConnectString = SysPara.GetSysPara("SysConn").ToString();
            refParsers.TemplateID = this.TemplateID;
            // The parser-specific condition takes precedence. When it is empty, the normal parent
            // condition is used.
            refParsers.ParentCondition = parserParentCondition.Length == 0 ? parentCondition : parserParentCondition;
            DataSet parsed;
            string message;
            if (!refParsers.Parse(KeyValue, out parsed, out message))
            {
                return false;
            }
            result.Merge(parsed);
            // TotalRecord is copied onto result so that Query can read the count the same way as
            // on the server path.
            result.ExtendedProperties["TotalRecord"] = parsed.ExtendedProperties["TotalRecord"];
            return true;
        }

        /// <summary>
        /// 过滤文字（“编码 - 名称”只取编码）
        /// </summary>
        private string KeyValue
        {
            get
            {
                string key = txtFilter.Text.Trim();
                int split = key.IndexOf(DISPLAY_SPLITE);
                // split > 0 only cuts when the separator is not at the start. For example, "1001 -
                // Cola" gives "1001", while text without the separator is used whole.
                return split > 0 ? key.Substring(0, split) : key;
            }
        }

        private static bool RowContains(DataRow row, string key)
        {
            foreach (object value in row.ItemArray)
            {
                if (Convert.ToString(value).IndexOf(key, StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// 行是否在打开前已选中（按 id 字段比较）
        /// </summary>
        private bool IsPreselected(DataRow row)
        {
            if (selectedDataSet == null || selectedDataSet.Tables.Count == 0)
            {
                return false;
            }
            // Preselection compares the AssignValue id field as strings. If the field is missing
            // from either table, no row is preselected.
            string idField = AssignField("id");
            if (idField.Length == 0 || !row.Table.Columns.Contains(idField) || !selectedDataSet.Tables[0].Columns.Contains(idField))
            {
                return false;
            }
            foreach (DataRow selected in selectedDataSet.Tables[0].Rows)
            {
                if (Tools.GetStringColumnValue(selected[idField]) == Tools.GetStringColumnValue(row[idField]))
                {
                    return true;
                }
            }
            return false;
        }

        #endregion

        #region 结果

        /// <summary>
        /// This returns the Value of the first AssignValue child whose Type attribute, lower-cased,
        /// equals type. Callers pass "id", "no" or "name" in lower case. It returns an empty string
        /// when there is no match.
        /// </summary>
        private string AssignField(string type)
        {
            XmlElement assign = templateDocument.DocumentElement.SelectSingleNode("AssignValue") as XmlElement;
            if (assign != null)
            {
                foreach (XmlElement ele in assign.ChildNodes)
                {
                    if (ele.GetAttribute("Type").ToLower() == type)
                    {
                        return ele.GetAttribute("Value");
                    }
                }
            }
            return string.Empty;
        }

        /// <summary>
        /// 选中的行写入结果：id/no/name 为各行 AssignValue 字段以逗号连接，各字段值加在模板根节点下
        /// </summary>
        private void SetResult(DataRow[] rows)
        {
            DataTable detail = dsDataSource.Tables[ApplicationConstraints.DetailTableName];
            // Clone copies only the schema, and ImportRow then copies each chosen row with its
            // values into the new table.
            DataTable selected = detail.Clone();
            foreach (DataRow row in rows)
            {
                selected.ImportRow(row);
            }
            selectedDataSet = new DataSet();
            selectedDataSet.Tables.Add(selected);
            // Each AssignValue entry may list several comma-separated fields. For example,
            // "code,name" over rows (01, Cola) and (02, Tea) gives "01 - Cola,02 - Tea".
            refID = JoinField(rows, AssignField("id"));
            refNo = JoinField(rows, AssignField("no"));
            refName = JoinField(rows, AssignField("name"));
            foreach (DataRow row in rows)
            {
                foreach (DataColumn column in detail.Columns)
                {
                    // Every column of every chosen row is appended to the template root, so
                    // several rows produce repeated element names. Each call keeps appending to
                    // the same document. CreateElement needs the column names to be valid XML
                    // names.
                    XmlElement field = templateDocument.CreateElement(column.ColumnName);
                    field.InnerText = row[column].ToString();
                    templateDocument.DocumentElement.AppendChild(field);
                }
            }
        }

        /// <summary>
        /// 选中的（多选时第一条）行；未选时为 null
        /// </summary>
        public DataRow GetCurrentDataRow()
        {
            if (RowCount == 0)
            {
                return null;
            }
            // In multi-select mode this is only the first chosen row.
            return selectedDataSet.Tables[0].Rows[0];
        }

        /// <summary>
        /// Fields missing from a row's table are skipped, so a row can contribute an empty string.
        /// </summary>
        private static string JoinField(DataRow[] rows, string fieldNames)
        {
            List<string> values = new List<string>();
            foreach (DataRow row in rows)
            {
                List<string> parts = new List<string>();
                foreach (string field in fieldNames.Split(new string[] { REF_FILE_SPLITE }, StringSplitOptions.RemoveEmptyEntries))
                {
                    if (row.Table.Columns.Contains(field))
                    {
                        parts.Add(Tools.GetStringColumnValue(row[field]));
                    }
                }
                values.Add(string.Join(DISPLAY_SPLITE, parts.ToArray()));
            }
            return string.Join(REF_FILE_SPLITE, values.ToArray());
        }

        private DataRow[] SelectedRows()
        {
            DataTable detail = dsDataSource.Tables[ApplicationConstraints.DetailTableName];
            List<DataRow> rows = new List<DataRow>();
            // Multi-select reads the check column. Single select uses the grid's current row index
            // as the detail table row position, and no current row gives an empty result.
            if (this.MultiSelect && detail.Columns.Contains(ApplicationConstraints.SelectColumnName))
            {
                foreach (DataRow row in detail.Rows)
                {
                    if (Tools.GetBoolColumnValue(row[ApplicationConstraints.SelectColumnName]))
                    {
                        rows.Add(row);
                    }
                }
            }
            else if (this.dataGrid.CurrentRowIndex >= 0)
            {
                rows.Add(detail.Rows[this.dataGrid.CurrentRowIndex]);
            }
            return rows.ToArray();
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            DataRow[] rows = SelectedRows();
            if (rows.Length == 0)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_Components.RES_STR_INFO_0378);
                return;
            }
            // Choosing more rows than MaxSelectCount is refused, and the dialog stays open.
            if (rows.Length > maxSelectCount)
            {
                RetailMessageBox.ShowWarning(string.Format("最多只能选择{0}条记录！", maxSelectCount));
                return;
            }
            SetResult(rows);
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        private void dataGrid_DataGridDoubleClick(object sender, gerenalEventAgrs e)
        {
            // When CustomDataGridDoubleClick is set, the double-click is only raised to
            // subscribers and nothing is selected.
            if (this.CustomDataGridDoubleClick)
            {
                if (DataGridDoubleClicked != null)
                {
                    DataGridDoubleClicked(this, e);
                }
                return;
            }
            // In multi-select mode a double-click does not confirm; rows are chosen through the
            // check column and OK.
            if (!this.MultiSelect)
            {
                btnOK_Click(sender, e);
            }
        }

        private void txtFilter_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Enter)
            {
                // Enter restarts at page 1, just like Find.
                this.pageNumber = 1;
                Query();
            }
        }

        /// <summary>
        /// 按参照 ID 取名称（自定义SQL的参照）
        /// </summary>
        public string getRefNameByID(string strID)
        {
            try
            {
                // The template is loaded only to read the AssignValue id and name fields.
                // CustomSQL must be set before this call, and the first row whose id matches strID
                // is used.
                LoadTemplate();
                string idField = AssignField("id");
                string nameField = AssignField("name");
                DataTable table = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, this.CustomSQL).Tables[0];
                foreach (DataRow row in table.Rows)
                {
                    if (table.Columns.Contains(idField) && Tools.GetStringColumnValue(row[idField]) == strID)
                    {
                        return JoinField(new DataRow[] { row }, nameField);
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures are only logged, and the method then returns an empty string.
                Logger.WriteLine("frmSelect.getRefNameByID: " + ex.Message);
            }
            return string.Empty;
        }

        #endregion
    }
}
