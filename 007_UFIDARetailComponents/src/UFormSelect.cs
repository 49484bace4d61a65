/*
 * Implements a touch-style picker dialog that loads a reference template from XML, fetches
 * candidate records, and lays them out as a grid of buttons paged across the main panel. Records
 * come from one of three sources: a barcode parser defined in the template, a query built from the
 * template settings, or a caller-supplied CustomSQL that gets a LIKE filter, a count query and a
 * TOP query. Database rows arrive in blocks of PageSize and are appended to a single detail table.
 * FillMainPanel pulls further blocks on demand while it draws the visible page. The chosen rows'
 * columns are written back into the template document and into RefID/RefName/RefNo. Init must run
 * after the template ID and conditions are set, and it shows the dialog itself, so the constructor
 * that takes an XmlDocument opens the form modally.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using System.Data.SqlClient;

using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.TouchKeys;
using System.ComponentModel;
using UFIDA.Retail.Interfaces;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// Most public properties are plain fields read by Init, CallDataAccess and FillMainPanel, so
    /// they must be set before Init runs. Geometry fields such as RefEleWidth are read only once,
    /// in InitParameter, and changing them afterwards does not move or resize anything already laid
    /// out.
    /// </summary>
    public class UFormSelect : UFIDA.Retail.Components.UFormBase
    {
        #region 变量定义

        /// <summary>
        /// Joins the values of several selected rows in multi-select results, and separates the
        /// column names inside a template Value attribute.
        /// </summary>
        private const string REF_FILE_SPLITE = ",";
        /// <summary>
        /// Joins several column values into one display string. CallDataAccess also splits on it,
        /// so a displayed text such as "001 - Apple" is searched as "001".
        /// </summary>
        private const string DISPLAY_SPLITE = " - ";
        private const string ICO_FILE_DAKAI = "打开";
        private const string ICO_FILE_FENZU = "分组";

        /// <summary>
        /// Holds the loaded template after Init, replacing the document passed to the constructor.
        /// The selection result columns are appended to its root element, and ResultXml serialises
        /// it.
        /// </summary>
        private XmlDocument templateDocument;
        private string _templateID;
        private string _parentCondition;
        private bool _mustShowForm;
        private bool _textLeaving;
        private bool _multiSelect;
        private bool _focusOnFilter;
        /// <summary>
        /// When non-empty, this switches CallDataAccess from the template query to the custom SQL
        /// path, which has its own counting and paging logic.
        /// </summary>
        private string customSQL;
        private Form frmOwnerForm;
        private bool _AlwaysShowSelForm;
        private bool isQuikeSearch;
        /// <summary>
        /// Total matching records as reported by the data source, not the number of rows loaded so
        /// far. The page math in Init/CallDataAccess and the slot ranges in FillMainPanel are based
        /// on this value.
        /// </summary>
        private int _TotalRecord;

        private Label lblCaption = new Label();
        public UTextBox txtFilter = new UTextBox();
        private UButton btnFilter = new UButton();
        private UButton btnClear = new UButton();

        private UButton btnPrevious = new UButton();
        private UButton btnNext = new UButton();

        /// <summary>
        /// Loads barcode parsers from the template. When a parser is defined and Parse succeeds,
        /// Init takes the parser's DataSet as the data source and skips CallDataAccess.
        /// </summary>
        private RefParserManager oRefMgr = new RefParserManager();

        /// <summary>
        /// Set from the template's DataSourceLink attribute. It is sent as TemplateName in the
        /// query XML and used to look up the filterable fields in ReferSets.
        /// </summary>
        private string _referTemplate = "";
        /// <summary>
        /// When non-empty, used instead of ParentCondition as the parser's condition.
        /// </summary>
        private string _parserparentCondition = string.Empty;
        /// <summary>
        /// When non-empty, it is ANDed onto ParentCondition in the template query, e.g. "A=1" and
        /// "B=2" become "A=1 AND B=2".
        /// </summary>
        private string _TypeCondition = "";
        private string m_sRefID = "";
        private string m_sRefName = "";
        private string m_sRefNo = "";
        /// <summary>
        /// Accumulates rows across database fetches. Button Tags and selectedRowIndexs are row
        /// indexes into its detail table, so clearing the table invalidates both.
        /// </summary>
        private DataSet dsDataSource = new DataSet();
        /// <summary>
        /// Row indexes into the detail table, kept in the order they were picked. Single select
        /// keeps exactly one entry after a click, and btnOK uses the first entry.
        /// </summary>
        private List<int> selectedRowIndexs = new List<int>();
        /// <summary>
        /// The last database page fetched, not the screen page. FillMainPanel increments it each
        /// time it needs rows beyond those already loaded.
        /// </summary>
        private int PageNumber = 1;
        /// <summary>
        /// Rows fetched per database call. This is independent of RefElePageSize, the number of
        /// button cells shown per screen.
        /// </summary>
        private int PageSize = 200;
        /// <summary>
        /// Cell size and spacing for the record buttons. InitParameter also uses width and height
        /// for the Previous/Next buttons and to compute how many rows and columns fit.
        /// </summary>
        private int _RefEleWidth = 80;
        private int _RefEleHeight = 60;
        private int _RefEleRowPadding = 8;
        private int _RefEleColPadding = 8;
        /// <summary>
        /// Top-left corner of the first button cell, recomputed by InitParameter. The default
        /// applies only until then.
        /// </summary>
        private Point _RefEleStartLocation = new Point(10, 10);
        /// <summary>
        /// Top-left position of the filter bar. It is used only when ShowFilterCondition is true.
        /// </summary>
        private Point _RefFilterLocation = new Point(10, 10);
        /// <summary>
        /// Grid dimensions computed by InitParameter from the panel size. Their product is
        /// RefElePageSize.
        /// </summary>
        private int _RefEleRows = 1;
        private int _RefEleCols = 1;
        /// <summary>
        /// One-based screen page, clamped by the Previous/Next handlers to the range
        /// 1..RefEleTotalPage.
        /// </summary>
        private int _RefElePageNumber = 1;
        /// <summary>
        /// Screen page count derived from TotalRecord. The first page holds RefElePageSize-1
        /// records plus Next, middle pages hold RefElePageSize-2 plus Previous and Next, and the
        /// last page holds Previous plus the rest.
        /// </summary>
        private int _RefEleTotalPage = 1;
        /// <summary>
        /// Reserves the top strip of the panel for the caption, filter box, search and clear
        /// buttons, which shrinks the rows available to record buttons.
        /// </summary>
        private bool _ShowFilterCondition = true;
        #endregion

        #region 属性定义

        /// <summary>
        /// 参照模板
        /// </summary>
        [Description("参照模板")]
        public string ReferTemplate
        {
            get { return this._referTemplate; }
            set { this._referTemplate = value; }
        }

        /// <summary>
        /// 模版标识
        /// </summary>
        [Description("模版标识")]
        public string TemplateID
        {
            get { return this._templateID; }
            set { this._templateID = value; }
        }

        /// <summary>
        /// 传参查询条件
        /// </summary>
        [Description("查询条件")]
        public string ParentCondition
        {
            get { return this._parentCondition; }
            set { this._parentCondition = value; }
        }

        /// <summary>
        /// Overrides ParentCondition for the barcode parser only. The database query path ignores
        /// it.
        /// </summary>
        [Description("条码解析查询条件")]
        public string ParserParentCondition
        {
            get { return this._parserparentCondition; }
            set { this._parserparentCondition = value; }
        }

        public string TypeCondition
        {
            get { return this._TypeCondition; }
            set { this._TypeCondition = value; }
        }

        /// <summary>
        /// 过滤条件
        /// </summary>
        [Description("过滤条件")]
        public string FilterText
        {
            // Reads and writes the filter text box directly. Init and the search button send this
            // text as the key value.
            get { return this.txtFilter.Text; }
            set { this.txtFilter.Text = value; }
        }

        /// <summary>
        /// 必须显示列表选择窗口，还是可直接退出
        /// </summary>
        public bool MustShowForm
        {
            // When false and exactly one row matches, Init selects that row and returns OK without
            // ever showing the dialog.
            get { return this._mustShowForm; }
            set { this._mustShowForm = value; }
        }

        /// <summary>
        /// 窗口关闭时是否离开还有一个对话框
        /// </summary>
        public bool TextLeaving
        {
            // When true and AlwaysShowSelForm is false, Init sets DialogResult to Cancel and
            // returns without showing the dialog, unless the single-match shortcut already
            // returned OK.
            get { return this._textLeaving; }
            set { this._textLeaving = value; }
        }

        /// <summary>
        /// 多选还是单选
        /// </summary>
        public bool MultiSelect
        {
            get { return this._multiSelect; }
            set { this._multiSelect = value; }
        }

        /// <summary>
        /// 过滤条件
        /// </summary>
        public bool FocusOnFilter
        {
            get { return this._focusOnFilter; }
            set { this._focusOnFilter = value; }
        }

        #region 单选时用到

        public string RefID
        {
            get { return this.m_sRefID; }
            set { this.m_sRefID = value; }
        }

        public string RefNo
        {
            get { return this.m_sRefNo; }
            set { this.m_sRefNo = value; }
        }

        public string RefName
        {
            get { return this.m_sRefName; }
            set { this.m_sRefName = value; }
        }

        #endregion

        /// <summary>
        /// 自定义的sql语句
        /// </summary>
        public string CustomSQL
        {
            get { return this.customSQL; }
            set { this.customSQL = value; }
        }

        public Form OwnerForm
        {
            get { return this.frmOwnerForm; }
            set { this.frmOwnerForm = value; }
        }

        private string leftMark;
        public string LeftMark
        {
            get { return this.leftMark; }
            set { this.leftMark = value; }
        }

        private string rightMark;
        public string RightMark
        {
            get { return this.rightMark; }
            set { this.rightMark = value; }
        }

        public bool AlwaysShowSelForm
        {
            get { return this._AlwaysShowSelForm; }
            set { this._AlwaysShowSelForm = value; }
        }

        #region 选择的结果集

        /// <summary>
        /// 选择的xml
        /// </summary>
        public string ResultXml
        {
            // Returns the template XML including any column elements appended by the SetResult
            // methods. It throws before a template has been assigned, because templateDocument is
            // still null.
            get { return this.templateDocument.OuterXml; }
        }

        #endregion 选择的结果集
        /// <summary>
        /// 是否快速搜索
        /// </summary>
        public bool IsQuikeSearch
        {
            get { return this.isQuikeSearch; }
            set { this.isQuikeSearch = value; }
        }

        public DataSet DataSource
        {
            get { return this.dsDataSource; }
        }

        /// <summary>
        /// 选中行构成的数据集
        /// </summary>
        public DataSet SelectedDataSet
        {
            // Builds a fresh DataSet each time it is read. The result has a clone of the detail
            // table schema and one copied row per entry in SelectRowIndexs, in selection order. If
            // the detail table is absent, the DataSet is empty with no tables.
            get
            {
                DataSet dsSelected = new DataSet();
                DataTable detailTable = this.dsDataSource.Tables[ApplicationConstraints.DetailTableName];
                if (detailTable != null)
                {
                    DataTable selectedTable = detailTable.Clone();
                    selectedTable.TableName = detailTable.TableName;
                    object[] arrayValues;
                    DataRow newRow;
                    // Each index must still be valid in the current detail table. The search
                    // button clears the table and the selection together so that stale indexes are
                    // not carried across.
                    foreach (int index in this.SelectRowIndexs)
                    {
                        arrayValues = new object[selectedTable.Columns.Count];
                        detailTable.Rows[index].ItemArray.CopyTo(arrayValues, 0);
                        newRow = selectedTable.NewRow();
                        newRow.ItemArray = arrayValues;
                        selectedTable.Rows.Add(newRow);
                    }
                    dsSelected.Tables.Add(selectedTable);
                }
                return dsSelected;
            }
        }

        /// <summary>
        /// Returns the live list, so callers that modify it change what btnOK and SelectedDataSet
        /// use.
        /// </summary>
        public List<int> SelectRowIndexs
        {
            get { return this.selectedRowIndexs; }
        }

        public int TotalRecord
        {
            get { return this._TotalRecord; }
        }

        /// <summary>
        /// Counts rows loaded so far, which can be fewer than TotalRecord because rows are fetched
        /// in blocks of PageSize. Init's single-match and no-data checks use this value.
        /// </summary>
        public int RowCount
        {
            get
            {
                DataTable detailTable = this.dsDataSource.Tables[ApplicationConstraints.DetailTableName];
                if (detailTable == null)
                {
                    return 0;
                }
                return detailTable.Rows.Count;
            }
        }

        public int RefEleWidth
        {
            get { return this._RefEleWidth; }
            set { this._RefEleWidth = value; }
        }

        public int RefEleHeight
        {
            get { return this._RefEleHeight; }
            set { this._RefEleHeight = value; }
        }

        public int RefEleRowPadding
        {
            get { return this._RefEleRowPadding; }
            set { this._RefEleRowPadding = value; }
        }

        public int RefEleColPadding
        {
            get { return this._RefEleColPadding; }
            set { this._RefEleColPadding = value; }
        }

        public Point RefEleStartLocation
        {
            get { return this._RefEleStartLocation; }
        }

        public Point RefFilterLocation
        {
            get { return this._RefFilterLocation; }
        }

        public int RefEleRows
        {
            get { return this._RefEleRows; }
            set { this._RefEleRows = value; }
        }

        public int RefEleCols
        {
            get { return this._RefEleCols; }
            set { this._RefEleCols = value; }
        }

        /// <summary>
        /// Cells per screen page, e.g. 3 rows by 6 columns gives 18, which includes any cells taken
        /// by the Previous and Next buttons.
        /// </summary>
        public int RefElePageSize
        {
            get { return this._RefEleRows * this._RefEleCols; }
        }

        public int RefElePageNumber
        {
            get { return this._RefElePageNumber; }
        }

        public int RefEleTotalPage
        {
            get { return this._RefEleTotalPage; }
        }

        public bool ShowFilterCondition
        {
            get { return this._ShowFilterCondition; }
            set { this._ShowFilterCondition = value; }
        }

        #endregion 属性定义

        #region 构造函数

        /// <summary>
        /// Builds the bare form only. No template or data is loaded until LoadFromXmlDocument/Init
        /// run, which the XmlDocument constructor does.
        /// </summary>
        public UFormSelect()
        {
            InitializeComponent();
            this.ApplyUIText();
            this.CustomApplyUIText();

            // On short screens (600 px or less of working area) the form is shrunk to 80%, e.g. a
            // 600x400 size becomes 480x320. This runs before InitParameter measures the panel, so
            // the grid is computed for the smaller size.
            if (Screen.PrimaryScreen.WorkingArea.Height <= 600)
            {
                this.Width = Convert.ToInt32(this.Width * 0.8);
                this.Height = Convert.ToInt32(this.Height * 0.8);
            }
        }

        /// <summary>
        /// Reads the parameters from the document and runs Init, which may show the dialog modally,
        /// so this constructor can return only after the user closes it. Any exception is shown as
        /// an error box instead of being thrown to the caller.
        /// </summary>
        public UFormSelect(XmlDocument document)
            : this()
        {
            try
            {
                this.LoadFromXmlDocument(document);
                this.Init();
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowError(ex.Message);
            }
        }

        #endregion 构造函数

        #region 控件第一次初始化

        /// <summary>
        /// 加载模板，这个方法的内容可以根据业务自行修改
        /// </summary>
        private void LoadTemplate()
        {
            // Replaces the caller's document with the template file, so the parameters read by
            // LoadFromXmlDocument survive only in the fields that were set from it.
            this.templateDocument = new XmlDocument();
            try
            {
                // The template path is built from the DataPath parameter, e.g.
                // DataPath\xml\Refer\<TemplateID>.xml. An empty TemplateID would point to
                // "\xml\Refer\.xml".
                string templateFile = SysPara.GetSysPara("DataPath") + "\\xml\\Refer\\" + this.TemplateID + ".xml";
                this.templateDocument.Load(templateFile);
                // Applies the resource file for the UI culture to the loaded template. This
                // happens before parsers load and before the Caption attribute is read.
                Tools.ApplyXmlResource(this.templateDocument, Tools.GetResFile(templateFile, new System.Globalization.CultureInfo(SysPara.GetString("UICultureName"))));
                this.oRefMgr.LoadParsers(this.templateDocument);
                // An optional ConfigDocument node names a handler that receives the template and
                // returns a replacement document.
                XmlNode configNode = this.templateDocument.DocumentElement.SelectSingleNode("ConfigDocument");
                if (configNode != null)
                {
                    // If the handler returns nothing, an error is shown and the method returns
                    // before ReferTemplate and the caption are set, leaving the unmodified
                    // template in place.
                    XmlDocument newDoc = HandleEventHelper.CallMethod(configNode, new object[] { this.templateDocument }) as XmlDocument;

                    if (newDoc == null)
                    {
                        RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0224);
                        return;
                    }

                    this.templateDocument = newDoc;
                }
            }
            catch (System.Xml.XmlException xmlEx)
            {
                // Only malformed XML is handled here. Other failures, such as a missing file,
                // propagate to Init's catch, which shows the message and stops.
                RetailMessageBox.ShowExclamation(UFIDA_Retail_Components.RES_STR_INFO_0247 + xmlEx.Message);
                return;
            }

            // DataSourceLink becomes the template name used in queries, and Caption becomes both
            // the form title and MainCaption, overriding the resource title set by ApplyUIText.
            this.ReferTemplate = this.templateDocument.DocumentElement.GetAttribute("DataSourceLink");
            this.MainCaption = this.templateDocument.DocumentElement.GetAttribute("Caption");
            this.Text = this.MainCaption;
        }

        /// <summary>
        /// 从传入的xml中读取参照参数
        /// </summary>
        private void LoadFromXmlDocument(XmlDocument doc)
        {
            // KeyValue pre-fills the filter box, so Init's first query and parser call search with
            // it.
            this.templateDocument = doc;
            this.txtFilter.Text = doc.DocumentElement.GetAttribute("KeyValue");
            this.TemplateID = doc.DocumentElement.GetAttribute("TemplateID");
            // With no TemplateID, a warning is shown and the remaining flags keep their defaults,
            // but the constructor still calls Init afterwards.
            if (this.TemplateID.Equals(""))
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_Components.RES_STR_INFO_0248);
                return;
            }
            // MustShowForm, MultiSelect and ParentCondition are taken from root attributes. Other
            // settings such as TextLeaving or CustomSQL must be set through properties.
            this.MustShowForm = Tools.GetBoolColumnValue(doc.DocumentElement.GetAttribute("MustShowForm"));
            this.MultiSelect = Tools.GetBoolColumnValue(doc.DocumentElement.GetAttribute("MultiSelect"));
            this.ParentCondition = Tools.GetStringAttribute(doc.DocumentElement, "ParentCondition");
        }
        #endregion
        #region funciton set Parameter
        /// <summary>
        /// Styles and wires the filter and paging controls, then computes the button grid from the
        /// current MainPanel size. It runs once per Init, so calling Init twice would attach the
        /// click handlers a second time.
        /// </summary>
        private void InitParameter()
        {
            btnFilter.AutoSizeWithBackgroudImage = true;
            btnFilter.BackgroundImage = UFIDA.Retail.Components.Properties.Resources.formBtnSearch;
            btnFilter.MouseDownBackgroundImage = UFIDA.Retail.Components.Properties.Resources.formBtnSearch_a;
            btnFilter.DisabledBackgroundImage = UFIDA.Retail.Components.Properties.Resources.formBtnSearch_b;
            btnFilter.Click += new EventHandler(this.btnFilter_Click);
            btnFilter.ToolTips = UFIDA_Retail_Components.RES_STR_INFO_0373;

            btnClear.Font = new System.Drawing.Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
            btnClear.ForeColor = Color.FromArgb(54, 123, 182);
            btnClear.AutoSizeWithBackgroudImage = true;
            btnClear.BackgroundImage = UFIDA.Retail.Components.Properties.Resources.formBtnClear;
            btnClear.MouseDownBackgroundImage = UFIDA.Retail.Components.Properties.Resources.formBtnClear_a;
            btnClear.DisabledBackgroundImage = UFIDA.Retail.Components.Properties.Resources.formBtnClear_b;
            btnClear.Click += new EventHandler(this.btnClear_Click);

            lblCaption.Font = new System.Drawing.Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
            lblCaption.ForeColor = Color.FromArgb(87, 86, 86);
            lblCaption.Text = UFIDA_Retail_Components.RES_STR_INFO_0375;

            txtFilter.Font = new System.Drawing.Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
            txtFilter.TextBox.ForeColor = Color.FromArgb(87, 86, 86);
            txtFilter.BorderColor = Color.FromArgb(140, 166, 201);
            txtFilter.GotFocusBorderColor = Color.FromArgb(255, 144, 0);
            // Enter in the filter box triggers a search directly, and the focus handlers below
            // also swap AcceptButton between the search and OK buttons.
            txtFilter.TextBox.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txtFilter_KeyDown);
            txtFilter.TextBox.GotFocus += new System.EventHandler(this.txtFilter_GotFocus);
            txtFilter.TextBox.LostFocus += new System.EventHandler(this.txtFilter_LostFocus);

            btnPrevious.Font = new System.Drawing.Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
            btnPrevious.Size = new System.Drawing.Size(_RefEleWidth, _RefEleHeight);
            btnPrevious.IsRoundCorner = true;
            btnPrevious.Image = UFIDA.Retail.Components.Properties.Resources.pageUpIcon;
            btnPrevious.BackgroundImage = UFIDA.Retail.Components.Properties.Resources.pageBtnCz_bg;
            btnPrevious.MouseDownBackgroundImage = UFIDA.Retail.Components.Properties.Resources.pageBtnCz_bg_a;
            btnPrevious.ForeColor = Color.White;
            btnPrevious.Text = UFIDA_Retail_Components.RES_STR_INFO_0376;
            btnPrevious.TextImageRelation = TextImageRelation.ImageBeforeText;
            btnPrevious.TextImagePadding = 2;
            btnPrevious.Click += new EventHandler(this.btnPrevious_Click);

            btnNext.Font = new System.Drawing.Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
            btnNext.Size = new System.Drawing.Size(_RefEleWidth, _RefEleHeight);
            btnNext.IsRoundCorner = true;
            btnNext.Image = UFIDA.Retail.Components.Properties.Resources.pageDnIcon;
            btnNext.BackgroundImage = UFIDA.Retail.Components.Properties.Resources.pageBtnCz_bg;
            btnNext.MouseDownBackgroundImage = UFIDA.Retail.Components.Properties.Resources.pageBtnCz_bg_a;
            btnNext.ForeColor = Color.White;
            btnNext.Text = UFIDA_Retail_Components.RES_STR_INFO_0377;
            btnNext.TextImageRelation = TextImageRelation.TextBeforeImage;
            btnNext.TextImagePadding = 2;
            btnNext.Click += new EventHandler(this.btnNext_Click);
            #region 计算界面属性

            // With the filter bar shown, its height (taken from the search button image) is
            // removed before counting rows. The leftover vertical space is split into three equal
            // gaps: above the bar, between the bar and the grid, and below the grid.
            if (_ShowFilterCondition)
            {
                int iBtnHeight = btnFilter.BackgroundImage.Height;
                // Integer division gives whole cells only. For example, a 580x300 panel with a 30
                // px bar and the default 80x60 cells and 8 px padding gives rows = 270/68 = 3 and
                // cols = 580/88 = 6.
                _RefEleRows = (MainPanel.Height - iBtnHeight) / (_RefEleHeight + _RefEleRowPadding);
                _RefEleCols = MainPanel.Width / (_RefEleWidth + _RefEleColPadding);

                // 计算起始位置
                int iStartX = (MainPanel.Width - _RefEleCols * _RefEleWidth - (_RefEleCols - 1) * _RefEleColPadding) / 2;
                // Continuing the example, startX = (580-480-40)/2 = 30 and startY =
                // (300-180-16-30)/3 = 24.
                int iStartY = (MainPanel.Height - _RefEleRows * _RefEleHeight - (_RefEleRows - 1) * _RefEleRowPadding - iBtnHeight) / 3;

                // So the bar sits at (30,24) and the first cell at (30,78), that is 24 px gap plus
                // 30 px bar plus another 24 px gap.
                this._RefFilterLocation = new Point(iStartX, iStartY);
                // The grid starts one gap below the bar, which is why the Y offset is twice the
                // gap plus the bar height.
                this._RefEleStartLocation = new Point(iStartX, iStartY * 2 + iBtnHeight);
            }
            else
            {
                // Without the filter bar, the whole panel height is used for cells and the
                // leftover space is centred on both axes.
                _RefEleRows = MainPanel.Height / (_RefEleHeight + _RefEleRowPadding);
                _RefEleCols = MainPanel.Width / (_RefEleWidth + _RefEleColPadding);

                // 计算起始位置
                int iStartX = (MainPanel.Width - _RefEleCols * _RefEleWidth - (_RefEleCols - 1) * _RefEleColPadding) / 2;
                int iStartY = (MainPanel.Height - _RefEleRows * _RefEleHeight - (_RefEleRows - 1) * _RefEleRowPadding) / 2;
                this._RefEleStartLocation = new Point(iStartX, iStartY);
            }
            #endregion
        }
        #endregion
        #region 控件初始化

        /// <summary>
        /// Builds the layout first, then loads the template, so RefElePageSize is known before any
        /// page count is calculated. It then fetches data, draws the first page, and decides
        /// between returning immediately (OK or Cancel) and showing the dialog. Every exception is
        /// reported in a message box and swallowed.
        /// </summary>
        public void Init()
        {
            try
            {

                this.InitParameter();
                this.LoadTemplate();

                bool isParserSuccess = false;

                // Parsers come from LoadTemplate. If the template defines none, or parsing fails,
                // the database query below is used instead.
                if (this.oRefMgr.IsParserDefined)
                {
                    string parserMessage = "";

                    this.oRefMgr.ConnectString = SysPara.GetSysPara("SysConn").ToString();
                    this.oRefMgr.TemplateID = this.TemplateID;

                    // An empty ParserParentCondition means the ordinary ParentCondition is passed
                    // to the parser.
                    if (this.ParserParentCondition == string.Empty)
                    {
                        this.oRefMgr.ParentCondition = this.ParentCondition;
                    }
                    else
                    {
                        this.oRefMgr.ParentCondition = this.ParserParentCondition;
                    }

                    DataSet dsParser = null;

                    // The filter text is given to the parser as input. On success the parser's
                    // DataSet replaces dsDataSource entirely.
                    isParserSuccess = this.oRefMgr.Parse(this.txtFilter.Text, out dsParser, out parserMessage);

                    if (isParserSuccess)
                    {
                        this.dsDataSource = dsParser;
                        // The parser result carries its count in the ExtendedProperties key
                        // "TotalRecord". A missing key converts to 0, which leaves only the filter
                        // bar drawn.
                        this._TotalRecord = Convert.ToInt32(dsDataSource.ExtendedProperties["TotalRecord"]);

                        // Same page formula as in CallDataAccess. After the first page
                        // (RefElePageSize-1 records), each further page takes RefElePageSize-2
                        // records, and a last page can take one more because it has no Next
                        // button.
                        if (this.TotalRecord <= this.RefElePageSize)
                        {
                            this._RefEleTotalPage = 1;
                        }
                        else
                        {
                            // Worked with 18 cells per page: 50 records leave 50-17 = 33, and 33 %
                            // 16 = 1, so pages = 33/16+1 = 3 (17, 16, 17). With 51 records the
                            // remainder is 34 % 16 = 2, so pages = 2+2 = 4 (17, 16, 16, 2). With 2
                            // cells per page the divisor is zero.
                            int iRemainRecordCount = (this.TotalRecord - (this.RefElePageSize - 1))
                                % (this.RefElePageSize - 2);

                            if (iRemainRecordCount <= 1)
                            {
                                this._RefEleTotalPage = (this.TotalRecord - (this.RefElePageSize - 1))
                                    / (this.RefElePageSize - 2) + 1;
                            }
                            else
                            {
                                this._RefEleTotalPage = (this.TotalRecord - (this.RefElePageSize - 1))
                                    / (this.RefElePageSize - 2) + 2;
                            }
                        }
                    }
                }

                object errMessage = null;

                // The database query runs only when no parser succeeded, using the first block of
                // PageSize rows.
                if (!isParserSuccess)
                {
                    errMessage = this.CallDataAccess(this.txtFilter.Text, this.PageSize, this.PageNumber);
                }

                if (errMessage != null)
                {
                    RetailMessageBox.ShowError(errMessage.ToString());
                    return;
                }

                // The page must be drawn before the single-match shortcut, because drawing builds
                // each button and preselects rows whose id occurs in RefID.
                this.FillMainPanel();

                // TabIndex 0 and SelectAll let the user type over the pre-filled key value
                // straight away.
                if (this.FocusOnFilter)
                {
                    this.txtFilter.TabIndex = 0;
                    this.txtFilter.Focus();
                    if (this.txtFilter.Text.Length > 0)
                    {
                        this.txtFilter.TextBox.SelectAll();
                    }
                }

                #region 单条记录的处理

                /// 1、当Parmeter/IsQueryNoData元素值为"0"，不弹出提示窗口
                /// 2、当Parmeter/IsQueryNoData元素值为"1"，弹出提示窗口
                /// 3、弹出提示窗口的标记需要带出到UformSelect窗口
                /// 4、匹配一条记录并且不是必须选择的，直接获取记录，否则弹出提示窗口
                bool bShowQueryNoDataResult = false;

                // With no rows and URefControl.IsContinueQuery true, the flag below suppresses
                // ShowDialog. Otherwise the dialog still opens, showing only the filter bar.
                if (this.RowCount == 0)
                {
                    bool bIsQueryNoData = URefControl.IsContinueQuery;

                    if (bIsQueryNoData)
                    {
                        if (!bShowQueryNoDataResult)
                        {
                            bShowQueryNoDataResult = true;
                        }
                    }
                    else
                    {
                        frmSelect.IsQueryNoData = false;
                        bShowQueryNoDataResult = false;
                    }
                }

                // Taking the single match here skips the dialog entirely. Index 0 is recorded so
                // that SelectedDataSet also returns that row.
                if (this.RowCount == 1 && !this.MustShowForm)			//直接获得参照返回值
                {
                    this.selectedRowIndexs.Clear();
                    this.selectedRowIndexs.Add(0);

                    this.SetResultForSingleSelect(0);

                    this.DialogResult = DialogResult.OK;
                    return;
                }

                // This check comes after the single-match shortcut, so a lone match still returns
                // OK even when TextLeaving is set.
                if (this.TextLeaving && !this.AlwaysShowSelForm)
                {
                    this.DialogResult = DialogResult.Cancel;
                    return;
                }

                // The dialog opens over OwnerForm when one is given, otherwise over the default
                // parent.
                if (!bShowQueryNoDataResult)
                {
                    if (OwnerForm == null)
                    {
                        this.ShowDialog();
                    }
                    else
                    {
                        this.ShowDialog(OwnerForm);
                    }
                }

                #endregion				//直接获得参照返回值
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowError(ex.Message);
            }
        }
        #endregion

        #region 事件处理


        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        /// <summary>
        /// Refuses to close without a selection. Multi select writes every selected row, while
        /// single select uses only the first index.
        /// </summary>
        private void btnOK_Click(object sender, System.EventArgs e)
        {
            if (selectedRowIndexs.Count == 0)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_Components.RES_STR_INFO_0378);
                return;
            }

            if (this.MultiSelect)
            {
                this.SetResultForMultiSelect();
            }
            else
            {
                this.SetResultForSingleSelect(this.selectedRowIndexs[0]);
            }

            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        /// <summary>
        /// Moves back one screen page, never below 1, and redraws. No database call happens here
        /// because earlier pages' rows are already loaded.
        /// </summary>
        private void btnPrevious_Click(object sender, System.EventArgs e)
        {
            _RefElePageNumber--;

            if (_RefElePageNumber <= 0)
            {
                _RefElePageNumber = 1;
            }
            this.FillMainPanel();
        }

        /// <summary>
        /// Moves forward, clamped to the last page. The redraw may fetch more database blocks if
        /// the page's rows have not been loaded yet.
        /// </summary>
        private void btnNext_Click(object sender, System.EventArgs e)
        {
            _RefElePageNumber++;

            if (_RefElePageNumber > RefEleTotalPage)
            {
                _RefElePageNumber = RefEleTotalPage;
            }
            this.FillMainPanel();
        }

        /// <summary>
        /// Starts a new search from scratch. Selection, loaded rows, both page counters and the
        /// single-select results are reset before querying.
        /// </summary>
        private void btnFilter_Click(object sender, System.EventArgs e)
        {
            this.selectedRowIndexs.Clear();
            // Clearing the tables makes CallDataAccess add a fresh detail table rather than append
            // to the old results.
            this.dsDataSource.Tables.Clear();

            this.PageNumber = 1;
            _RefElePageNumber = 1;

            this.RefID = "";
            this.RefName = "";
            this.RefNo = "";

            // Searches always go to the database query here, even when the template defines a
            // parser.
            object errMessage = this.CallDataAccess(this.txtFilter.Text, this.PageSize, this.PageNumber);

            if (errMessage != null)
            {
                RetailMessageBox.ShowError(errMessage.ToString());
                return;
            }

            this.FillMainPanel();
            this.txtFilter.TextBox.Focus();
            if (this.txtFilter.Text.Length > 0)
            {
                this.txtFilter.TextBox.SelectAll();
            }
        }

        private void btnClear_Click(object sender, System.EventArgs e)
        {
            this.txtFilter.Text = string.Empty;
            this.txtFilter.TextBox.Focus();
        }

        private void txtFilter_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
            {
                btnFilter.PerformClick();
            }
        }

        /// <summary>
        /// While typing in the filter, Enter triggers a search. Once focus leaves, Enter confirms
        /// the selection.
        /// </summary>
        private void txtFilter_GotFocus(object sender, EventArgs e)
        {
            AcceptButton = this.btnFilter;
        }

        private void txtFilter_LostFocus(object sender, EventArgs e)
        {
            AcceptButton = this.btnOK;
        }

        /// <summary>
        /// Centres OK and Cancel in the bottom panel with a 25 px gap, e.g. a 600 px panel with two
        /// 80 px buttons puts OK at (600-80-80-25)/2+1 = 208 and Cancel at 313.
        /// </summary>
        private void UFormSelect_Shown(object sender, EventArgs e)
        {
            int tmpX1 = (BottomPanel.Width - this.btnOK.Width - this.btnCancel.Width - 25) / 2 + 1;
            int tmpY1 = (BottomPanel.Height - this.btnOK.Height) / 2 + 1;

            this.btnOK.Location = new Point(tmpX1, tmpY1);
            this.btnCancel.Location = new Point(tmpX1 + this.btnOK.Width + 25, tmpY1);

            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                // On touch panels, 184 px are kept free below the form for the on-screen keyboard,
                // moving the form up if its bottom edge would run past the working area.
                if (Location.Y + this.Height + 184 > Screen.PrimaryScreen.WorkingArea.Height)
                {
                    this.Location = new Point(this.Location.X, Screen.PrimaryScreen.WorkingArea.Height - this.Height - 184);
                }
                Point p = this.Location;
                KeyboardControl.OpenKeyboard(p.X, this.Location.Y + this.Height, true, this.GetKeyboardInputMode(this.KeyboardInputMode), SysPara.GetBoolean("IspopVirtkeyboard"));

                // Registers this form's handle with the keyboard so that input goes to this
                // dialog. FormClosed removes it again.
                KeyboardControl.AddParentHandle(Handle);
            }
        }

        private void UFormSelect_FormClosed(object sender, FormClosedEventArgs e)
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                KeyboardControl.RemoveParentHandle(Handle);

                // After closing, the keyboard is reopened below the owner, using the owner's input
                // mode, but only when the owner is a UFormBase.
                if (OwnerForm != null && OwnerForm is UFormBase)
                {
                    Point p = OwnerForm.Location;
                    KeyboardControl.OpenKeyboard(p.X, OwnerForm.Location.Y + OwnerForm.Height, true, this.GetKeyboardInputMode((OwnerForm as UFormBase).KeyboardInputMode), SysPara.GetBoolean("IspopVirtkeyboard"));
                }
            }
        }

        /// <summary>
        /// Maps the numeric mode code: 1 is numeric, 2 is English, and any other value, including
        /// 0, falls back to Chinese.
        /// </summary>
        private InputMode GetKeyboardInputMode(int iInputMode)
        {
            if (iInputMode == 1)
            {
                return InputMode.Numeric;
            }
            else if (iInputMode == 2)
            {
                return InputMode.English;
            }
            return InputMode.Chinese;
        }

        #endregion

        // 搜索优化
        #region 搜索优化相关

        /// <summary>
        /// 根据框中的keyValue 或 PageIndex参数 从数据库中调出数据构造dsDataSource
        /// </summary>
        private object CallDataAccess(string keyValue, int pageSize, int pageIndex)
        {
            //连接URefer之后，参照中搜索有问题，此处需要形参传参
            if (keyValue.Contains(DISPLAY_SPLITE))
            {
                // Keeps only the text before the first " - ", so a value shown by getFieldValue
                // such as "001 - Apple" is searched as "001".
                keyValue = keyValue.Split(new string[] { DISPLAY_SPLITE }, StringSplitOptions.RemoveEmptyEntries)[0];
            }

            // Two paths fill dsDataSource: the template query through SQLSource, or the caller's
            // CustomSQL. Both append to an existing detail table, so repeated calls from
            // FillMainPanel grow one table block by block.
            if (string.IsNullOrEmpty(this.CustomSQL))
            {
                DataSet dsResult = new DataSet();
                // 1、传入过滤条件字符串和dsResult
                XmlDocument QueryDocument = new XmlDocument();
                QueryDocument.LoadXml("<Data/>");
                // The request is sent as attributes on a <Data/> element: template name, key
                // value, page size, page index and parent condition.
                QueryDocument.DocumentElement.SetAttribute("TemplateName", this.ReferTemplate);
                QueryDocument.DocumentElement.SetAttribute("KeyValue", keyValue);
                QueryDocument.DocumentElement.SetAttribute("PageSize", pageSize.ToString());
                QueryDocument.DocumentElement.SetAttribute("PageIndex", pageIndex.ToString());
                if (string.IsNullOrEmpty(this.TypeCondition))
                {
                    QueryDocument.DocumentElement.SetAttribute("ParentCondition", this.ParentCondition);
                }
                else
                {
                    string parentCondition = this.ParentCondition + " AND " + this.TypeCondition;
                    QueryDocument.DocumentElement.SetAttribute("ParentCondition", parentCondition);
                }

                SQLSource oSqlSource = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
                string errMessage;
                oSqlSource.GetReferData(QueryDocument.DocumentElement.OuterXml, dsResult, out errMessage);  // 调用上面方法查询

                // The first call adds a copy of the result table. Later calls copy rows by value
                // so that the column layout of the first block is reused.
                DataTable table = this.dsDataSource.Tables[ApplicationConstraints.DetailTableName];

                if (table == null)
                {
                    this.dsDataSource.Tables.Add(dsResult.Tables[ApplicationConstraints.DetailTableName].Copy());
                }
                else
                {
                    foreach (DataRow dr in dsResult.Tables[ApplicationConstraints.DetailTableName].Rows)
                    {
                        object[] arrayValues = new object[dr.ItemArray.Length];
                        dr.ItemArray.CopyTo(arrayValues, 0);
                        table.Rows.Add(arrayValues);
                    }
                }
                // Rows already appended are kept even when an error message is returned. The
                // caller shows the message and stops drawing.
                if (!string.IsNullOrEmpty(errMessage))
                {
                    return errMessage;
                }
                // The count is re-read on every block and the screen page total is recomputed with
                // the same formula as in Init.
                this._TotalRecord = Convert.ToInt32(dsResult.ExtendedProperties["TotalRecord"]);

                if (this.TotalRecord <= this.RefElePageSize)
                {
                    this._RefEleTotalPage = 1;
                }
                else
                {
                    int iRemainRecordCount = (this.TotalRecord - (this.RefElePageSize - 1))
                        % (this.RefElePageSize - 2);

                    if (iRemainRecordCount <= 1)
                    {
                        this._RefEleTotalPage = (this.TotalRecord - (this.RefElePageSize - 1))
                            / (this.RefElePageSize - 2) + 1;
                    }
                    else
                    {
                        this._RefEleTotalPage = (this.TotalRecord - (this.RefElePageSize - 1))
                            / (this.RefElePageSize - 2) + 2;
                    }
                }
            }
            else
            {
                try
                {
                    // AddWhereToSQL adds a LIKE filter for the key value. The count query then
                    // reuses everything from the first FROM onward.
                    string sql = this.AddWhereToSQL(keyValue);
                    //获取数据总条数
                    string countSql = "SELECT COUNT(*) " + sql.Substring(sql.ToUpper().IndexOf("FROM"));

                    // A trailing ORDER BY is cut off because ordering does not affect the count,
                    // and a column ORDER BY would not be valid next to COUNT(*) without GROUP BY.
                    if (countSql.ToUpper().LastIndexOf("ORDER BY") > 0)
                    {
                        countSql = countSql.Substring(0, countSql.ToUpper().LastIndexOf("ORDER BY"));
                    }
                    object countOBJ = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, countSql);
                    int samplecount = Tools.GetIntColumnValue(countOBJ);
                    DataSet samplecopy = new DataSet();
                    DataTable dt = this.dsDataSource.Tables[ApplicationConstraints.DetailTableName];
                    if (samplecount > 0)
                    {
                        // If the requested block starts past the last row, pageIndex is clamped to
                        // the last block, e.g. 450 rows with pageSize 200 give 3 blocks.
                        int iBeginNum = pageSize * (pageIndex - 1);
                        int pagecount = samplecount / pageSize;
                        if (samplecount % pageSize != 0)
                        {
                            pagecount += 1;
                        }
                        if (iBeginNum > samplecount)
                        {
                            pageIndex = pagecount;
                        }
                        iBeginNum = (pageIndex - 1) * pageSize;
                        //获取从表名之后从第一个空格开始的所有字符串
                        string endsql = string.Format("SELECT TOP {0} {1} ", (pageIndex * pageSize), sql.Substring(sql.ToUpper().IndexOf("SELECT") + "SELECT ".Length));
                        // The query selects TOP pageIndex*pageSize rows, and FillDataset is given
                        // the start row and block size. For example, block 3 of 200 reads TOP 600
                        // and passes start 400 and count 200. The rewrite keeps everything after
                        // the first "SELECT ".
                        SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text, endsql, samplecopy, ApplicationConstraints.DetailTableName, iBeginNum, pageSize);
                        if (dt == null)
                        {
                            this.dsDataSource.Tables.Add(samplecopy.Tables[ApplicationConstraints.DetailTableName].Copy());
                        }
                        else
                        {

                            foreach (DataRow dr in samplecopy.Tables[ApplicationConstraints.DetailTableName].Rows)
                            {
                                object[] arrayValues = new object[dr.ItemArray.Length];
                                dr.ItemArray.CopyTo(arrayValues, 0);
                                dt.Rows.Add(arrayValues);
                            }
                        }
                    }
                    // With no matching rows, nothing is loaded and TotalRecord becomes 0, so
                    // FillMainPanel draws only the filter bar.
                    this._TotalRecord = samplecount;

                    if (this.TotalRecord <= this.RefElePageSize)
                    {
                        this._RefEleTotalPage = 1;
                    }
                    else
                    {
                        int iRemainRecordCount = (this.TotalRecord - (this.RefElePageSize - 1))
                            % (this.RefElePageSize - 2);

                        if (iRemainRecordCount <= 1)
                        {
                            this._RefEleTotalPage = (this.TotalRecord - (this.RefElePageSize - 1))
                                / (this.RefElePageSize - 2) + 1;
                        }
                        else
                        {
                            this._RefEleTotalPage = (this.TotalRecord - (this.RefElePageSize - 1))
                                / (this.RefElePageSize - 2) + 2;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any failure on the custom path is logged and returned as the error text
                    // instead of being thrown.
                    Logger.WriteLine(ex.Message);
                    return ex.Message;
                }
            }

            return null;
        }

        /// <summary>
        /// 根据参照ID获取name值
        /// </summary>
        /// <param name="strID">ID</param>
        public string getRefNameByID(string strID)
        {
            // Looks up the display name for one id using the template's AssignValue id and name
            // columns and the full CustomSQL result. It returns an empty string when nothing
            // matches or when anything fails, including an empty CustomSQL.
            try
            {
                string refID = string.Empty,
                    refName = string.Empty,
                    refNo = string.Empty;

                XmlDocument document = new XmlDocument();
                string templateFile = SysPara.GetSysPara("DataPath") + "\\xml\\Refer\\" + this.TemplateID + ".xml";
                document = Tools.LoadXml(templateFile, true);
                // The template file is reloaded from disk here, independent of templateDocument,
                // so this method works even when Init has not run.
                XmlElement eleAssignValue = (XmlElement)document.DocumentElement.SelectSingleNode("AssignValue");
                string strValue;
                foreach (XmlElement ele in eleAssignValue.ChildNodes)
                {
                    strValue = ele.GetAttribute("Value").ToString();
                    switch (ele.GetAttribute("Type").ToLower())
                    {
                        case "name":
                            refName = strValue;
                            break;
                        case "id":
                            refID = strValue;
                            break;
                    }
                }

                // Builds a DataTable.Select expression such as "fchrCode='001'". refID holds the
                // id column name taken from AssignValue.
                string filterString = string.Format(refID + "='{0}'", strID);
                DataTable dtResult = null;
                if (dtResult == null)
                {
                    //获取数据源
                    dtResult = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, this.CustomSQL).Tables[0];
                }

                if (dtResult != null)
                {
                    DataRow[] dataRows = dtResult.Select(filterString);
                    if (dataRows.Length > 0)
                    {
                        // getFieldValueSpecial joins only the visible Grid fields when the name
                        // column lists several fields.
                        return this.getFieldValueSpecial(dataRows[0], refName);
                    }
                }
            }
            catch
            {
            }

            return string.Empty;
        }

        /// <summary>
        /// 依据strwhere生成新的SQL
        /// </summary>
        private string AddWhereToSQL(string strWhere)
        {
            try
            {
                string sqlRet = string.Empty,
                    sqlOrder = string.Empty;

                string tableName = string.Empty;

                // Without custom SQL or a filter value the SQL is returned unchanged, so an empty
                // search lists every row.
                if (string.IsNullOrEmpty(this.customSQL) || string.IsNullOrEmpty(strWhere))
                {
                    return this.customSQL;
                }
                //指定模板过滤字段（非数字类型或者代号）
                string sql = String.Format("SELECT * FROM ReferSets WHERE fchrReferName='{0}' AND fbitFilter=1", EscapeSqlText(ReferTemplate));
                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                if (dt != null && dt.Rows.Count > 0)
                {
                    string condition = string.Empty;
                    // Only fields that appear in the select list (between the first SELECT and the
                    // first FROM) become filter targets.
                    string temperarySQL = customSQL.Substring(customSQL.ToUpper().IndexOf("SELECT"), customSQL.ToUpper().IndexOf("FROM") - customSQL.ToUpper().IndexOf("SELECT"));
                    foreach (DataRow dr in dt.Rows)
                    {
                        if (temperarySQL.Contains(Tools.GetStringColumnValue(dr["fchrFieldName"])))
                        {
                            //如果是基础档案自定义项，则当启用（fbInit）自定义项时参与过滤
                            Regex reg = new Regex(@"fchritemcdef\d{1,2}", RegexOptions.IgnoreCase);
                            Match match = reg.Match(Tools.GetStringColumnValue(dr["fchrFieldName"]));
                            // Fields named like fchritemcdef followed by one or two digits are
                            // filtered only when the system parameter with that same name is true.
                            // All other listed fields are always included.
                            if (!match.Success || Tools.GetBoolSysPara(match.Value))
                            {
                                // Fields are combined with OR, and quotes in the value are
                                // doubled. For fields code and name and the value ab, the
                                // condition reads roughly "code LIKE '%ab%' OR name LIKE '%ab%'".
                                condition += string.Format("{0} {1} LIKE '%{2}%'", (condition == string.Empty ? "" : " OR "), Tools.GetStringColumnValue(dr["fchrFieldName"]), EscapeSqlText(strWhere));
                            }
                        }
                    }

                    //改成and方式
                    if (customSQL.ToLower().Contains("where"))
                    {
                        // With an existing WHERE, the condition is ANDed in before the last ORDER
                        // BY, so "... WHERE x=1 ORDER BY code" becomes "... WHERE x=1 AND (...)
                        // ORDER BY code".
                        if (customSQL.ToLower().Contains("order by"))
                        {
                            int num = customSQL.ToLower().LastIndexOf("order by");
                            sqlRet = string.Format("{0} AND ({1}) {2}", customSQL.Substring(0, num), condition, customSQL.Substring(num));
                        }
                        else
                        {
                            sqlRet = string.Format("{0} AND ({1})", customSQL, condition);
                        }
                    }
                    else
                    {
                        // Without WHERE, the condition is appended at the end, after any ORDER BY
                        // already present.
                        sqlRet = string.Format("{0} Where ({1})", customSQL, condition);
                    }


                    return sqlRet;
                }

                // If the template has no filterable fields in ReferSets, the SQL is returned
                // unfiltered, and on any exception the original SQL is returned as well.
                return this.customSQL;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(string.Format("UFIDA.Retail.Components.UFormSelect.AddWhereToSQL {0}", ex.Message));
                return this.customSQL;
            }
        }

        /// <summary>
        /// 转义SQL字符串常量中的单引号
        /// </summary>
        private static string EscapeSqlText(string value)
        {
            if (value == null)
            {
                return value;
            }
            // Doubling single quotes keeps a value such as O'Brien inside a single SQL string
            // literal. A null value is returned as null.
            return value.Replace("'", "''");
        }
        #endregion

        #region 填充界面

        /// <summary>
        /// 将选择结果放在模板中
        /// </summary>
        private void SetResultForMultiSelect()
        {
            // Does nothing when no rows are loaded. Otherwise it fills RefName/RefNo/RefID with
            // comma-joined values from the selected rows and appends every column of each selected
            // row to the template root.
            DataTable detailTable = this.dsDataSource.Tables[ApplicationConstraints.DetailTableName];

            if (detailTable == null || detailTable.Rows.Count == 0)
            {
                return;
            }

            XmlElement eleAssignValue = (XmlElement)this.templateDocument.DocumentElement.SelectSingleNode("AssignValue");

            if (eleAssignValue != null)
            {
                string strFieldName;
                foreach (XmlElement ele in eleAssignValue.ChildNodes)
                {
                    strFieldName = ele.GetAttribute("Value").ToString();
                    switch (ele.GetAttribute("Type").ToLower())
                    {
                        case "name":
                            // RefID here is joined without LeftMark/RightMark, unlike the
                            // single-select path.
                            this.RefName = this.GetResultStringForMultiSelect(strFieldName, detailTable);
                            break;
                        case "no":
                            this.RefNo = this.GetResultStringForMultiSelect(strFieldName, detailTable);
                            break;
                        case "id":
                            this.RefID = this.GetResultStringForMultiSelect(strFieldName, detailTable);
                            break;
                    }
                }
            }

            int iCount;
            DataRow drData;
            XmlElement eleField;
            // Each selected row adds one element per column, named after the column, so two rows
            // with columns A and B append A, B, A, B.
            for (iCount = 0; iCount < selectedRowIndexs.Count; iCount++)
            {
                drData = detailTable.Rows[selectedRowIndexs[iCount]];
                foreach (DataColumn dcColumn in detailTable.Columns)
                {
                    eleField = this.templateDocument.CreateElement(dcColumn.ColumnName);
                    eleField.InnerText = drData[dcColumn.ColumnName].ToString();
                    this.templateDocument.DocumentElement.AppendChild(eleField);
                }
            }
        }

        /// <summary>
        /// Joins the field value of each selected row with commas in selection order, e.g. rows
        /// with codes 001 and 007 give "001,007". An empty first value is replaced by the next
        /// row's value rather than leaving a leading comma.
        /// </summary>
        private string GetResultStringForMultiSelect(string fieldName, DataTable detailTable)
        {
            string strValue = string.Empty;
            for (int iCount = 0; iCount < selectedRowIndexs.Count; iCount++)
            {
                if (strValue == string.Empty)
                {
                    strValue = this.getFieldValue(detailTable.Rows[selectedRowIndexs[iCount]], fieldName);
                }
                else
                {
                    strValue += REF_FILE_SPLITE + this.getFieldValue(detailTable.Rows[selectedRowIndexs[iCount]], fieldName);
                }
            }
            return strValue;
        }

        /// <summary>
        /// 将选择结果放在模板中
        /// </summary>
        private void SetResultForSingleSelect(int Index)
        {
            // Writes the result of one row: name, number and id from AssignValue, plus one element
            // per column appended to the template root. It does nothing when no rows are loaded.
            DataTable detailTable = this.dsDataSource.Tables[ApplicationConstraints.DetailTableName];

            if (detailTable == null || detailTable.Rows.Count == 0)
            {
                return;
            }

            XmlElement eleAssignValue = (XmlElement)this.templateDocument.DocumentElement.SelectSingleNode("AssignValue");

            if (eleAssignValue != null)
            {
                string strFieldName;
                foreach (XmlElement ele in eleAssignValue.ChildNodes)
                {
                    strFieldName = ele.GetAttribute("Value").ToString();
                    switch (ele.GetAttribute("Type").ToLower())
                    {
                        case "name":
                            this.RefName = this.getFieldValue(detailTable.Rows[Index], strFieldName);
                            break;
                        case "no":
                            this.RefNo = this.getFieldValue(detailTable.Rows[Index], strFieldName);
                            break;
                        case "id":
                            // The id is wrapped in LeftMark and RightMark. Both default to null,
                            // which string concatenation treats as empty.
                            this.RefID = leftMark + this.getFieldValue(detailTable.Rows[Index], strFieldName) + rightMark;
                            break;
                    }
                }
            }

            XmlElement eleField;
            foreach (DataColumn dcColumn in detailTable.Columns)
            {
                eleField = this.templateDocument.CreateElement(dcColumn.ColumnName);
                eleField.InnerText = detailTable.Rows[Index][dcColumn.ColumnName].ToString();
                this.templateDocument.DocumentElement.AppendChild(eleField);
            }
        }

        /// <summary>
        /// A Value naming one column returns that column's text. A comma list joins the columns
        /// that exist with " - ", e.g. "code,name" gives "001 - Apple". A missing single column is
        /// logged and returns an empty string.
        /// </summary>
        private string getFieldValue(DataRow drData, string strFieldName)
        {
            try
            {
                string strRetValue = string.Empty;

                string[] arrFieldNames = strFieldName.Split(new string[] { REF_FILE_SPLITE },
                        StringSplitOptions.RemoveEmptyEntries);

                if (arrFieldNames.Length == 1)
                {
                    strRetValue = Tools.GetStringColumnValue(drData[strFieldName]);
                }
                else
                {
                    foreach (string field in arrFieldNames)
                    {
                        if (drData.Table.Columns.Contains(field))
                        {
                            if (string.IsNullOrEmpty(strRetValue))
                            {
                                strRetValue = Tools.GetStringColumnValue(drData[field]);
                            }
                            else
                            {
                                strRetValue += UFormSelect.DISPLAY_SPLITE
                                    + Tools.GetStringColumnValue(drData[field]);
                            }
                        }
                    }
                }
                return strRetValue;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(string.Format("UFIDA.Retail.Components.UFormSelect.getFieldValue: {0}", ex.Message));
                return string.Empty;
            }
        }

        /// <summary>
        /// Differs from getFieldValue only for comma lists. There, fields whose Grid/Field entry is
        /// missing, marked Hidden, or reported hidden by UltraGridQuery are skipped.
        /// </summary>
        private string getFieldValueSpecial(DataRow drData, string strFieldName)
        {
            try
            {
                string strRetValue = string.Empty;

                string[] arrFieldNames = strFieldName.Split(new string[] { REF_FILE_SPLITE },
                        StringSplitOptions.RemoveEmptyEntries);

                if (arrFieldNames.Length == 1)
                {
                    strRetValue = Tools.GetStringColumnValue(drData[strFieldName]);
                }
                else
                {
                    // The template is re-read from disk so that the Hidden attributes come from
                    // the file, not from templateDocument.
                    XmlDocument document = new XmlDocument();
                    string templateFile = SysPara.GetSysPara("DataPath") + "\\xml\\Refer\\" + this.TemplateID + ".xml";
                    document = Tools.LoadXml(templateFile, true);
                    foreach (string field in arrFieldNames)
                    {
                        if (drData.Table.Columns.Contains(field))
                        {
                            // The field name is inserted into an XPath lookup of the Grid field by
                            // MappingName.
                            XmlElement element = (XmlElement)document.DocumentElement.SelectSingleNode(string.Format("Grid/Field[@MappingName='{0}']", field));
                            //若字段由权限控制隐藏,也不再显示
                            if (element != null && !Tools.GetBoolAttribute(element, "Hidden") && (new UltraGridQuery().IsFieldHidden(element) == false))
                            {
                                if (string.IsNullOrEmpty(strRetValue))
                                {
                                    strRetValue = Tools.GetStringColumnValue(drData[field]);
                                }
                                else
                                {
                                    strRetValue += UFormSelect.DISPLAY_SPLITE
                                        + Tools.GetStringColumnValue(drData[field]);
                                }
                            }
                        }
                    }
                }
                return strRetValue;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(string.Format("UFIDA.Retail.Components.UFormSelect.getFieldValueSpecial: {0}", ex.Message));
                return string.Empty;
            }
        }

        /// <summary>
        /// 填充面板界面
        /// </summary>
        private void FillMainPanel()
        {
            // Rebuilds the whole panel: filter bar, then the screen page's record buttons with
            // Previous/Next in the first and last cells. It fetches more database blocks whenever
            // the next row index runs past the rows loaded so far.
            this.MainPanel.SuspendLayout();
            this.MainPanel.Controls.Clear();

            bool showPreButton = true;
            bool showNextButton = true;

            int StartIndex = -1;
            int EndIndex = -1;

            // The first page covers rows 0..RefElePageSize-2, with the last cell reserved for
            // Next. When there is only one page, there are no paging buttons and the range runs to
            // TotalRecord-1.
            if (_RefElePageNumber == 1)
            {
                StartIndex = 0;
                EndIndex = RefElePageSize - 1;

                if (_RefEleTotalPage == 1)
                {
                    showPreButton = false;
                    showNextButton = false;
                    EndIndex = TotalRecord - 1;
                }
                else
                {
                    showPreButton = false;
                    showNextButton = true;
                }
            }
            else if (_RefElePageNumber == _RefEleTotalPage)
            {
                // Page n starts after the first page's RefElePageSize-1 rows plus (n-2) middle
                // pages of RefElePageSize-2 rows, e.g. with 18 cells page 3 starts at 17+16 = 33.
                // The last page runs to the final record.
                StartIndex = RefElePageSize - 1 + (_RefElePageNumber - 2) * (RefElePageSize - 2);
                EndIndex = TotalRecord - 1;

                showPreButton = true;
                showNextButton = false;
            }
            else
            {
                // A middle page ends RefElePageSize-2 rows later. Page 2 with 18 cells covers rows
                // 17..33, and the loop stops at its Next cell before row 33 is used.
                StartIndex = RefElePageSize - 1 + (_RefElePageNumber - 2) * (RefElePageSize - 2);
                EndIndex = StartIndex + RefElePageSize - 2;

                showPreButton = true;
                showNextButton = true;
            }

            string refID = "";
            string refNO = "";
            string refName = "";
            string toolTips = "";

            // AssignValue maps the roles name, no, id and tooltips to column names. Only the name
            // becomes button text, the id drives preselection, and tooltips lists the fields shown
            // on hover.
            XmlElement eleAssignValue = (XmlElement)this.templateDocument.DocumentElement.SelectSingleNode("AssignValue");

            if (eleAssignValue != null)
            {
                string strReference;
                foreach (XmlElement ele in eleAssignValue.ChildNodes)
                {
                    strReference = ele.GetAttribute("Value").ToString();
                    switch (ele.GetAttribute("Type").ToLower())
                    {
                        case "name":
                            refName = strReference;
                            break;
                        case "no":
                            refNO = strReference;
                            break;
                        case "id":
                            refID = strReference;
                            break;
                        case "tooltips":
                            toolTips = strReference;
                            break;
                    }

                    // A non-empty "showno" entry overrides the "no" column.
                    if (ele.GetAttribute("Type").ToLower() == "showno")//在不Grid前提下，不匹配参照模板参照会因为编码没有配置而导致报错
                    {
                        if (strReference != "")
                        {
                            refNO = strReference;
                        }
                    }

                }
            }

            // A number column identical to the name column is dropped.
            if (refNO == refName)
            {
                refNO = "";
            }

            int tmpX = 0;
            int tmpY = 0;

            #region 添加返回按钮

            // The filter bar is laid out from the right: Clear at the right margin, Search 4 px to
            // its left, the text box filling what remains, and the caption at the left margin.
            if (ShowFilterCondition)
            {
                this.AcceptButton = this.btnFilter;
                int iBtnWidth = btnFilter.BackgroundImage.Width;
                int iBtnHeight = btnFilter.BackgroundImage.Height;

                Size szTemp = lblCaption.CreateGraphics().MeasureString(lblCaption.Text, lblCaption.Font).ToSize();
                lblCaption.Width = szTemp.Width + 1;

                // Vertically centres the caption on the button height, e.g. a 30 px button and 16
                // px text give an offset of 8.
                int iCalcFontHeight = (iBtnHeight - szTemp.Height) / 2 + 1;

                lblCaption.Location = new Point(_RefFilterLocation.X, _RefFilterLocation.Y + iCalcFontHeight);
                tmpX = MainPanel.Width - iBtnWidth - _RefFilterLocation.X;
                tmpY = this.RefFilterLocation.Y;
                btnClear.Location = new Point(tmpX, tmpY);

                tmpX = tmpX - 4 - iBtnWidth;
                btnFilter.Location = new Point(tmpX, tmpY);

                txtFilter.Width = tmpX - 4 - lblCaption.Width - _RefFilterLocation.X - 2;
                txtFilter.Height = iBtnHeight;

                tmpX = tmpX - 4 - txtFilter.Width;
                txtFilter.Location = new Point(tmpX, tmpY);

                MainPanel.Controls.Add(lblCaption);
                MainPanel.Controls.Add(txtFilter);
                MainPanel.Controls.Add(btnFilter);
                MainPanel.Controls.Add(btnClear);
            }

            #endregion

            // With no records only the filter bar stays. The early return must still resume
            // layout.
            if (this.TotalRecord == 0)
            {
                this.MainPanel.ResumeLayout(false);
                return;
            }

            // 添加页
            int tmpPageIndex = 0, tmpColIndex = 0;

            int iDataSourceIndex = StartIndex;

            UFIDA.Retail.Components.UButton tmpRefEle;

            DataTable table = this.dsDataSource.Tables[ApplicationConstraints.DetailTableName];

            // The loop walks the cells row by row and stops early when the page's last record is
            // placed.
            for (int iCount = 1; iCount <= RefElePageSize; iCount++)
            {
                // Maps the one-based cell number to a row and column. With 6 columns, cell 6 is
                // row 1 column 6 and cell 7 is row 2 column 1.
                if (iCount % _RefEleCols == 0)
                {
                    tmpPageIndex = iCount / _RefEleCols;
                    tmpColIndex = _RefEleCols;
                }
                else
                {
                    tmpPageIndex = iCount / _RefEleCols + 1;
                    tmpColIndex = iCount % _RefEleCols;
                }

                tmpX = _RefEleStartLocation.X + (_RefEleWidth + _RefEleColPadding) * (tmpColIndex - 1);
                tmpY = _RefEleStartLocation.Y + (_RefEleHeight + _RefEleRowPadding) * (tmpPageIndex - 1);

                // The first cell is Previous on every page except the first, and the last cell is
                // Next when more pages follow. Only record cells advance iDataSourceIndex.
                if (iCount == 1)
                {
                    if (showPreButton)
                    {
                        this.btnPrevious.Location = new Point(tmpX, tmpY);
                        this.MainPanel.Controls.Add(this.btnPrevious);
                    }
                    else
                    {
                        tmpRefEle = GetReferElement(refID, refNO, refName, toolTips, iDataSourceIndex++);
                        tmpRefEle.Location = new Point(tmpX, tmpY);
                        this.MainPanel.Controls.Add(tmpRefEle);
                    }
                }
                else if (iCount == RefElePageSize)
                {
                    if (showNextButton)
                    {
                        this.btnNext.Location = new Point(tmpX, tmpY);
                        this.MainPanel.Controls.Add(this.btnNext);
                    }
                    else
                    {
                        tmpRefEle = GetReferElement(refID, refNO, refName, toolTips, iDataSourceIndex++);
                        tmpRefEle.Location = new Point(tmpX, tmpY);
                        this.MainPanel.Controls.Add(tmpRefEle);
                    }
                }
                else
                {
                    tmpRefEle = GetReferElement(refID, refNO, refName, toolTips, iDataSourceIndex++);
                    tmpRefEle.Location = new Point(tmpX, tmpY);
                    this.MainPanel.Controls.Add(tmpRefEle);
                }

                // Stops once the page's last row is placed, so a short last page leaves its
                // remaining cells empty.
                if (iDataSourceIndex > EndIndex)
                {
                    break;
                }

                // When the next row has not been loaded, the following database block is fetched
                // before the next cell is drawn. A failed fetch shows the error and leaves the
                // page partly drawn.
                if (iDataSourceIndex >= table.Rows.Count)
                {
                    object errMessage = this.CallDataAccess(txtFilter.Text, this.PageSize, ++this.PageNumber);

                    if (errMessage != null)
                    {
                        this.MainPanel.ResumeLayout(false);
                        RetailMessageBox.ShowError(errMessage.ToString());
                        return;
                    }
                }
            }
            this.MainPanel.ResumeLayout(false);
        }

        #endregion

        #region 工具函数

        /// <summary>
        /// 从数据行对象中取得指定列的值
        /// </summary>
        /// <param name="dr">选择的结果集</param>
        /// <param name="columnName">值的逗号分割的组合</param>
        /// <returns></returns>
        private string GetColumnValue(DataRow dr, string columnName)
        {
            // Without a separator, multiple columns are concatenated directly, e.g. "code,name"
            // gives "001Apple".
            return this.GetColumnValue(dr, columnName, "");
        }

        private string GetColumnValue(DataRow dr, string columnName, string separateCode)
        {
            // An empty column list, as when AssignValue has no entry for a role, yields an empty
            // string without touching the row.
            if (columnName == "")
            {
                return "";
            }

            string columnValue = "";
            // Each listed column must exist in the row, otherwise the DataRow indexer throws. The
            // trailing separator is removed afterwards, e.g. "001/Apple/" becomes "001/Apple".
            string[] oRe = columnName.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string s in oRe)
            {
                columnValue += dr[s].ToString() + separateCode;
            }

            if (columnValue.Length > 0 && separateCode.Length > 0)
            {
                columnValue = columnValue.Substring(0, columnValue.Length - separateCode.Length);
            }
            return columnValue;
        }

        /// <summary>
        /// Returns the attribute from the node itself when present, otherwise the same attribute on
        /// its child element nodeName, otherwise an empty string. A null node also gives an empty
        /// string.
        /// </summary>
        private string GetXmlAttributeValue(XmlNode xNode, string nodeName, string attributeName)
        {
            if (xNode == null)
            {
                return "";
            }
            if (xNode.Attributes == null || xNode.Attributes[attributeName] == null)
            {
                XmlNode oNode = xNode.SelectSingleNode("./" + nodeName);
                if (oNode == null)
                {
                    return string.Empty;
                }
                if (oNode.Attributes == null || oNode.Attributes[attributeName] == null)
                {
                    return string.Empty;
                }
                return oNode.Attributes[attributeName].Value;
            }
            else
            {
                return xNode.Attributes[attributeName].Value;
            }
        }
        /// <summary>
        /// 外观的指定位置创建一个控件
        /// </summary>
        /// <param name="referID"></param>
        /// <param name="referNO"></param>
        /// <param name="referName"></param>
        /// <param name="toolTips"></param>
        /// <param name="dataRowIndex"></param>
        /// <returns></returns>
        private UButton GetReferElement(string referID, string referNO, string referName, string toolTips, int dataRowIndex)
        {
            // Creates the button for one loaded row. The role parameters arrive as column names
            // and are replaced by that row's values.
            DataTable detailTable = this.dsDataSource.Tables[ApplicationConstraints.DetailTableName];
            referID = this.GetColumnValue(detailTable.Rows[dataRowIndex], referID);
            referNO = this.GetColumnValue(detailTable.Rows[dataRowIndex], referNO);
            referName = this.GetColumnValue(detailTable.Rows[dataRowIndex], referName);

            UButton retButton = new UButton();
            retButton.Font = new System.Drawing.Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
            retButton.TitleFont = new System.Drawing.Font("宋体", 9.0f, FontStyle.Bold, GraphicsUnit.Point);

            retButton.ForeColor = Color.FromArgb(87, 86, 86);
            retButton.HightLightFont = retButton.Font;
            retButton.BackColor = Color.FromArgb(230, 244, 255);
            retButton.HightLightBackColor = Color.FromArgb(255, 255, 255);
            retButton.BorderSize = 1f;
            retButton.BorderColor = Color.FromArgb(126, 159, 203);
            retButton.HightLightBorderColor = Color.FromArgb(255, 144, 0);

            retButton.Width = this._RefEleWidth;
            retButton.Height = this._RefEleHeight;

            // GroupName is set only in single-select mode, so multi-select buttons toggle
            // independently of each other.
            if (!this.MultiSelect)
            {
                retButton.GroupName = "1";
            }
            retButton.TextWrap = false;

            retButton.Text = referName;
            // The Tag holds the row index that the click handlers add to selectedRowIndexs.
            retButton.Tag = dataRowIndex;
            retButton.IsRoundCorner = true;
            StringBuilder sbToolTips = new StringBuilder();
            if (toolTips != "")
            {
                // Each tooltip field becomes one line "Caption:value". Caption and Format come
                // from the matching Grid/Field in the template, falling back to the raw field name
                // and text.
                string[] arrToolTipsFields = toolTips.Split(new char[] { ',' });

                for (int iColumn = 0; iColumn < arrToolTipsFields.Length; iColumn++)
                {
                    string tmpValue = this.GetColumnValue(detailTable.Rows[dataRowIndex], arrToolTipsFields[iColumn]);
                    string strFormat = string.Empty;
                    string strFieldCaption = arrToolTipsFields[iColumn];

                    XmlNode element = this.templateDocument.DocumentElement.SelectSingleNode("./Grid/Field[@MappingName='"
                        + arrToolTipsFields[iColumn] + "']");
                    if (element != null)
                    {
                        strFormat = ((XmlElement)element).GetAttribute("Format");
                        strFieldCaption = ((XmlElement)element).GetAttribute("Caption");
                    }

                    // Format D and T are parsed as dates, Q, M and P as doubles, and V as decimal,
                    // each then formatted with Tools.GetFormatText. Values that fail to parse are
                    // shown as their raw text.
                    switch (strFormat)
                    {
                        case "D":
                        case "T":
                            DateTime dtTemp = DateTime.Now;
                            if (DateTime.TryParse(tmpValue, out dtTemp))
                            {
                                sbToolTips.AppendLine(string.Format("{0}:{1}", strFieldCaption
                                    , dtTemp.ToString(Tools.GetFormatText(strFormat))));
                            }
                            else
                            {
                                sbToolTips.AppendLine(string.Format("{0}:{1}", strFieldCaption
                                    , tmpValue));
                            }
                            break;
                        case "Q":
                        case "M":
                        case "P":
                            double doubleTemp = 0.0;
                            if (double.TryParse(tmpValue, out doubleTemp))
                            {
                                sbToolTips.AppendLine(string.Format("{0}:{1}", strFieldCaption
                                    , doubleTemp.ToString(Tools.GetFormatText(strFormat))));
                            }
                            else
                            {
                                sbToolTips.AppendLine(string.Format("{0}:{1}", strFieldCaption
                                    , tmpValue));
                            }
                            break;
                        case "V":
                            decimal decTemp = new decimal();
                            if (decimal.TryParse(tmpValue, out decTemp))
                            {
                                sbToolTips.AppendLine(string.Format("{0}:{1}", strFieldCaption
                                    , decTemp.ToString(Tools.GetFormatText(strFormat))));
                            }
                            else
                            {
                                sbToolTips.AppendLine(string.Format("{0}:{1}", strFieldCaption
                                    , tmpValue));
                            }
                            break;
                        default:
                            sbToolTips.AppendLine(string.Format("{0}:{1}", strFieldCaption
                                , tmpValue));
                            break;
                    }
                }

                retButton.ToolTips = sbToolTips.ToString();
            }

            // Preselection is a substring test on RefID text, so a row is marked when its id
            // occurs anywhere in RefID, for example in the comma list after a multi select.
            if (RefID.Contains(referID) && !selectedRowIndexs.Contains(dataRowIndex))
            {
                selectedRowIndexs.Add(dataRowIndex);
            }

            if (selectedRowIndexs.Contains(dataRowIndex))
            {
                retButton.IsHightLight = true;
            }

            // Clicking makes Enter mean OK. Multi select toggles this row in and out of the
            // selection, while single select replaces the whole selection with this row.
            retButton.Click += delegate(object sender, EventArgs e)
            {
                this.AcceptButton = this.btnOK;
                int index = (int)retButton.Tag;
                if (this.MultiSelect)
                {
                    retButton.IsHightLight = !retButton.IsHightLight;
                    if (retButton.IsHightLight)
                    {
                        if (!selectedRowIndexs.Contains(index))
                        {
                            selectedRowIndexs.Add(index);
                        }
                    }
                    else
                    {
                        if (selectedRowIndexs.Contains(index))
                        {
                            selectedRowIndexs.Remove(index);
                        }
                    }
                }
                else
                {
                    retButton.IsHightLight = true;
                    selectedRowIndexs.Clear();
                    selectedRowIndexs.Add(index);
                }

                if (toolTips != "")
                {
                    (retButton as UButton).ToolTips = "";
                    (retButton as UButton).ToolTips = sbToolTips.ToString();
                }
            };
            // In single select, a double click selects the row and confirms at once through the OK
            // button's handler.
            retButton.DoubleClick += delegate(object sender, EventArgs e)
            {
                if (!this.MultiSelect)
                {
                    selectedRowIndexs.Clear();
                    selectedRowIndexs.Add((int)retButton.Tag);
                    btnOK.PerformClick();
                }
            };

            return retButton;
        }

        #endregion

        #region 语言

        private void CustomApplyUIText()
        {
        }

        private void ApplyUIText()
        {
            // Sets a default title. LoadTemplate later replaces it with the template's Caption.
            this.Text = UFIDA_Retail_Components.RES_STR_CONTROL_UFormSelect_Text;

        }
        #endregion

        /// <summary>
        /// Wires OK/Cancel to the handlers above, starts with OK as the Enter button and Cancel as
        /// Escape, centres the form on its parent at 600x360, and hooks Shown and FormClosed for
        /// keyboard handling.
        /// </summary>
        private void InitializeComponent()
        {
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(313, 16);
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // UFormSelect
            // 
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(600, 360);
            this.Name = "UFormSelect";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "UFormSelect";
            this.Shown += new System.EventHandler(this.UFormSelect_Shown);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.UFormSelect_FormClosed);
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Disposes the components container when one exists, then lets the base form release its
        /// own resources.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
