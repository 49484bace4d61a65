/*
 * Builds a Windows Forms screen at run time from an XML template. The constructor reads the root
 * element for the caption, key names, icon, template id and data-source link, and pushes the key
 * names into the host form by reflection; a BuildForm overload then lays out a main, detail or
 * report form. Each layout path creates controls by reflection from an assembly id and a control
 * type id, applies the node's child elements as properties, events, positions and conditions, adds
 * the control to the form and registers it in the form's OwnValueControls collection. Layout state
 * such as toolContainter, containerPanel, Grid, listGrid, maxRow, maxCol and iControlWidth is
 * shared between methods, and InitListGrid moves the toolbar that InitToolbars built earlier in
 * BuildMainForm. Template events are routed to AllControlEventHandler and on to HandleEvent, while
 * the list grid's paging events rerun the host form's ExecuteQuery.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;

using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Interfaces;
using System.Reflection;

using Infragistics.Win.UltraWinGrid;
using System.IO;
using UFIDA.Retail.RetailPrint;
using Infragistics.Win;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// Init 的摘要说明。
    /// </summary>
    public class Init
    {
        private float ratio = 1;

        /// <summary>
        /// Pixel metrics for the absolute layout in SetContionPosition, SetToolbarPosition,
        /// InitTree and InitListView, where top = ToolBarHeight + ToolBarTop +
        /// (row-1)*ControlHeight + LineHeight. With the defaults, row 2 sits at 32+3+24+5 = 64.
        /// </summary>
        private int iToolBarTop = 3;
        /// <summary>
        /// Vertical margin per row in the flow-panel height formulas. The detail form counts it
        /// twice per row; the main form counts it once per row plus once overall.
        /// </summary>
        private const int controlMargin = 5;
        private int iToolBarWidth = 60;
        private int iToolBarHeight = 32;//工具栏（菜单）的高度
        /// <summary>
        /// Height given to each toolbar button by InitToolbarChildControl. It is kept apart from
        /// iToolBarHeight, which sizes the report toolbar panel and enters the absolute-layout
        /// offsets.
        /// </summary>
        private int iButtonHeight = 26;//工具栏（菜单）的高度
        private int iToolBarSpace = 10;
        private int iLineHeight = 5;
        private int iControlHeight = 24;
        private int iControlLeft = 10;
        private int iControlSpace = 10;

        /// <summary>
        /// Margin put around each value control in the flow panels; SetControlSize adds its left
        /// and right parts between spanned columns.
        /// </summary>
        private int valueControlPadding = 5;
        /// <summary>
        /// Column counts that GetRowCount and SetControlSize wrap at: three on the main form panel,
        /// two on the detail form panel.
        /// </summary>
        private int mainControlPanelColumnCount = 3;
        private int detailControlPanelColumnCount = 2;
        /// <summary>
        /// Height of the bottom button strip on the detail form; InitDetailForm also uses it when
        /// fitting the form height to the rows.
        /// </summary>
        private int toolBarPanelHeight = 50;
        /// <summary>
        /// Row-based height of the main control panel, saved by InitControlsForMainForm.
        /// containerPanel_Paint grows the panel from this base rather than from its current height,
        /// so repaints do not keep adding to it.
        /// </summary>
        private int fixContainerPanelHeight = 50;
        private string mainTableName = string.Empty;
        private string primaryKeyName = string.Empty;
        /// <summary>
        /// Message drawn in red under the main control panel by containerPanel_Paint; while it is
        /// empty, no banner is drawn.
        /// </summary>
        private string strErrorDesc = string.Empty;


        public Form sourceForm;//源窗口
        public XmlDocument dom; //外部document
        /// <summary>
        /// High-water marks of row and column, raised by the InitControl overloads. InitControls
        /// and InitDetailFormOld reset maxRow to 0 and InitListGrid sets it to 1, while maxCol is
        /// only ever raised.
        /// </summary>
        public int maxRow;				// 最大行数
        public int maxCol;				// 最大列数

        //ContainerPanel为所有控件的容器对象
        private FlowLayoutPanel containerPanel;
        private XmlElement Root;//总节点
        private FlowLayoutPanel toolContainter;
        private System.Windows.Forms.Form oMain;
        private System.Windows.Forms.Form oMainForm;
        private frmDetail oDetailForm;
        /// <summary>
        /// Set by InitDetailGrid; DGrid casts it to ExUltraGrid, so it must hold that type when
        /// DGrid is read.
        /// </summary>
        private Control Grid;     //  数据网格，如果需要使用的初始化后修改，在调用Init类时就用父Form创建的ExtendControl来初始化
        private Control Tree;
        /// <summary>
        /// Set by InitListGrid, exposed by ListGrid and read back in PageSizeChanged to get the new
        /// page size.
        /// </summary>
        private Control listGrid;
        /// <summary>
        /// The form kind last passed to BuildForm: "Main" and "Detail" are matched exactly, and the
        /// report kind is matched case-insensitively.
        /// </summary>
        private string sFormName;
        private string sTemplateID;
        /// <summary>
        /// Column width shared by ControlWidth, MainControlWidth and GetControlWidth; while it is
        /// 0, the next ControlWidth read derives it from the form width.
        /// </summary>
        private System.Int32 iControlWidth = 0;
        private bool bHasStatControl = false;
        /// <summary>
        /// While false, InitDetailGrid gives focus to the grid and selects it after building it.
        /// </summary>
        private bool bHasInputControl = false;
        private string sOps = "add";
        private string mDataSource = string.Empty;
        private string m_PrintColumnWidth;

        #region 控件的位置

        /// <summary>
        /// 控件的布局器
        /// </summary>
        public FlowLayoutPanel ContainerPanel
        {
            get { return containerPanel; }
            set { containerPanel = value; }
        }
        /// <summary>
        /// 获取或设置auto条件提示
        /// </summary>
        public string ErrorDesc
        {
            get { return strErrorDesc; }
            set { strErrorDesc = value; }
        }

        public int ButtonHeight
        {
            get { return iButtonHeight; }
            set { iButtonHeight = value; }
        }
        public int ToolBarHeight
        {
            get { return iToolBarHeight; }
            set { iToolBarHeight = value; }
        }
        public int ToolBarWidth
        {
            get { return iToolBarWidth; }
            set { iToolBarWidth = value; }
        }
        public int ToolBarTop
        {
            get { return iToolBarTop; }
            set { iToolBarTop = value; }
        }

        public int ToolBarSpace
        {
            get { return iToolBarSpace; }
            set { iToolBarSpace = value; }
        }
        /// <summary>
        /// Derives the width lazily as one third of the form width less 20 pixels: a 620-pixel form
        /// gives (620-20)/3 = 200. Once any path has set the cache to a non-zero value, that value
        /// is returned even after the form is resized.
        /// </summary>
        public int ControlWidth
        {
            get
            {
                if (iControlWidth == 0)
                {
                    iControlWidth = (sourceForm.Width - 20) / 3;
                }
                return iControlWidth;
            }
            set { iControlWidth = value; }
        }
        /// <summary>
        /// 控件的宽度
        /// </summary>
        public int MainControlWidth
        {
            // Recomputes on every read from the container panel rather than the form: a 650-pixel
            // panel gives (650-50)/3 = 200. The result also overwrites the cache that ControlWidth
            // returns.
            get
            {
                iControlWidth = (containerPanel.Width - 50) / 3;
                return iControlWidth;
            }
            set { iControlWidth = value; }
        }
        public int ControlHeight
        {
            get { return iControlHeight; }
            set { iControlHeight = value; }
        }
        public int ControlLeft
        {
            get { return iControlLeft; }
            set { iControlLeft = value; }
        }
        public int ControlSpace
        {
            get { return iControlSpace; }
            set { iControlSpace = value; }
        }

        public int LineHeight
        {
            get { return iLineHeight; }
            set { iLineHeight = value; }
        }
        #endregion
        /// <summary>
        ///  得到DataGrid控件引用 
        /// </summary>
        public ExUltraGrid DGrid
        {
            get
            {
                // Null when no detail grid has been built; otherwise a hard cast to ExUltraGrid.
                if (Grid == null)
                    return null;
                else
                    return (ExUltraGrid)Grid;
            }

        }

        /// <summary>
        /// Reads the host form's MainPrimaryKey property through HandleEvent.GetPropertyInfo. Any
        /// exception, including a null value whose ToString fails, is swallowed and yields an empty
        /// string. When the form declares the property, the constructor set it from the template.
        /// </summary>
        public string MainPrimaryKey
        {
            get
            {
                string mainPrimaryKey = string.Empty;
                try
                {
                    HandleEvent h = new HandleEvent(this);
                    PropertyInfo pInfo = h.GetPropertyInfo(this.MainForm, "MainPrimaryKey");
                    if (pInfo != null)
                    {
                        mainPrimaryKey = pInfo.GetValue(this.MainForm, null).ToString();
                    }

                }
                catch
                {
                }
                return mainPrimaryKey;
            }


        }

        /// <summary>
        /// Same reflective read as MainPrimaryKey, for the form's MainTableName property; an empty
        /// string is returned when the property is missing or reading it throws.
        /// </summary>
        public string MainTableName
        {
            get
            {
                string mainTableName = string.Empty;
                try
                {
                    HandleEvent h = new HandleEvent(this);
                    PropertyInfo pInfo = h.GetPropertyInfo(this.MainForm, "MainTableName");
                    if (pInfo != null)
                    {
                        mainTableName = pInfo.GetValue(this.MainForm, null).ToString();
                    }

                }
                catch
                {
                }
                return mainTableName;

            }

        }



        /// <summary>
        ///  主窗口的引用
        /// </summary>
        public Form MainForm
        {
            // Starts as the same form as sourceForm. FindControl, MainPrimaryKey, MainTableName,
            // the MAP handling in InitControlParam and the paging handlers read this reference,
            // while the layout methods add controls to sourceForm.
            get { return oMainForm; }
            set { oMainForm = value; }
        }

        /// <summary>
        ///  细单窗口的引用
        /// </summary>
        public frmDetail DetailForm
        {
            get { return oDetailForm; }
            set { oDetailForm = value; }
        }

        public string PrintColumnWidth
        {
            get { return m_PrintColumnWidth; }
            set { m_PrintColumnWidth = value; }
        }
        /// <summary>
        ///  得到TreeView控件引用 
        /// </summary>
        public TreeView ExTree
        {
            get
            {
                if (Tree == null)
                    return null;
                else
                    return (TreeView)Tree;
            }

        }
        /// <summary>
        /// 获取或设置当前模版的模版号
        /// </summary>
        public string TemplateID
        {
            get { return sTemplateID; }
            set { sTemplateID = value; }
        }
        public string DataSource
        {
            get { return mDataSource; }
            set { mDataSource = value; }
        }
        /// <summary>
        /// 得到listGrid控制 
        /// </summary>
        public Control ListGrid
        {
            get { return listGrid; }
        }

        /// <summary>
        /// 获取或设置当前模版类型
        /// </summary>
        public string Ops
        {
            get { return sOps; }
            set { sOps = value; }
        }
        /// <summary>
        /// 当前是否有统计款定制控件
        /// </summary>
        public bool HasStatControl
        {
            get { return bHasStatControl; }
            set { bHasStatControl = value; }
        }

        #region 构造函数
        /// <summary>
        /// 构造函数
        /// </summary>
        public Init(Form MainWindow, Form parentForm, XmlDocument XmlDoc)
        {
            // MainWindow is stored but not used by the layout paths; parentForm becomes both
            // MainForm and sourceForm, the form that every layout method fills.
            oMain = MainWindow;
            oMainForm = parentForm;
            sourceForm = parentForm;
            dom = XmlDoc;

            Root = dom.DocumentElement;
            //获取数据库中系统标题
            string programTitle = (SysPara.GetSysPara("系统标题")).ToString();
            // A non-empty system title parameter is wrapped in brackets and followed by "--" ahead
            // of the template Caption; an empty one leaves only the caption.
            if (programTitle != "")
            {
                programTitle = "【" + programTitle + "】--";
            }
            sourceForm.Text = programTitle + Root.GetAttribute("Caption");
            primaryKeyName = Tools.GetStringAttribute(Root, "PrimaryControl");
            // GetProperty first checks that the form type declares PrimaryControlName; only then
            // does InvokeMember set it, so forms without the property are accepted instead of
            // making InvokeMember throw. The two key properties below follow the same pattern.
            if (sourceForm.GetType().GetProperty("PrimaryControlName") != null)
            {
                sourceForm.GetType().InvokeMember("PrimaryControlName", System.Reflection.BindingFlags.SetProperty, null, sourceForm, new object[] { primaryKeyName });
            }
            string mainPrimaryKey = Tools.GetStringAttribute(Root, "MainPrimaryKey");
            if (sourceForm.GetType().GetProperty("MainPrimaryKey") != null)
            {
                sourceForm.GetType().InvokeMember("MainPrimaryKey", System.Reflection.BindingFlags.SetProperty, null, sourceForm, new object[] { mainPrimaryKey });
            }
            string detailPrimaryKey = Tools.GetStringAttribute(Root, "DetailPrimaryKey");
            if (sourceForm.GetType().GetProperty("DetailPrimaryKey") != null)
            {
                sourceForm.GetType().InvokeMember("DetailPrimaryKey", System.Reflection.BindingFlags.SetProperty, null, sourceForm, new object[] { detailPrimaryKey });
            }

            // The Icon attribute names an .ico file in the application's image directory; a
            // missing attribute or file leaves the form icon unchanged.
            SetFormIcon(Root.GetAttribute("Icon"), ref sourceForm);

            // TemplateID and DataSourceLink are only stored here; callers read them back through
            // the TemplateID and DataSource properties.
            sTemplateID = dom.DocumentElement.GetAttribute("TemplateID");

            mDataSource = Tools.GetStringAttribute(dom.DocumentElement, "DataSourceLink");
        }
        #endregion

        private void InitLstWhere()
        {

            ListBox o = null;
            // A missing control gives null and a NullReferenceException on .ListBox; a control of
            // another type gives an InvalidCastException. Both are caught and leave o null, so the
            // method then does nothing.
            try
            {
                o = ((Components.ExListBox)FindControl("lblWhere")).ListBox;
            }
            catch
            {
                o = null;
            }
            if (o != null)
            {
                o.ForeColor = Color.FromArgb(153, 153, 153);
                Graphics g = o.CreateGraphics();
                o.BeginUpdate();
                string S = UFIDA_Retail_Components.RES_STR_INFO_0382;
                int maxWidth = 0;
                // The column width is the measured width of the placeholder text plus 10 pixels,
                // so the multi-column list shows the entry in a single column.
                int temp = Convert.ToInt32(g.MeasureString(S, o.Font).Width) + 10;
                maxWidth = temp >= maxWidth ? temp : maxWidth;
                o.ColumnWidth = maxWidth;
                // Contains keeps a repeated BuildForm call from adding the placeholder a second
                // time.
                if (!o.Items.Contains(S))
                    o.Items.Add(S);
                o.EndUpdate();
            }

        }

        private System.Windows.Forms.Control FindControl(string ControlName)
        {
            // Only the form's top-level controls are searched, not nested ones; the first exact
            // Name match wins, and null is returned when there is no form or no match.
            if (MainForm != null)
            {
                foreach (System.Windows.Forms.Control  c in MainForm.Controls)
                {
                    if (c.Name == ControlName)
                    {
                        return c;
                    }

                }
            }
            return null;
        }
        /// <summary>
        /// 设置当前窗口的图标
        /// </summary>
        /// <param name="IconName">图标名称</param>
        /// <param name="ofrm">要设置的窗口</param>
        private void SetFormIcon(string IconName, ref System.Windows.Forms.Form ofrm)
        {
            string path;

            // Returns without change for a null or empty name or a null form; otherwise the icon
            // is loaded from the path that GetIconFilePath builds, provided the file exists.
            if (IconName == null || IconName.Length <= 0 || ofrm == null)
            {
                return;
            }
            path = GetIconFilePath(IconName);

            if (!File.Exists(path))
            {
                return;
            }
            ofrm.Icon = new Icon(path);
        }


        /// <summary>
        /// 创建主窗体布局
        /// </summary>
        public void BuildForm(string FormName, string strNodeName, XmlDocument XmlDoc)
        {
            // This overload builds the detail form from the element that strNodeName selects in a
            // separate XmlDocument, while Main and Report still use the constructor's Root. An
            // unknown kind shows a warning and still runs InitLstWhere.
            sFormName = FormName;
            if (sFormName == "Main")
            {
                BuildMainForm(Root);
            }
            else if (sFormName == "Detail")
            {
                BuildDetailForm(XmlDoc, strNodeName);
            }
            else if (sFormName.ToUpper().Equals("REPORT"))
            {
                BuildReportForm(Root);
            }
            else
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_Components.RES_STR_INFO_0148);
            }

            //设置where框中为空
            InitLstWhere();
        }

        /// <summary>
        /// 创建主窗体布局
        /// </summary>
        public void BuildForm(string FormName)
        {
            // Detail here uses the first DetailControl child of Root and sets the form's Tag to
            // "Detail"; no other overload sets that tag.
            sFormName = FormName;
            if (sFormName == "Main")
            {
                BuildMainForm(Root);
            }
            else if (sFormName == "Detail")
            {
                sourceForm.Tag = "Detail";
                BuildDetailForm(Root);
            }
            else if (sFormName.ToUpper().Equals("REPORT"))
            {
                BuildReportForm(Root);
            }
            else
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_Components.RES_STR_INFO_0148);
            }

            //设置where框中为空
            InitLstWhere();
        }

        /// <summary>
        /// 创建主窗体布局
        /// </summary>
        public void BuildForm(string FormName, string strNodeName)
        {
            // Detail here picks the DetailControl child of Root whose Name attribute equals
            // strNodeName.
            sFormName = FormName;
            if (sFormName == "Main")
            {
                BuildMainForm(Root);
            }
            else if (sFormName == "Detail")
            {
                BuildDetailForm(Root, strNodeName);
            }
            else if (sFormName.ToUpper().Equals("REPORT"))
            {
                BuildReportForm(Root);
            }
            else
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_Components.RES_STR_INFO_0148);
            }

            //设置where框中为空
            InitLstWhere();
        }

        #region 创建控件实例
        /// <summary>
        /// 创建控件实例
        /// </summary>
        /// <param name="AssemblyID">控件所在程序集的名称</param>
        /// <param name="ControlID">控件类型的注册标示</param>
        public Control CreateControlInstance(string AssemblyID, string ControlID)
        {
            // Resolves the assembly id and the control type id through UserAssemblys, then creates
            // the type with its parameterless constructor. Any failure returns null instead of
            // throwing: an unknown id, a null type, a type that is not a Control, or a constructor
            // that throws.
            Control rt = null;
            try
            {
                System.Reflection.Assembly asm = UserAssemblys.GetAssembly(AssemblyID);
                string typeName = UserAssemblys.GetControlType(ControlID);
                Type t = asm.GetType(typeName);
                rt = (Control)System.Activator.CreateInstance(t);
            }
            catch
            {
                rt = null;
            }
            return rt;
        }
        #endregion

        #region 创建细单窗口

        /// <summary>
        /// 创建细单窗口
        /// </summary>
        private void BuildDetailForm(XmlNode e)
        {
            // Looks up the first DetailControl child of Root; without one, the form is left as it
            // is.
            XmlNode xmlNode = (XmlElement)(Root.SelectSingleNode("DetailControl"));
            if (xmlNode != null)
            {
                InitDetailForm((XmlElement)xmlNode);
            }
        }

        /// <summary>
        /// 创建细单窗口
        /// </summary>
        private void BuildDetailForm(XmlNode e, string strNodeName)
        {
            // Selects the DetailControl child whose Name attribute equals strNodeName; with no
            // match, nothing is built.
            XmlNode xmlNode = (XmlElement)(Root.SelectSingleNode("DetailControl[@Name='" + strNodeName + "']"));
            if (xmlNode != null)
            {
                InitDetailForm((XmlElement)xmlNode);
            }
        }

        /// <summary>
        /// 通过XmlDocument创建细单窗口
        /// </summary>
        private void BuildDetailForm(XmlDocument XmlDoc, string strNodeName)
        {
            // strNodeName is evaluated as an XPath relative to the given document's root element,
            // not against Root.
            XmlNode xmlNode = (XmlElement)(XmlDoc.DocumentElement.SelectSingleNode(strNodeName));
            if (xmlNode != null)
            {
                InitDetailForm((XmlElement)xmlNode);
            }
        }

        /// <summary>
        /// 创建条件窗口
        /// </summary>
        private void BuildConditionForm(XmlNode e)
        {
            // Builds the query-condition panel from the ConditionControl child of Root, using the
            // three-column InitControls layout.
            XmlNode curRoot = (XmlElement)(Root.SelectSingleNode("ConditionControl"));
            if (curRoot != null)
            {
                InitControls((XmlElement)curRoot);
            }
        }

        /// <summary>
        /// 创建主窗口布局
        /// </summary>
        /// <param name="e"></param>
        private void BuildMainForm(XmlNode e)
        {
            // Builds in a fixed order: toolbar, main control panel, detail grid, list grid. Each
            // top-docked part is brought to front when added, so each later part docks beneath the
            // earlier ones. Any exception, from this method or from the helpers it calls, is only
            // logged.
            try
            {
                XmlElement curRoot;
                // The indexer returns null for a missing AddOrLookup attribute, so a template
                // without it throws here before anything is built, and the exception lands in the
                // log.
                string addOrLookup = Root.Attributes["AddOrLookup"].Value;

                curRoot = (XmlElement)(Root.SelectSingleNode("ToolBar"));
                if (curRoot != null)
                {
                    InitToolbars(curRoot);
                }
                curRoot = (XmlElement)(Root.SelectSingleNode("MainControl"));
                if (curRoot != null)
                {
                    InitControlsForMainForm(curRoot);
                }
                if (Root.SelectSingleNode("DataGrid") != null)
                {
                    // The template's AddOrLookup value is copied onto the DataGrid element for the
                    // grid's InitGrid to read. The three SetXmlFile steps then may add Band
                    // children to this element before the grid is created, with the serial-number
                    // step first.
                    curRoot = (XmlElement)(Root.SelectSingleNode("DataGrid"));
                    curRoot.SetAttribute("AddOrLookup", addOrLookup);
                    SetXmlFileForSerialNO(e);
                    SetXmlFileForSavingCardNO(e);
                    SetXmlFileForGiftTokenNO(e);
                    InitDetailGrid(curRoot);
                }
                if (Root.SelectSingleNode("ListGrid") != null)
                {
                    curRoot = (XmlElement)(Root.SelectSingleNode("ListGrid"));
                    curRoot.SetAttribute("AddOrLookup", addOrLookup);
                    // SetXmlFileForManyDimension may append Band children to ListGrid before
                    // InitListGrid passes the element to the grid.
                    SetXmlFileForManyDimension(e);
                    InitListGrid(curRoot);
                }
            }
            catch (Exception exp)
            {
                Logger.WriteLine(exp.ToString());
            }
        }

        /// <summary>
        /// 创建报表查询窗口
        /// </summary>
        /// <param name="e"></param>
        private void BuildReportForm(XmlNode e)
        {
            XmlElement curRoot;
            string addOrLookup = "";

            curRoot = (XmlElement)(e.SelectSingleNode("ToolBar"));
            if (curRoot != null)
            {
                // The report form supplies its own ToolBarContainer panel, so its form type must
                // expose that property. Buttons keep their XML order here, because the Position
                // sort is not run.
                toolContainter = sourceForm.GetType().InvokeMember("ToolBarContainer", System.Reflection.BindingFlags.GetProperty, null, sourceForm, null) as FlowLayoutPanel;
                toolContainter.Height = this.ToolBarHeight;
                foreach (XmlElement toolbarchildnode in curRoot.ChildNodes)
                {
                    InitToolbarChildControl(toolbarchildnode);
                }

                // Each button is set after the previous one with ToolBarSpace between them: if the
                // first is at 0 and 60 wide and the space is 10, the second's Left becomes 70.
                for (int i = 1; i < toolContainter.Controls.Count; i++)
                {
                    toolContainter.Controls[i].Left = toolContainter.Controls[i - 1].Left + toolContainter.Controls[i - 1].Width + ToolBarSpace;
                }

            }
            // An empty AddOrLookup is written onto the ReportGrid element before InitReportGrid
            // reads it.
            if (e.SelectSingleNode("ReportGrid") != null)
            {
                curRoot = (XmlElement)(e.SelectSingleNode("ReportGrid"));
                curRoot.SetAttribute("AddOrLookup", addOrLookup);
                InitReportGrid(curRoot);
            }
        }


        /// <summary>
        /// 创建报表查询窗口
        /// </summary>
        /// <param name="curRoot"></param>
        private void InitReportGrid(XmlElement curRoot)
        {
            // 要求性能，不支持查询条件
            string showCons = curRoot.GetAttribute("ShowCons");
            // A non-empty ShowCons must parse as a Boolean, or Convert.ToBoolean throws.
            if (showCons != null && showCons.Length > 0)
            {
                Convert.ToBoolean(showCons);
            }
            // The form's MainControlContainer property is read by reflection, so the form type
            // must expose it or InvokeMember throws.
            sourceForm.GetType().InvokeMember("MainControlContainer", System.Reflection.BindingFlags.GetProperty, null, sourceForm, null);
        }

        /// <summary>
        /// 创建列表网格窗口布局
        /// </summary>
        /// <param name="curRoot"></param>
        private void InitListGrid(XmlElement curRoot)
        {
            // Builds the list screen. A where-box and a coloured strip are docked under the
            // toolbar, the list grid is created by reflection, initial data and print widths are
            // loaded, the grid's InitGrid is invoked, and its paging and XML events are wired. The
            // grid type must provide InitGrid and the PageNumberChanged, PageSizeChanged and
            // DataGridDoubleClick events.
            string assembly = curRoot.GetAttribute("Assembly");
            string type = curRoot.GetAttribute("ControlType");
            string showCons = curRoot.GetAttribute("ShowCons");
            bool bShowCons = true;
            ///金额栏，横向不会消失
            Panel tailControl = new Panel();
            tailControl.Name = ApplicationConstraints.TailPanelName;
            tailControl.Dock = DockStyle.Fill;
            tailControl.TabStop = false;
            string sPrintColumnWidth = "";

            Label salineControl = new Label();  //横线容器
            salineControl.Height = 2;
            salineControl.Text = "";
            salineControl.Dock = DockStyle.Top;
            salineControl.BorderStyle = BorderStyle.Fixed3D;

            // ShowCons hides only the inner ListBox; the where-box frame keeps its 60-pixel height
            // either way.
            if (showCons != null && showCons.Length > 0)
            {
                bShowCons = Convert.ToBoolean(showCons);
            }
            ExListBox conlabel = new ExListBox();//where 框
            conlabel.BorderColor = Color.FromArgb(70, 129, 202);
            conlabel.Name = "lblWhere";
            conlabel.Dock = DockStyle.Top;
            conlabel.Height = 60;
            conlabel.ListBox.MultiColumn = true;
            conlabel.ListBox.Visible = bShowCons;

            maxRow = 1;
            Panel topLine = new Panel();
            topLine.BackColor = Style.Instance.MainFormColor;
            topLine.Height = 7;
            topLine.Dock = DockStyle.Top;

            //将Toolbar托出来放到最上层
            sourceForm.Controls.Remove(this.toolContainter);
            // The toolbar is removed and added again after the where-box and the strip. As the
            // last top-docked control in the collection, it is docked first and stays at the very
            // top, with the strip and then the where-box beneath it.
            sourceForm.Controls.Add(conlabel);
            sourceForm.Controls.Add(topLine);
            sourceForm.Controls.Add(this.toolContainter);

            // The grid is named after the element's Name attribute and docked to fill its parent.
            listGrid = CreateControlInstance(assembly, type);
            listGrid.Name = curRoot.GetAttribute("Name");
            listGrid.Dock = DockStyle.Fill;
            // The grid is put in the tail panel only when the ListGrid element has no Control
            // child; otherwise this method does not add it to any container.
            if (curRoot.SelectSingleNode("Control") == null)
            {
                // 如果没有控制区列表时，则放在数据区的顶
                tailControl.Controls.Add(listGrid);
            }
            // The first pass handles only InitData. Event children are skipped here and wired in a
            // second pass, after InitGrid has run.
            foreach (System.Xml.XmlNode n in curRoot.ChildNodes)
            {
                switch (n.Name)
                {
                    case "Event":
                        break;
                    case "InitData":
                        // GetGridData writes any error text into sPrintColumnWidth, which is shown
                        // as a warning; the same variable is then passed to GetPrintWidth as its
                        // error output.
                        GetGridData(n, ref sPrintColumnWidth);
                        if (sPrintColumnWidth != "")
                        {
                            RetailMessageBox.ShowExclamation(sPrintColumnWidth);
                        }
                        PrintColumnWidth = GetPrintWidth(n, ref sPrintColumnWidth);
                        break;
                }
            }
            // The tail panel is added last and brought to front, so it docks last and fills the
            // space below the toolbar, the strip and the where-box.
            sourceForm.Controls.Add(tailControl);
            tailControl.BringToFront();
            Type otag;
            System.Reflection.EventInfo tEvent;
            Type m_type;
            otag = ListGrid.GetType();
            try
            {
                // InitGrid receives the whole ListGrid element, including any Band children added
                // earlier. If it throws, a warning is shown and the method returns before any
                // event is wired.
                otag.InvokeMember("InitGrid", BindingFlags.InvokeMethod, null, ListGrid, new object[] { curRoot });
            }
            catch (Exception Err)
            {
                RetailMessageBox.ShowExclamation(Tools.GetExceptionMesssage(UFIDA_Retail_Components.RES_STR_INFO_0149,Err));
                return;
            }

            // 注册每页容量变化以及页码变化的事件
            tEvent = otag.GetEvent("PageNumberChanged");
            m_type = tEvent.EventHandlerType;
            tEvent.AddEventHandler(listGrid, Delegate.CreateDelegate(m_type, this, "PageNumberChanged"));
            tEvent = otag.GetEvent("PageSizeChanged");
            m_type = tEvent.EventHandlerType;
            tEvent.AddEventHandler(listGrid, Delegate.CreateDelegate(m_type, this, "PageSizeChanged"));

            tEvent = otag.GetEvent("DataGridDoubleClick");
            m_type = tEvent.EventHandlerType;

            // 设置其它控件的属性
            foreach (XmlNode n in curRoot.ChildNodes)
            {
                switch (n.Name)
                {
                    case "Event":
                        SetEvents(ListGrid.GetType(), (XmlElement)n, ref listGrid);//将事件函数加到此控件实例的事件上去。
                        break;
                }
            }
        }

        /// <summary>
        /// 创建上下结构的细单,先创建Control,后创建Datagrid
        /// </summary>
        /// <param name="curRoot"></param>
        private void InitDetailGrid(XmlElement curRoot)
        {
            // 创建网格面板
            Panel panel1 = new Panel();
            // Fill panel that hosts the grid. It is added to the form and brought to front only
            // after the grid and its events are set up, so it docks last and takes the space left
            // by the toolbar and the main panel.
            panel1.Dock = DockStyle.Fill;
            panel1.TabStop = false;

            DataSet initData = null;
            string err = "";
            Label salineControl = new Label();  //横线容器
            salineControl.Height = 2;
            salineControl.Text = "";
            salineControl.Dock = DockStyle.Top;
            salineControl.BorderStyle = BorderStyle.Fixed3D;

            // 创建网格对象
            try
            {
                // The grid type comes from the DataGrid element's Assembly and ControlType
                // attributes; the instance is kept in the Grid field, which DGrid exposes.
                Grid = CreateControlInstance(curRoot.GetAttribute("Assembly"), curRoot.GetAttribute("ControlType"));
            }
            catch (Exception E)
            {
                RetailMessageBox.ShowExclamation(E.Message);
                return;
            }
            Grid.Name = curRoot.GetAttribute("Name");
            Grid.Dock = DockStyle.Fill;
            panel1.Controls.Add(Grid);

            // 初始化网格对象
            foreach (XmlNode n in curRoot.ChildNodes)
            {
                switch (n.Name)
                {
                    case "Event":
                        SetEvents(Grid.GetType(), (XmlElement)n, ref Grid);
                        break;
                    case "InitData":
                        initData = GetGridData(n, ref err);
                        if (err != "")
                        {
                            RetailMessageBox.ShowExclamation(err);
                        }
                        // The same err variable receives GetPrintWidth's error output; the width
                        // string is kept in PrintColumnWidth.
                        PrintColumnWidth = GetPrintWidth(n, ref err);
                        break;
                }
            }
            //增加网格面板到当前窗口
            sourceForm.Controls.Add(panel1);
            panel1.BringToFront();

            // 初始化网格
            InitGrid(Grid, curRoot);

            //绑定网格数据
            BindGridData(Grid, initData);

            // With no input control flagged, the grid takes focus, so keyboard input goes straight
            // into it.
            if (bHasInputControl == false)
            {
                Grid.Focus();
                Grid.Select();
            }
        }

        /// <summary>
        /// Calls the grid's own InitGrid method by reflection with the element. An error is
        /// reported as a warning and not rethrown, so BindGridData still runs afterwards.
        /// </summary>
        private void InitGrid(Control grid, XmlElement curRoot)
        {
            //初始化控件
            try
            {
                grid.GetType().InvokeMember("InitGrid", System.Reflection.BindingFlags.InvokeMethod, null, grid, new object[] { curRoot });
            }
            catch (Exception Err)
            {
                RetailMessageBox.ShowExclamation(Tools.GetExceptionMesssage(UFIDA_Retail_Components.RES_STR_INFO_0149,Err));
            }
        }

        /// <summary>
        /// Null data means an empty grid: the grid's InitDataSource is invoked instead, outside any
        /// try, so an error there reaches the caller. Otherwise the DataSet is assigned through the
        /// DataSource property, and a failure only shows a warning.
        /// </summary>
        private void BindGridData(Control grid, DataSet ds)
        {
            //初始化数据
            if (ds == null)
            {
                //初始化控件
                grid.GetType().InvokeMember("InitDataSource", System.Reflection.BindingFlags.InvokeMethod, null, grid, null);
                return;
            }

            try
            {
                grid.GetType().InvokeMember("DataSource", System.Reflection.BindingFlags.SetProperty, null, grid, new object[] { ds });
            }
            catch (Exception E)
            {
                RetailMessageBox.ShowExclamation(Tools.GetExceptionMesssage(UFIDA_Retail_Components.RES_STR_INFO_0150, E));
            }
        }

        /// <summary>
        /// Asks SQLSource, over the SysConn connection, for the print column widths of the template
        /// that the node's data-source link attribute names. The request is a one-element XML
        /// string carrying TemplateName. The width string starts empty, is filled by
        /// GetPrintColumnWidth, and errors come back through ErrDesc.
        /// </summary>
        private string GetPrintWidth(System.Xml.XmlNode Node, ref string ErrDesc)
        {
            SQLSource source = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
            string tableName;
            string PrintColumnWidth = "";

            tableName = Tools.GetStringAttribute((XmlElement)Node, ApplicationConstraints.DataSourceLinkProperty);
            source.GetPrintColumnWidth("<Root TemplateName='" + tableName + "' />", ref PrintColumnWidth, ref ErrDesc);
            return PrintColumnWidth;
        }
        /// <summary>
        /// 参照刷新
        /// </summary>
        private DataSet GetGridData(System.Xml.XmlNode Node, ref string ErrDesc)
        {
            // Loads the first page of reference data only for InitData elements whose Style is
            // BaseInfo; any other style, including none, returns null, so the grid starts empty.
            // The request carries TemplateName, an empty KeyValue, and the PageSize and PageIndex
            // taken from the template.
            DataSet iDS = new DataSet("Detail");
            SQLSource source = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
            //grid中的的固定属性
            string tableName;
            string sPageIndex;
            string sPageSize;
            string Style;

            //获取名字
            tableName = Tools.GetStringAttribute((XmlElement)Node, "DataSourceLink");
            //每页大小
            sPageIndex = Tools.GetStringAttribute((XmlElement)Node, "PageIndex");
            sPageSize = Tools.GetStringAttribute((XmlElement)Node, "PageSize");
            Style = Tools.GetStringAttribute((XmlElement)Node, "Style"); //没有这个属性，取得所有的数据，比如零售单

            //如果指定了style，那么也不需要分页
            if (Style != "BaseInfo")
            {
                return null;
            }

            //先获取当前的页
            source.GetReferData("<Root TemplateName='" + tableName + "' KeyValue='' PageSize='" + sPageSize + "' PageIndex='" + sPageIndex + "'/>", iDS, out ErrDesc);
            // A result without the detail table, or with zero rows in it, is also turned into
            // null.
            if (iDS == null || !iDS.Tables.Contains(ApplicationConstraints.DetailTableName) || iDS.Tables[ApplicationConstraints.DetailTableName].Rows.Count <= 0)
            {
                iDS = null;
            }

            return iDS;

        }

        #endregion

        #region 初始化Toolbar
        private void InitToolbars(XmlElement curRoot)
        {
            // Creates the top-docked, auto-sized toolbar panel with a stretched background image,
            // sorts the ToolBar children by Position, then adds one button per child in that
            // order.
            toolContainter = new FlowLayoutPanel();
            toolContainter.BackgroundImage = Properties.Resources.headBar_bg;
            toolContainter.BackgroundImageLayout = ImageLayout.Stretch;
            toolContainter.AutoSize = true;
            toolContainter.Dock = DockStyle.Top;
            toolContainter.TabStop = false;
            toolContainter.Name = "toolContainter";
            sourceForm.Controls.Add(toolContainter);
            toolContainter.BringToFront();

            //按照xml中的position节点排序
            SortNodeByPosition(curRoot);

            foreach (XmlElement toolbarchildnode in curRoot.ChildNodes)
            {
                InitToolbarChildControl(toolbarchildnode);
            }
            sourceForm.Shown += new EventHandler(sourceForm_Shown);
        }

        void sourceForm_Shown(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Rebuilds the background as a bitmap stretched to the panel's current height, keeping the
        /// image's own width.
        /// </summary>
        void toolContainter_SizeChanged(object sender, EventArgs e)
        {
            FlowLayoutPanel toolContainter = sender as FlowLayoutPanel;
            Image bg = Properties.Resources.headBar_bg;
            Bitmap backgroundBitmap = new Bitmap(bg, bg.Width, toolContainter.Height);
            toolContainter.BackgroundImage = backgroundBitmap;
        }

        /// <summary>
        /// 按照xml中的position的顺序
        /// </summary>
        /// <param name="node"></param>
        private void SortNodeByPosition(XmlElement node)
        {
            // Sorts the child nodes in place in the XML document. For each i, every later child j
            // with a smaller Position is moved in front of i, so after pass i the smallest
            // remaining Position sits at i. Positions 3,1,2 become 1,3,2 at i=0, then 1,2,3 at
            // i=1. Equal positions keep their order.
            for (int i = 0; i < node.ChildNodes.Count - 1; i++)
                for (int j = i + 1; j < node.ChildNodes.Count; j++)
                {
                    int p1 = GetControlPositon(node.ChildNodes[i]);
                    int p2 = GetControlPositon(node.ChildNodes[j]);
                    if (p1 > p2)
                    {
                        node.InsertBefore(node.ChildNodes[j], node.ChildNodes[i]);
                    }

                }
        }

        /// <summary>
        /// 获取控件的position值
        /// </summary>
        /// <param name="xmlNode"></param>
        /// <returns></returns>
        private int GetControlPositon(XmlNode xmlNode)
        {
            // Reads the Value attribute of the child Position element as an integer through
            // Tools.GetIntAttribute; a child without a Position element passes null to that
            // helper.
            XmlNode position = xmlNode.SelectSingleNode("Position");
            return Tools.GetIntAttribute(position as XmlElement, "Value");
        }

        /// <summary>
        /// Builds one toolbar button from a Control element, whose children give conditions,
        /// events, position, icon image or any other property by name. The created control is cast
        /// to Button, so the toolbar control type must derive from Button. The button's Position
        /// value is stored in its Tag.
        /// </summary>
        private void InitToolbarChildControl(XmlElement Node)
        {
            int pos = 0;
            string type = Node.GetAttribute("ControlType");
            string assembly = Node.GetAttribute("Assembly");

            Control c = CreateControlInstance(assembly, type);
            bool ShowThem = true;
            bool hasCondition = false;
            //按钮的图标
            foreach (XmlElement el in Node.ChildNodes)
            {
                switch (el.Name)
                {
                    case "Condition":

                        string CondValue = el.GetAttribute("Value");
                        string CondPara = el.GetAttribute("Name");
                        string CondType = el.GetAttribute("Type");
                        hasCondition = true;
                        switch (CondType)
                        {
                            // A SysPara condition compares the named parameter's string value with
                            // Value exactly, and an empty Value always passes. SysParaLogic
                            // evaluates Name as a parameter expression. Any other Type marks the
                            // button as conditional without hiding it.
                            case "SysPara":
                                if (CondValue != null && CondValue.Length > 0)
                                {
                                    if (UFIDA.Retail.Common.Tools.GetStringSysPara(CondPara) != CondValue)
                                    {
                                        ShowThem = false;
                                    }
                                }
                                break;
                            case "SysParaLogic":

                                if (!UFIDA.Retail.Common.SysPara.ExecuteParamLogic(CondPara))
                                {
                                    ShowThem = false;
                                }
                                break;
                        }
                        break;
                    case "Event":
                        SetEvents(c.GetType(), el, ref c);
                        break;
                    case "Position":
                        // int.Parse throws on a missing or non-numeric Value.
                        pos = int.Parse(el.GetAttribute( "Value"));
                        break;
                    case "Image":
                        string imgName = el.GetAttribute("Value");
                        if (imgName != null && imgName != "")
                        {
                            // GetImage returns null when the icon file is missing, and that null
                            // is then assigned as the button image.
                            Bitmap bgImg = GetImage(imgName);
                            c.GetType().InvokeMember("Image", BindingFlags.SetProperty, null, c, new object[] { bgImg });
                        }
                        break;
                    default:
                        // Any other child name is set as a property of the button through
                        // SetProperty. GetAttribute returns an empty string for a missing
                        // attribute, so a missing DataType falls to the string case.
                        SetProperty(c.GetType(), el.Name, ref c, el.GetAttribute( "Value").ToString(), el.GetAttribute( "DataType").ToString());
                        break;
                }
            }
            Button b = c as Button;
            b.BackgroundImageLayout = ImageLayout.Stretch;
            b.FlatAppearance.BorderSize = 0;
            b.FlatAppearance.BorderColor = Color.FromArgb(239, 245, 249);
            // The mouse handlers swap among three background images for the normal, hover and
            // pressed states; MouseUp also moves focus to the toolbar panel.
            b.MouseDown += new MouseEventHandler(commandButton_MouseDown);
            b.MouseMove += new MouseEventHandler(commandButton_MouseMove);
            b.MouseLeave += new EventHandler(commandButton_MouseLeave);
            b.MouseUp += new MouseEventHandler(commandButton_MouseUp);

            b.BackgroundImage = UFIDA.Retail.Components.Properties.Resources.iconBg;
            b.Height = ButtonHeight;
            b.TextAlign = ContentAlignment.BottomRight;
            b.ImageAlign = ContentAlignment.TopCenter;
            b.TextImageRelation = TextImageRelation.ImageBeforeText;
            b.FlatStyle = FlatStyle.Flat;

            // A button with Condition children is added only if none of them hid it; a button
            // without any Condition child is always added.
            if (hasCondition)
            {
                if (ShowThem)
                {
                    toolContainter.Controls.Add(c);
                    c.Tag = pos;
                }
            }
            else
            {
                toolContainter.Controls.Add(c);
                c.Tag = pos;
            }

        }

        void commandButton_MouseUp(object sender, MouseEventArgs e)
        {
            //先把焦点重置到第一个工具按钮上
            if (toolContainter != null)
            {
                toolContainter.Focus();
            }

        }

        void commandButton_MouseLeave(object sender, EventArgs e)
        {
            Button bt = sender as Button;
            bt.BackgroundImage = UFIDA.Retail.Components.Properties.Resources.iconBg;
        }

        void commandButton_MouseMove(object sender, MouseEventArgs e)
        {
            Button bt = sender as Button;
            bt.BackgroundImage = UFIDA.Retail.Components.Properties.Resources.iconBg_ho;
        }

        void commandButton_MouseDown(object sender, MouseEventArgs e)
        {
            Button bt = sender as Button;
            bt.BackgroundImage = UFIDA.Retail.Components.Properties.Resources.iconBg_a;

        }
        #endregion

        #region 创建在树状目录窗体通过动态链接方式加入的控件
        /// <summary>
        /// 创建在树状目录窗体通过动态链接方式加入的控件
        /// </summary>
        /// <param name="treeNode"></param>
        private void InitTree(XmlNode treeNode)
        {
            // Places a tree control down the left side below the toolbar, with its width taken
            // from the width attribute times ratio and its height ending 80 pixels above the
            // form's bottom. It is anchored so that it grows with the form's height.
            Control control = CreateControlInstance(treeNode.Attributes["Assembly"].Value, treeNode.Attributes["ControlType"].Value);

            control.Left = ControlLeft;
            control.Top = ToolBarTop + ToolBarHeight + LineHeight;
            control.Width = (int)Convert.ToInt16(int.Parse(treeNode.Attributes["width"].Value) * ratio);
            control.Height = sourceForm.Height - control.Top - 80;
            control.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left;

            // ControlLeft moves right past the tree, and ControlWidth is recomputed from the
            // remaining width, so absolute-layout controls placed afterwards start to its right. A
            // 200-wide tree on an 830-wide form gives ControlLeft 10+200+5 = 215 and ControlWidth
            // (830-30-200-5)/3 = 198.
            ControlLeft = ControlLeft + control.Width + 5;
            ControlWidth = (sourceForm.Width - 30 - control.Width-5) / 3;

            // The tree loads itself from TableName through its SetDataSource method and is handed
            // to the form's MainTree property; both calls need those members on the control and
            // form types.
            string tableName = treeNode.Attributes["TableName"].Value;
            control.GetType().InvokeMember("SetDataSource", BindingFlags.InvokeMethod,
                null, control, new object[] { tableName });
            sourceForm.GetType().InvokeMember("MainTree", BindingFlags.SetProperty,
                null, sourceForm, new object[] { control });

            sourceForm.Controls.Add(control);

            XmlNode eventRoot = treeNode.SelectSingleNode("Event");
            if (eventRoot != null)
            {
                SetEvents(control.GetType(), (XmlElement)eventRoot, ref control);
            }
        }
        #endregion

        #region 创建在列表窗体通过动态链接方式加入的控件
        /// <summary>
        /// 创建在列表窗体通过动态链接方式加入的控件
        /// </summary>
        /// <param name="listNode"></param>
        private void InitListView(XmlNode listNode)
        {

            // Fills the area right of ControlLeft and below the toolbar, leaving 15 pixels at the
            // right and 80 at the bottom, and is anchored on all sides so it resizes with the
            // form.
            Control list = CreateControlInstance(listNode.Attributes["Assembly"].Value, listNode.Attributes["ControlType"].Value);
            list.Left = ControlLeft;
            list.Top = ToolBarTop + ToolBarHeight + LineHeight;
            list.Width = sourceForm.Width - ControlLeft - 15;
            list.Height = sourceForm.Height - list.Top - 80;

            list.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;

            // The control initialises itself from the XML node through its InitControl method; the
            // form then receives it through MainGrid.
            list.GetType().InvokeMember("InitControl", BindingFlags.InvokeMethod,
                null, list, new object[] { listNode });

            sourceForm.Controls.Add(list);

            sourceForm.GetType().InvokeMember("MainGrid", BindingFlags.SetProperty,
                null, sourceForm, new object[] { list });
        }

        #endregion

        #region 初始化细单界面布局
        private void InitDetailForm(XmlElement curRoot)
        {
            // Every existing control is removed first; the form is then rebuilt with a top flow
            // panel for value controls and a bottom button strip. Command buttons fill the strip,
            // an ExUltraGrid element is replaced by a fresh 150-pixel grid docked at the bottom,
            // and every other control goes into the flow panel.
            sourceForm.Controls.Clear();
            //
            ////01 创建数据区域
            FlowLayoutPanel commandpanel = new FlowLayoutPanel();
            // Paint reruns SetControlSize, so control widths follow the panel width each time the
            // panel repaints.
            commandpanel.Paint += new PaintEventHandler(detailControlPanel_Paint);
            commandpanel.Name = ApplicationConstraints.ValueControlPanelName;
            commandpanel.Padding =new Padding ( 10, 0, 0, 0);
            commandpanel.Dock = DockStyle.Top;
            commandpanel.TabIndex = 0;
            commandpanel.TabStop = false;
            commandpanel.AutoScroll = true;
            commandpanel.VerticalScroll.Enabled = true;
            //
            ////02 创建工具区域
            Panel toolPanel = new Panel();
            toolPanel.Height = toolBarPanelHeight;
            toolPanel.Name = ApplicationConstraints.ToolBarPanelName;
            toolPanel.Dock = DockStyle.Bottom;
            toolPanel.TabStop = false;
            toolPanel.TabIndex = 1;

            Label salineControl = new Label();  //横线容器
            salineControl.Height = 2;
            salineControl.Text = "";
            salineControl.BorderStyle = BorderStyle.Fixed3D;
            salineControl.Dock = DockStyle.Top;
            toolPanel.Controls.Add(salineControl);
            //
            string title = curRoot.GetAttribute("Name", "");   //细单标题
            // The element's Name attribute becomes the form caption; without one, a resource
            // default is used.
            if (title == null || title.Length <= 0)
            {
                title = UFIDA_Retail_Components.RES_STR_INFO_0309;
            }
            sourceForm.Text = title;


            //
            int tempGridHeight = 0;
            foreach (XmlElement node in curRoot.ChildNodes)
            {
                Control freshControl = CreateControl(node);
                if (freshControl is CommandButton)
                {
                    freshControl.Dock = DockStyle.Fill;
                    toolPanel.Controls.Add(freshControl);
                }
                else if (freshControl is ExUltraGrid)
                {
                    // A new ExUltraGrid with the same name and the loaded grid style is docked at
                    // the bottom in place of the created grid; each one adds 150 pixels to
                    // tempGridHeight.
                    ExUltraGrid tempControl = new ExUltraGrid();
                    tempControl.LoadUltraGridStyle();
                    tempControl.Name = freshControl.Name;
                    tempControl.Height = 150;
                    tempControl.Width = 300;
                    tempControl.Dock = DockStyle.Bottom;
                    sourceForm.Controls.Add(tempControl);
                    tempGridHeight = tempGridHeight + 150;
                }
                else
                {
                    //增加一个属性值
                    freshControl.Margin = new Padding(valueControlPadding);
                    commandpanel.Controls.Add(freshControl);
                }
                // Each created control is registered in the form's value controls, including the
                // grid built from the template rather than its replacement. The form must expose
                // OwnValueControls, because GetValueControls returns null otherwise.
                ValueControls vc = GetValueControls(sourceForm);
                vc.AddControl(freshControl);
            }
            sourceForm.Controls.Add(toolPanel);//index 为0
            //

            //重设Commandpanel的高度
            int rowCount = GetRowCount(commandpanel, detailControlPanelColumnCount);
            // Each row gets ControlHeight plus a 5-pixel margin above and below: 3 rows at 24 give
            // 72 + 30 = 102. If that height plus the 50-pixel strip and 20 more pixels fits in the
            // form, the form shrinks to that total plus the bottom grids. Otherwise the panel
            // takes the form height less 70 plus tempGridHeight and scrolls.
            int controlHeight = ControlHeight * rowCount + controlMargin * rowCount * 2;
            if (controlHeight + toolBarPanelHeight + 20 <= sourceForm.Height)
            {
                sourceForm.Height = ControlHeight * rowCount + controlMargin * rowCount * 2 + toolBarPanelHeight + 20 + tempGridHeight;
                commandpanel.Height = ControlHeight * rowCount + controlMargin * rowCount * 2;
            }
            else
            {
                commandpanel.Height = sourceForm.Height - toolBarPanelHeight - 20 + tempGridHeight;
            }
            // A form that received any bottom grid is widened by 180 pixels.
            if (tempGridHeight > 0)
            {
                sourceForm.Width = sourceForm.Width + 180;
            }
            // The panel is the form width less 6; SetControlSize then sizes the resizable controls
            // in two columns from that width.
            commandpanel.Width = sourceForm.Width - 6;
            //重设Commandpanel中为CommonControl控件的控件的宽度
            SetControlSize(commandpanel, detailControlPanelColumnCount);
            sourceForm.Controls.Add(commandpanel);

        }

        /// <summary>
        /// Lays out the detail form with ControlArranger and absolute placement instead of a flow
        /// panel: a fill panel for values, a bottom strip, and each Control child placed by the
        /// two-column InitControl overload, with other children skipped. The strip ends at 1.7
        /// control heights: 24 gives Convert.ToInt32(40.8) = 41.
        /// </summary>
        private void InitDetailFormOld(XmlElement curRoot)
        {
            sourceForm.Controls.Clear();
            //
            ////01 创建数据区域
            Panel commandPanel = new Panel();
            commandPanel.Name = ApplicationConstraints.ValueControlPanelName;
            commandPanel.Dock = DockStyle.Fill;
            commandPanel.TabIndex = 0;
            commandPanel.TabStop = false;

            sourceForm.Controls.Add(commandPanel);
            //
            ////02 创建工具区域
            Panel toolPanel = new Panel();
            toolPanel.Name = ApplicationConstraints.ToolBarPanelName;
            toolPanel.Dock = DockStyle.Bottom;
            toolPanel.TabStop = false;
            toolPanel.TabIndex = 1;
            sourceForm.Controls.Add(toolPanel);
            //
            Label salineControl = new Label();  //横线容器
            salineControl.Height = 2;
            salineControl.Text = "";
            salineControl.BorderStyle = BorderStyle.Fixed3D;
            salineControl.Dock = DockStyle.Top;
            toolPanel.Controls.Add(salineControl);
            //
            string title = curRoot.GetAttribute("Name", "");   //细单标题
            if (title == null || title.Length <= 0)
            {
                title = UFIDA_Retail_Components.RES_STR_INFO_0309;
            }
            sourceForm.Text = title;

            //
            ControlArranger arrange = new ControlArranger(commandPanel, 0, 0);

            maxRow = 0;
            int MaxRow = 1;
            // row, col and i start at 0; i is the shared cell counter that each InitControl call
            // advances.
            int row, col, i = row = col = i = 0;
            int ret;

            foreach (XmlElement node in curRoot.ChildNodes)
            {
                if (node.Name.ToLower() != "control")
                {
                    continue;
                }
                ret = InitControl(node, commandPanel, toolPanel, ref arrange, ref row, ref col, ref i);
                MaxRow = Math.Max(ret, MaxRow);
            }
            //03 初始化其他信息
            arrange.DoArrange();
            commandPanel.Height = MaxRow * ControlHeight;
            toolPanel.Height = Convert.ToInt32(1.7 * ControlHeight);
            commandPanel.BringToFront();
        }


        /// <summary>
        /// 改变控件的大小,如果直接设置控件的宽度不能使客户端的页面布局非常好，对于长度很长的Grid控件来说，可以直接参考
        /// 如果设置Control的Dock属性为Top，每行上只能放置一个最多不超过三个字符的输入框
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void detailControlPanel_Paint(object sender, PaintEventArgs e)
        {
            // A sender that is not a FlowLayoutPanel is ignored; otherwise widths are recomputed
            // for the two-column detail layout.
            FlowLayoutPanel contextPanel = sender as FlowLayoutPanel;
            if (contextPanel == null)
                return;
            SetControlSize(contextPanel, detailControlPanelColumnCount);
        }
        #endregion



        /// <summary>
        /// 查询窗口的控件布局
        /// </summary>
        /// <param name="curRoot"></param>
        private void InitControls(XmlElement curRoot)
        {
            // Builds a top-docked panel for query conditions with a sunken line at top and bottom;
            // each child is placed by the three-column InitControl overload and positioned by
            // ControlArranger.
            Panel conP = new Panel();
            conP.Name = "maincontrolcontainer";

            Label toplineP = new Label();//最上面的横线
            toplineP.Height = 2;
            toplineP.Text = "";
            toplineP.BorderStyle = BorderStyle.Fixed3D;
            toplineP.Dock = DockStyle.Top;

            Label bottomlineP = new Label();//最下面的横线
            bottomlineP.Height = 2;
            bottomlineP.Text = "";
            bottomlineP.BorderStyle = BorderStyle.Fixed3D;
            bottomlineP.Dock = DockStyle.Bottom;

            conP.Controls.Add(toplineP);
            conP.Controls.Add(bottomlineP);

            conP.Dock = DockStyle.Top;
            conP.TabStop = false;

            ControlArranger ca = new ControlArranger(conP, 0, 0);
            maxRow = 0;
            int MaxRow = 1;
            int row, col, i = row = col = i = 0;
            foreach (XmlElement node in curRoot.ChildNodes)
            {
                int ret = InitControl(node, conP, ref ca, ref row, ref col, ref i);
                MaxRow = ret > MaxRow ? ret : MaxRow;
            }

            ca.DoArrange();
            // More than two controls means at least one condition control besides the two lines.
            // The height is then rows*ControlHeight + LineHeight + 5, so 2 rows at 24 give 58;
            // with no condition controls the panel shrinks to 4 pixels, enough for the lines.
            if (conP.Controls.Count > 2)
            {
                conP.Height = MaxRow * ControlHeight + LineHeight + controlMargin;
            }
            else
            {
                conP.Height = 4;
            }
            sourceForm.Controls.Add(conP);
            conP.BringToFront();
        }

        /// <summary>
        /// 主窗口控件布局,从左到右依次进行布局
        /// </summary>
        /// <param name="curRoot"></param>
        private void InitControlsForMainForm(XmlElement curRoot)
        {
            //创建最上面的分隔线
            Label topLineControl = new Label();//最上面的横线
            // The top line is added and brought to front before the main panel, so the panel,
            // brought to front later, docks beneath it.
            topLineControl.Height = 2;
            topLineControl.Text = "";
            topLineControl.BorderStyle = BorderStyle.Fixed3D;
            topLineControl.Dock = DockStyle.Top;
            sourceForm.Controls.Add(topLineControl);
            topLineControl.BringToFront();

            //创建主容器
            containerPanel = new FlowLayoutPanel();
            containerPanel.BackColor = Style.Instance.MainControlColor;
            containerPanel.Paint += new PaintEventHandler(containerPanel_Paint);
            containerPanel.Name = "maincontrolcontainer";
            containerPanel.Dock = DockStyle.Top;
            containerPanel.TabStop = false;

            //foreach节点,创建相应的控件
            foreach (XmlElement node in curRoot.ChildNodes)
            {
                // Each child becomes a control through CreateControl, gets a margin on every side
                // but the bottom, goes into the flow panel, and is registered with the form's
                // value controls.
                Control c = CreateControl(node);
                c.Margin = new Padding(valueControlPadding, valueControlPadding, valueControlPadding, 0);
                containerPanel.Controls.Add(c);
                //紧接着创建控件容器对象
                ValueControls vc = GetValueControls(sourceForm);
                vc.AddControl(c);//添加控件
            }

            //根据控件所在的行计算主控件容器的高度，宽度之所以要初始化是因为，当窗体的大小发生改变时，比较友好
            int rowCount = GetRowCount(containerPanel, mainControlPanelColumnCount);
            // The height uses the fixed DetailControlHeight per row plus one margin per row and
            // one extra margin; the result is saved as the base the error banner grows from.
            containerPanel.Height = ApplicationConstraints.DetailControlHeight * rowCount + controlMargin * rowCount + controlMargin;
            //
            fixContainerPanelHeight = containerPanel.Height;
            sourceForm.Controls.Add(containerPanel);
            containerPanel.BringToFront();
            // Widths are set once here from the panel's current width; Paint recalculates them
            // whenever the panel repaints.
            SetControlSize(containerPanel);
        }
        private void containerPanel_Paint(object sender, PaintEventArgs e)
        {

            // On each paint, resizes the resizable controls to the current width and, when
            // ErrorDesc holds text, draws it in red below the controls after removing its line
            // breaks.
            if (containerPanel == null)
                return;
            SetControlSize(containerPanel, mainControlPanelColumnCount);

            if (!string.IsNullOrEmpty(strErrorDesc))
            {
                #region 隔行绘制
                strErrorDesc = strErrorDesc.Replace("\n", "");
                string a = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0151,strErrorDesc);
                // The message starts 4 pixels in and 4 pixels below the saved panel height, just
                // under the controls.
                Point p = new Point(4, fixContainerPanelHeight + 4);
                using (Graphics g = containerPanel.CreateGraphics())
                {
                    SizeF b = g.MeasureString(a, this.sourceForm.Font);
                    int showWidth = (int)b.Width + 4 * 2;
                    Point lp = p;
                    // A message that is too wide is wrapped. The line count is the whole number of
                    // panel widths it needs, plus one if the remainder exceeds 10 pixels: 1000
                    // pixels of text in a 400-pixel panel gives 2, and the remaining 200 adds 1
                    // for 3. The panel grows by the lines times the text height plus 14.
                    if (showWidth > containerPanel.Width)
                    {
                        //拆分绘制
                        int lineCount = showWidth / containerPanel.Width;
                        if (showWidth % containerPanel.Width > 10)
                            lineCount++;
                        containerPanel.Height = fixContainerPanelHeight + (int)b.Height * lineCount + 14;
                        foreach (char c in a)
                        {
                            SizeF cWidth = g.MeasureString(c.ToString(), this.sourceForm.Font);
                            g.DrawString(c.ToString(), this.sourceForm.Font, new SolidBrush(Color.Red), new PointF(p.X + 4, p.Y + 4));
                            //绘制连续
                            p.X += (int)(cWidth.Width) - 4;
                            // Each character advances X by its measured width minus 4; a new line
                            // starts at X=4 once the next character would cross the right edge.
                            if (p.X > containerPanel.Width - cWidth.Width)
                            {
                                p.X = 4;
                                p.Y = p.Y + (int)cWidth.Height;

                            }

                        }

                        g.DrawRectangle(new Pen(new SolidBrush(Color.Red), 1), lp.X, lp.Y, containerPanel.Width - 8, p.Y - lp.Y + b.Height + 4);
                    }
                    else
                    {
                        // A one-line message grows the panel by 28 pixels and is drawn inside a
                        // rectangle 10 pixels wider than the text.
                        containerPanel.Height = fixContainerPanelHeight + 28;
                        g.DrawRectangle(new Pen(new SolidBrush(Color.Red), 1), p.X, p.Y, b.Width + 10, b.Height + 4);
                        g.DrawString(a, this.sourceForm.Font, new SolidBrush(Color.Red), new PointF(p.X + 4, p.Y + 4));
                    }

                }
                #endregion
            }
        }

        #region 设置控件宽度
        /// <summary>
        /// 设置控件宽度，默认为3
        /// </summary>
        /// <param name="containerPanel"></param>
        public void SetControlSize(FlowLayoutPanel containerPanel)
        {
            // Default overload, using the main panel's three columns.
            SetControlSize(containerPanel, mainControlPanelColumnCount);
        }

        /// <summary>
        /// 根据他的行参数、列参数设置控件的大小
        /// </summary>
        /// <param name="containerPanel"></param>
        /// <param name="columnCount"></param>
        public void SetControlSize(FlowLayoutPanel containerPanel, int columnCount)
        {

            // Only visible controls implementing IResizableControl are resized; each spans ColSpan
            // column widths plus the horizontal margins between the spanned columns. A 650-wide
            // panel in 3 columns gives 200 per column, so a ColSpan of 2 with 5-pixel margins
            // becomes 2*200 + (5+5) = 410.
            foreach (Control c in containerPanel.Controls)
            {
                if (c.Visible)
                {
                    IResizableControl cc = c as IResizableControl;
                    if (cc != null)
                    {
                        int width = GetControlWidth(containerPanel, columnCount);
                        c.Width = (cc.ColSpan * width) + (cc.ColSpan - 1) * ( c.Margin.Left+c.Margin.Right);
                    }
                }

            }
        }

        /// <summary>
        /// Overwrites iControlWidth too, so ControlWidth returns the last width computed here; a
        /// 470-pixel panel in 2 columns gives (470-50)/2 = 210.
        /// </summary>
        private int GetControlWidth(FlowLayoutPanel containerPanel, int columnCount)
        {
            iControlWidth = (containerPanel.Width - 50) / columnCount;
            return iControlWidth;
        }
        /// <summary>
        /// 根据有多少个控件，比如在3个情况下，有4个控件就有两行，三个返回1行
        /// </summary>
        /// <param name="containerPanel"></param>
        /// <param name="columnCount"></param>
        private int GetRowCount(Panel containerPanel, int columnCount)
        {
            //改用colSpanSum不是控件总数量
            int colSpanSum = 0;
            // colSpanSum counts grid cells, including the gap left when a control does not fit in
            // the rest of its row; the outer modulo makes that gap 0 when the row is empty. In 3
            // columns, spans 2, 2, 1 give 2, then 2+2 > 3 adds 1+2 for 5, then 5%3+1 = 3 fits for
            // 6, which is 2 rows.
            foreach (Control c in containerPanel.Controls)
            {
                if (c.Visible)
                {
                    IResizableControl cc = c as IResizableControl;
                    if (cc != null)
                    {
                        if (colSpanSum % columnCount + cc.ColSpan > columnCount)
                        {
                            colSpanSum += ((columnCount - (colSpanSum % columnCount)) % columnCount) + cc.ColSpan;
                        }
                        else
                        {
                            colSpanSum += cc.ColSpan;
                        }
                    }
                }
            }

            // No visible resizable controls gives 0 rows. Otherwise the count is rounded up: 4
            // cells in 3 columns give (3/3)+1 = 2.
            if (colSpanSum == 0)
                return 0;

            int rowCount = ((colSpanSum - 1) / columnCount) + 1;
            return rowCount;
        }
        #endregion

        /// <summary>
        /// 创建控件
        /// </summary>
        /// <param name="Node"></param>
        private Control CreateControl(XmlElement Node)
        {
            // Builds one value control from a Control element and returns it without adding it
            // anywhere. Children are handled by name: MultiSelect becomes an integer property, and
            // unknown names become string properties through SetProperty.
            int pos = 0;
            int crow = 0;
            int width = 1;
            string cond = null;
            string caption = null;
            string format = null;
            string maxLen = null;
            string optimization = null;
            bool ShowThem = false;
            string type = Node.GetAttribute("ControlType");
            string assembly = Node.GetAttribute("Assembly");

            Control c1 = CreateControlInstance(assembly, type);
            System.Object objValue;
            System.Int32 intValue;
            XmlElement initParamsEle = null;
            foreach (System.Xml.XmlNode el in Node.ChildNodes)
            {
                switch (el.Name)
                {
                    //所有的mappname都忽略，
                    case "MappName":
                        break;
                    case "Height":
                        break;
                    // A Condition of Type SQL runs its Value as a scalar query on
                    // SysPara.ConnectionString: a true result hides the control and anything else
                    // shows it. ShowThem then records that visibility is decided, so
                    // CheckCondition is skipped at the end. Other Types leave cond for that final
                    // parameter check.
                    case "Condition":
                        cond = Tools.GetStringAttribute((XmlElement)el, "Value");
                        optimization = Tools.GetStringAttribute((XmlElement)el, "Type");
                        if (!string.IsNullOrEmpty(optimization) && string.Compare(optimization, "SQL", true) == 0)
                        {
                            if ((!string.IsNullOrEmpty(cond)) && (el.Attributes["Value"] != null))
                            {

                                objValue = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, cond);
                                if (!Tools.GetBoolColumnValue(objValue))
                                {
                                    c1.Visible = true;
                                }
                                else
                                {
                                    c1.Visible = false;
                                }
                                ShowThem = true;
                            }
                        }
                        optimization = "";
                        break;
                    // With Type SQL the caption is the query's scalar result, and an empty result
                    // leaves the caption unset; otherwise the Value attribute is used as given.
                    case "Caption":
                        caption = Tools.GetStringAttribute((XmlElement)el, "Value");
                        optimization = Tools.GetStringAttribute((XmlElement)el, "Type");
                        if (!string.IsNullOrEmpty(optimization) && string.Compare(optimization, "SQL", true) == 0
                            && (!string.IsNullOrEmpty(caption)) && (el.Attributes["Value"] != null))
                        {
                            objValue = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, caption);
                            if (!string.IsNullOrEmpty(Tools.GetStringColumnValue(objValue)))
                            {
                                SetProperty(c1.GetType(), el.Name, ref c1, Tools.GetStringColumnValue(objValue), "s");
                            }
                        }
                        else
                        {
                            SetProperty(c1.GetType(), el.Name, ref c1, caption, "s");
                        }
                        optimization = "";
                        break;
                    // With Type Digit, Value is run as a query, and an integer result becomes a
                    // format string through Tools.GetDigitFormat; a null or non-integer result
                    // sets nothing.
                    case "Format":
                        format = Tools.GetStringAttribute((XmlElement)el, "Value");
                        optimization = Tools.GetStringAttribute((XmlElement)el, "Type");
                        if (!string.IsNullOrEmpty(optimization) && string.Compare(optimization, "Digit", true) == 0
                            && (!string.IsNullOrEmpty(format)) && (el.Attributes["Value"] != null))
                        {
                            objValue = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, format);
                            if (objValue != null && objValue != DBNull.Value)
                            {
                                intValue = 0;
                                if (Int32.TryParse(objValue.ToString(), out intValue))
                                {
                                    SetProperty(c1.GetType(), el.Name, ref c1, Tools.GetDigitFormat(intValue), "s");
                                }
                            }
                        }
                        else
                        {
                            SetProperty(c1.GetType(), el.Name, ref c1, format, "s");
                        }
                        optimization = "";
                        break;
                    // Same SQL rule as Caption, applied to the TextMaxLen property.
                    case "TextMaxLen":
                        maxLen = Tools.GetStringAttribute((XmlElement)el, "Value");
                        optimization = Tools.GetStringAttribute((XmlElement)el, "Type");
                        if (!string.IsNullOrEmpty(optimization) && string.Compare(optimization, "SQL", true) == 0
                            && (!string.IsNullOrEmpty(maxLen)) && (el.Attributes["Value"] != null))
                        {
                            objValue = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, maxLen);
                            if (!string.IsNullOrEmpty(Tools.GetStringColumnValue(objValue)))
                            {
                                SetProperty(c1.GetType(), el.Name, ref c1, Tools.GetStringColumnValue(objValue), "s");
                            }
                        }
                        else
                        {
                            SetProperty(c1.GetType(), el.Name, ref c1, maxLen, "s");
                        }
                        optimization = "";
                        break;
                    case "Event":
                        SetEvents(c1.GetType(), (XmlElement)el, ref c1);
                        break;
                    case "Position":
                        pos = int.Parse(el.Attributes["Value"].Value);
                        break;
                    case "InitParams":
                        initParamsEle = (XmlElement)el;
                        break;
                    case "Crow":
                        crow = int.Parse(el.Attributes["Value"].Value);
                        break;
                    // Width sets ColSpan on resizable controls. For other controls, continue goes
                    // to the next child, which here has the same effect as break.
                    case "Width":
                        width = short.Parse(el.Attributes["Value"].Value);
                        IResizableControl resize = c1 as IResizableControl;
                        if (resize == null)
                            continue;
                        resize.ColSpan = width;
                        break;
                    // Visibility changes only when IsHidden returns true, so Hidden never makes a
                    // control visible again.
                    case "Hidden":
                        bool hidden = IsHidden(el);
                        if (!hidden)
                            continue;
                        c1.Visible = false;
                        break;
                    case "MultiSelect":
                        SetProperty(c1.GetType(), el.Name, ref c1, el.Attributes["Value"].Value, "n");
                        break;
                    default:
                        SetProperty(c1.GetType(), el.Name, ref c1, el.Attributes["Value"].Value, "s");
                        break;
                }
            }
            // Width 0 gives a zero-sized, hidden control outside the tab order; it is still
            // returned, and the caller registers it.
            if (width == 0) //如果显示宽度为0，则将控件变为隐藏，并将其他属性置为0
            {
                c1.Width = 0;
                c1.Height = 0;
                c1.TabIndex = 0;
                c1.TabStop = false;
                c1.Visible = false;
            }
            else
            {
                // The parameter condition is checked only when no SQL Condition has already
                // decided visibility.
                if (!ShowThem && !CheckCondition(cond))
                {
                    c1.Visible = false;
                }
                // Invisible controls get width 0, row 1 and position 1, so the focus check below
                // calls Select on them as well.
                if (!c1.Visible)
                {
                    width = 0;
                    crow = 1;
                    pos = 1;
                }
                //设置焦点在第一个可以有功能的控件上
                if (crow == 1 && pos == 1)//如果是在高级视图下自行刷新界面时,功能按钮不可见，则焦点放在第一个可用的控件上
                {
                    c1.Select();
                }
            }
            // InitParams is applied last, after visibility and size are settled.
            if (initParamsEle != null)
            {
                InitControlParam(c1.GetType(), ref c1, initParamsEle);
            }
            return c1;
        }


        /// <summary>
        /// 检查条件，若为真，则返回True。条件若为空，则返回真
        /// </summary>
        /// <param name="sCondition"></param>
        /// <returns></returns>
        private bool CheckCondition(string sCondition)
        {
            // A null or empty condition passes; anything else is evaluated by
            // SysPara.ExecuteParamLogic.
            if (sCondition == null || sCondition.Length <= 0)
            {
                return true;
            }
            return Common.SysPara.ExecuteParamLogic(sCondition);
        }
        /// <summary>
        /// 参照刷新
        /// </summary>
        /// <param name="Node"></param>
        /// <param name="oContainer"></param>
        /// <param name="oToolBar"></param>
        /// <param name="oArrange"></param>
        /// <param name="iRow"></param>
        /// <param name="iCol"></param>
        /// <param name="iCount"></param>
        /// <returns></returns>
        private int InitControl(XmlElement Node, Panel oContainer, Panel oToolBar, ref ControlArranger oArrange, ref int iRow, ref int iCol, ref int iCount)
        {
            // Places one detail-template control on a two-column grid and returns its row. A type
            // id "11" control fills the tool strip, which is set to 30 pixels high; a zero-width
            // control is added with no size; every other control is placed by cell counting and
            // handed to the arranger.
            int pos = 0;
            int crow = 0;
            int width = 1;
            int height = 1;
            string cond = null;
            string type = Node.GetAttribute("ControlType");
            string assembly = Node.GetAttribute("Assembly");
            int MultiSelect = 0;
            Control c = CreateControlInstance(assembly, type);
            XmlElement initParamsEle = null;

            foreach (System.Xml.XmlNode el in Node.ChildNodes)
            {
                switch (el.Name)
                {   //所有的mappname都忽略，
                    case "MappName":
                        break;
                    case "Condition":
                        cond = Tools.GetStringAttribute((XmlElement)el, "Value");
                        break;
                    case "Event":
                        SetEvents(c.GetType(), (XmlElement)el, ref c);
                        break;
                    case "Position":
                        pos = int.Parse(el.Attributes["Value"].Value);
                        break;
                    case "InitParams":
                        initParamsEle = (XmlElement)el;
                        break;
                    case "Crow":
                        crow = int.Parse(el.Attributes["Value"].Value);
                        break;
                    case "Width":
                        width = short.Parse(el.Attributes["Value"].Value);
                        break;
                    case "Height":
                        height = 1;
                        break;
                    case "MultiSelect":
                        MultiSelect = int.Parse(el.Attributes["Value"].Value);
                        break;
                    case "Hidden":
                        bool hidden = IsHidden(el);
                        if (!hidden)
                            continue;
                        c.Visible = false;
                        break;
                    default:
                        SetProperty(c.GetType(), el.Name, ref c, el.Attributes["Value"].Value, "s");
                        break;
                }
            }
            if (MultiSelect != 0)
            {
                SetProperty(c.GetType(), "MultiSelect", ref c, MultiSelect.ToString(), "n");
            }
            if (initParamsEle != null)
            {
                InitControlParam(c.GetType(), ref c, initParamsEle);
            }
            if (width == 0)
            {
                c.Width = 0;
                c.Height = 0;
                c.TabIndex = 0;
                c.TabStop = false;
                oContainer.Controls.Add(c);
            }
            else
            {
                if (type != "11")
                {
                    if (!CheckCondition(cond))
                    {
                        c.Visible = false;
                    }
                    if (c.Visible)
                    {
                        int colNum = 2 ; //强制改为每行2列
                        // Placement comes from the shared cell counter, overwriting the template's
                        // Position and Crow: row = iCount div 2 + 1, column = iCount mod 2 + 1.
                        // With iCount 3 and width 2, that gives row 2, column 2; since 2-1+2 > 2
                        // it wraps, iCount goes 3+2+1 = 6, and the control moves to row 3, column
                        // 1.
                        iRow = crow = 1 + (iCount - iCount % colNum) / colNum;
                        iCol = pos = (iCount) % colNum + 1;

                        if (width > 0) iCount += width > colNum ? colNum : width;
                        if (pos - 1 + width > colNum) // 如果超出控制区的列，要折行                      
                        {
                            iCount += (colNum - pos + 1);//加一个空白控件
                            crow++;
                            iRow = crow;
                            iCol = pos = 1;
                        }
                    }
                    else
                    {
                        width = 0;
                        crow = 1;
                        pos = 1;
                    }
                    // The width spans columns, the spacing between them and 15 pixels more: width
                    // 2 with ControlWidth 200 and spacing 10 gives 400 + 10 + 15 = 425. A hidden
                    // control gets 0 - 10 + 15 = 5.
                    c.Width = (int)(width * ControlWidth + (width - 1) * ControlSpace + 15);
                    c.Height = height * ControlHeight;
                    oArrange.AddItem(new ItemArranged(c, pos, crow, c.Width, c.Height, width));
                    oContainer.Controls.Add(c);
                    if (crow == 1 && pos == 1)//如果是在高级视图下自行刷新界面时,功能按钮不可见，则焦点放在第一个可用的控件上
                    {
                        c.Select();
                    }
                }
                else
                {
                    c.Dock = DockStyle.Fill;
                    oToolBar.Controls.Add(c);//可以区分功能键与控制区上下兼容
                    oToolBar.Height = 30;
                    crow = 1;
                }

            }

            // Every control, whichever branch placed it, is registered with the form's value
            // controls, and maxRow and maxCol are raised if it lies further out.
            ValueControls vc = GetValueControls(sourceForm);
            vc.AddControl(c);
            if (crow > maxRow)
            {
                maxRow = crow;
            }
            if (pos > maxCol)
            {
                maxCol = pos;
            }
            return crow;
        }

        /// <summary>
        /// 获取窗口的值控件集合
        /// </summary>
        /// <param name="src"></param>
        /// <returns></returns>
        public static ValueControls GetValueControls(Form src)
        {
            // Reads the form's OwnValueControls property by reflection, or returns null when the
            // form type has none.
            PropertyInfo p = src.GetType().GetProperty("OwnValueControls");
            if (p == null)
                return null;
            return (ValueControls)p.GetValue(src, null);
        }

        /// <summary>
        /// 初始化控件
        /// </summary>
        /// <param name="Node"></param>
        /// <param name="oContainer"></param>
        /// <param name="oArrange"></param>
        /// <param name="iRow"></param>
        /// <param name="iCol"></param>
        /// <param name="iCount"></param>
        /// <returns></returns>
        private int InitControl(XmlElement Node, Panel oContainer, ref ControlArranger oArrange, ref int iRow, ref int iCol, ref int iCount)
        {
            // Three-column version used for condition panels. It counts cells with colNum 3 and
            // adds 4 extra pixels instead of 15. Type "11" controls go through the arranger at
            // their template position instead of into a tool strip, and InitParams is applied
            // after placement.
            int pos = 0;
            int crow = 0;
            int width = 1;
            int height = 1;
            string cond = null;
            string type = Node.GetAttribute("ControlType");
            string assembly = Node.GetAttribute("Assembly");

            Control c = CreateControlInstance(assembly, type);
            XmlElement initParamsEle = null;

            foreach (System.Xml.XmlNode el in Node.ChildNodes)
            {
                switch (el.Name)
                {   //所有的mappname都忽略，
                    case "MappName":
                        break;
                    case "Condition":
                        cond = Tools.GetStringAttribute((XmlElement)el, "Value");
                        break;
                    case "Event":
                        SetEvents(c.GetType(), (XmlElement)el, ref c);
                        break;
                    case "Position":
                        pos = int.Parse(el.Attributes["Value"].Value);
                        break;
                    case "InitParams":
                        initParamsEle = (XmlElement)el;
                        break;
                    case "Crow":
                        crow = int.Parse(el.Attributes["Value"].Value);
                        break;
                    case "Width":
                        width = short.Parse(el.Attributes["Value"].Value);
                        break;
                    case "Height":
                        height = 1;
                        break;
                    case "Hidden":
                        bool hidden = IsHidden(el);
                        if (!hidden)
                            continue;
                        c.Visible = false;
                        break;
                    default:
                        SetProperty(c.GetType(), el.Name, ref c, el.Attributes["Value"].Value, "s");
                        break;
                }
            }
            if (width == 0)
            {
                c.Width = 0;
                c.Height = 0;
                c.TabIndex = 0;
                c.TabStop = false;
                oContainer.Controls.Add(c);
            }
            else
            {
                if (type != "11")
                {
                    if (!CheckCondition(cond))
                    {
                        c.Visible = false;
                    }
                    if (c.Visible)
                    {
                        int colNum = 3; //强制改为每行3列
                        // With iCount 5 and width 2, this gives row 2, column 3; since 3-1+2 > 3
                        // it wraps, iCount goes 5+2+1 = 8, and the control moves to row 3, column
                        // 1.
                        iRow = crow = 1 + (iCount - iCount % colNum) / colNum;
                        iCol = pos = (iCount) % colNum + 1;

                        if (width > 0) iCount += width > colNum ? colNum : width;
                        if (pos - 1 + width > colNum) // 如果超出控制区的列，要折行                      
                        {
                            iCount += (colNum - pos + 1);//加一个空白控件
                            crow++;
                            iRow = crow;
                            iCol = pos = 1;
                        }
                    }
                    else
                    {
                        width = 0;
                        crow = 1;
                        pos = 1;
                    }
                    // Width 1 with ControlWidth 200 gives 200 + 0 + 4 = 204.
                    c.Width = width * ControlWidth + (width - 1) * ControlSpace + 4;
                    c.Height = height * ControlHeight;
                    oArrange.AddItem(new ItemArranged(c, pos, crow, c.Width, c.Height, width));
                    oContainer.Controls.Add(c);
                    if (crow == 1 && pos == 1)//如果是在高级视图下自行刷新界面时,功能按钮不可见，则焦点放在第一个可用的控件上
                    {
                        c.Select();
                    }
                }
                else
                {
                    // Type "11" controls keep the Position and Crow read from the template and get
                    // no extra pixels.
                    c.Width = width * ControlWidth + (width - 1) * ControlSpace;
                    c.Height = height * ControlHeight;
                    oArrange.AddItem(new ItemArranged(c, pos, crow, c.Width, c.Height, width));
                    oContainer.Controls.Add(c);
                }

            }

            if (initParamsEle != null)
            {
                InitControlParam(c.GetType(), ref c, initParamsEle);
            }
            ValueControls vc = GetValueControls(sourceForm);
            vc.AddControl(c);
            if (crow > maxRow)
            {
                maxRow = crow;
            }
            if (pos > maxCol)
            {
                maxCol = pos;
            }
            return crow;
        }

        private bool IsHidden(XmlNode hiddenNode)
        {
            // Without ParameterName, only Value "1" hides. With it, Operator must also be present,
            // and the named system parameter is compared with Value: the four ordering operators
            // compare as doubles, "<>" and "!=" test case-insensitive inequality, "contains" and
            // "not contain" test substrings case-sensitively, and any other operator tests
            // case-insensitive equality. A parameter of 5 with ">" and Value 3 hides.
            string hiddenValue = hiddenNode.Attributes["Value"].Value;
            if (hiddenNode.Attributes["ParameterName"] == null)
            {
                if (hiddenValue == "1")
                    return true;
                return false;
            }
            string parameterName = hiddenNode.Attributes["ParameterName"].Value;
            string op = hiddenNode.Attributes["Operator"].Value;
            string actValue = SysPara.GetString(parameterName);
            switch (op.ToLower())
            {
                case ">":
                    return Convert.ToDouble(actValue) > Convert.ToDouble(hiddenValue);
                case "<":
                    return Convert.ToDouble(actValue) < Convert.ToDouble(hiddenValue);
                case "<=":
                    return Convert.ToDouble(actValue) <= Convert.ToDouble(hiddenValue);
                case ">=":
                    return Convert.ToDouble(actValue) >= Convert.ToDouble(hiddenValue);
                case "<>":
                case "!=":
                    return hiddenValue.ToUpper() != actValue.ToUpper();
                case "contains":
                    return actValue.Contains(hiddenValue);
                case "not contain":
                    return !actValue.Contains(hiddenValue);
                default:
                    return hiddenValue.ToUpper() == actValue.ToUpper();
            }
        }
        /// <summary>
        /// 初始化控件
        /// </summary>
        /// <param name="Node"></param>
        private void InitControl(XmlElement Node)
        {
            // Places one control by absolute coordinates directly on the form through
            // SetContionPosition, using the template's Position and Crow as given rather than a
            // cell counter; only a non-"11" control at row 1, position 1 is selected.
            int pos = 0;
            int crow = 0;
            int width = 1;
            int height = 1;

            string type = Node.GetAttribute("ControlType");
            string assembly = Node.GetAttribute("Assembly");

            Control c = CreateControlInstance(assembly, type);
            XmlElement initParamsEle = null;

            foreach (System.Xml.XmlNode el in Node.ChildNodes)
            {
                switch (el.Name)
                {   //所有的mappname都忽略，
                    case "MappName":
                        break;
                    case "Event":
                        SetEvents(c.GetType(), (XmlElement)el, ref c);
                        break;
                    case "Position":
                        pos = int.Parse(el.Attributes["Value"].Value);
                        break;
                    case "InitParams":
                        initParamsEle = (XmlElement)el;
                        break;
                    case "Crow":
                        crow = int.Parse(el.Attributes["Value"].Value);
                        break;
                    case "Width":
                        width = short.Parse(el.Attributes["Value"].Value);
                        break;
                    case "Height":
                        height = 1;
                        break;
                    default:
                        SetProperty(c.GetType(), el.Name, ref c, el.Attributes["Value"].Value, "s");
                        break;
                }
            }
            if (width == 0)
            {
                c.Width = 0;
                c.Height = 0;
                c.TabIndex = 0;
                c.TabStop = false;
                sourceForm.Controls.Add(c);
            }
            else
            {
                if (type != "11")
                {
                    c.Width = width * ControlWidth + (width - 1) * ControlSpace;

                    c.Height = height * ControlHeight;
                    SetContionPosition(pos, crow, ref c, c.GetType());
                    sourceForm.Controls.Add(c);
                    if ((crow == 1) && (pos == 1))
                    {
                        c.Select();// 如果是第一个组合框，则将焦点设置在此
                    }
                }
                else
                {
                    c.Width = width * ControlWidth + (width - 1) * ControlSpace;
                    c.Height = height * ControlHeight;
                    SetContionPosition(pos, crow, ref c, c.GetType());
                    sourceForm.Controls.Add(c);
                }
            }
            if (initParamsEle != null)
            {
                InitControlParam(c.GetType(), ref c, initParamsEle);
            }
            ValueControls vc = GetValueControls(sourceForm);
            vc.AddControl(c);

            if (crow > maxRow)
            {
                maxRow = crow;
            }
            if (pos > maxCol)
            {
                maxCol = pos;
            }
        }

        /// <summary>
        /// 根据控件的Name找对应的控件
        /// </summary>
        /// <param name="ControlName"></param>
        /// <param name="FindForm"></param>
        /// <returns></returns>
        private Control FindControl(string ControlName, Form FindForm)
        {
            // Walks the form's value controls with MoveFirst and MoveNext and returns the first
            // control whose Name matches; null comes back when the form has no collection or no
            // control matches.
            ValueControls vc = GetValueControls(FindForm);
            if (vc == null)
                return null;
            vc.MoveFirst();
            while (vc.MoveNext())
            {
                Control freshControl = vc.CurrentControl;
                if (freshControl.Name == ControlName)
                {
                    return freshControl;
                }
            }
            return null;
        }
        /// <summary>
        /// 初始化控件参数
        /// </summary>
        /// <param name="t">容器控件类型</param>
        /// <param name="c">控件引用</param>
        /// <param name="el">控件参数XML节点</param>
        private void InitControlParam(Type t, ref Control c, XmlElement el)
        {
            // 处理特殊映射
            if (el.HasAttribute("Type"))
            {
                // A Type of MAP copies a value from a control on the main form. Only when MainForm
                // is exactly frmMain, MapName and MapProperty are both non-empty, the named
                // control exists and the property reads as non-empty text is that text written
                // into Value. If any part is missing, the method returns without initialising the
                // control.
                string curType = el.Attributes["Type"].Value;
                if (curType.ToUpper().Equals("MAP"))
                {
                    if (MainForm == null || !MainForm.GetType().Equals(typeof(frmMain)))
                    {
                        return;
                    }
                    string mapName = null;
                    string mapProperty = null;
                    if (el.HasAttribute("MapName"))
                    {
                        mapName = el.Attributes["MapName"].Value;
                    }
                    else
                    {
                        return;
                    }
                    if (el.HasAttribute("MapProperty"))
                    {
                        mapProperty = el.Attributes["MapProperty"].Value;
                    }
                    else
                    {
                        return;
                    }
                    if ((mapName == null) || (mapName.Length <= 0) || (mapProperty == null) || (mapProperty.Length <= 0))
                    {
                        return;
                    }
                    Control mapControl = FindControl(mapName, MainForm);
                    if (mapControl == null)
                    {
                        return;
                    }
                    string mapValue = null;
                    try
                    {
                        mapValue = mapControl.GetType().InvokeMember(mapProperty, BindingFlags.GetProperty,
                                null, mapControl, null).ToString();
                    }
                    catch
                    {
                        mapValue = null;
                    }
                    if ((mapValue == null) || (mapValue.Length <= 0))
                    {
                        return;
                    }
                    // SetAttribute changes the template element itself, so the mapped value
                    // remains in the shared XML document.
                    el.SetAttribute("Value", mapValue);
                }
            }
            //处理系统参数
            string rt = el.OuterXml;
            // System parameter placeholders in the element's XML are replaced by
            // MatchSystemParamString, and the result is parsed into a new document. The control's
            // InitControl receives that substituted copy, not the template element.
            rt = Common.SysPara.MatchSystemParamString(rt);
            XmlDocument dom = new XmlDocument();
            dom.LoadXml(rt);
            t.InvokeMember("InitControl", BindingFlags.InvokeMethod,
                null, c, new object[] { dom.DocumentElement });
        }

        /// <summary>
        /// 设置工具栏按纽的位置
        /// </summary>
        /// <param name="nPosition"></param>
        /// <param name="nRow"></param>
        /// <param name="c"></param>
        private void SetToolbarPosition(int nPosition, int nRow, ref Control c, Type OwnerType)
        {
            // The left edge is ControlLeft plus one ToolBarWidth per earlier position: position 3
            // with width 60 and left 10 gives 130.
            int left = (nPosition - 1) * ToolBarWidth + ControlLeft;
            OwnerType.InvokeMember("Left", BindingFlags.SetProperty, null, c, new object[] { left });
            OwnerType.InvokeMember("Height", BindingFlags.SetProperty, null, c, new object[] { ToolBarHeight });
        }
        /// <summary>
        /// 设置控件的布局
        /// </summary>
        /// <param name="nPosition"></param>
        /// <param name="nRow"></param>
        /// <param name="c"></param>
        private void SetContionPosition(int nPosition, int nRow, ref Control c, Type OwnerType)
        {

            // Position 2, row 3 and ControlWidth 200 give left 1*(200+10)+10 = 220 and top
            // 32+3+2*24+5 = 88. The left value is scaled by ratio and passed through
            // Convert.ToInt16.
            int left = (nPosition - 1) * (ControlWidth + ControlSpace) + ControlLeft;
            int top = ToolBarHeight + ToolBarTop + (nRow - 1) * ControlHeight + LineHeight;
            OwnerType.InvokeMember("Top", BindingFlags.SetProperty, null, c, new object[] { top });
            OwnerType.InvokeMember("Left", BindingFlags.SetProperty, null, c, new object[] { Convert.ToInt16(left * ratio) });
        }
        /// <summary>
        /// 设置属性值
        /// </summary>
        /// <param name="OwnerType"></param>
        /// <param name="PropertyName"></param>
        /// <param name="c"></param>
        /// <param name="PropertyValue"></param>
        /// <param name="DataType"></param>
        private void SetProperty(Type OwnerType, string PropertyName, ref Control c, string PropertyValue, string DataType)
        {
            // DataType "n" parses the value as an int and "d" as a DateTime, case-insensitively;
            // both throw on bad text before the try block. Any other DataType passes the string
            // unchanged.
            object t;
            switch (DataType.ToLower())
            {
                case "n":
                    t = int.Parse(PropertyValue);
                    break;
                case "d":
                    t = DateTime.Parse(PropertyValue);
                    break;
                default:
                    t = PropertyValue;
                    break;

            }
            // Any failure in the reflective set, such as a missing property or a value of the
            // wrong type, is swallowed.
            try
            {
                OwnerType.InvokeMember(PropertyName,
                    BindingFlags.SetProperty,
                    null, c, new object[] { t });
            }
            catch
            {
            }
        }
        /// <summary>
        /// 设置事件
        /// </summary>
        /// <param name="OwnerType"></param>
        /// <param name="EventNode"></param>
        /// <param name="c"></param>
        private void SetEvents(Type OwnerType, XmlElement EventNode, ref Control c)
        {
            // Each child names an event of the control in its Value attribute; when its Condition
            // passes, that event is bound to AllControlEventHandler, so every configured event
            // goes through HandleEvent.
            foreach (XmlElement EventMethod in EventNode.ChildNodes)
            {
                string Methodname = EventMethod.GetAttribute( "Value").ToString();
                string cond = EventMethod.GetAttribute( "Condition");
                bool needExe = true;
                if (cond != null && cond.Length > 0)
                {
                    needExe = CheckCondition(cond);
                }
                // A failing Condition returns from the whole method, so children after it under
                // the same Event node are not bound either.
                if (!needExe)
                {
                    return;
                }
                // Names that are not events of the control type are skipped. The event's delegate
                // type must be compatible with AllControlEventHandler's (object, gerenalEventAgrs)
                // signature.
                EventInfo tEvent = OwnerType.GetEvent(Methodname);
                if (tEvent != null)
                {
                    Type m_type = tEvent.EventHandlerType;
                    tEvent.AddEventHandler(c, Delegate.CreateDelegate(m_type, this,  "AllControlEventHandler"));
                }
            }
        }

        /// <summary>
        /// 所有控件事件的处理函数
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void AllControlEventHandler(object sender, gerenalEventAgrs e)
        {
            // A new HandleEvent, given this instance, is created for every event and does the
            // actual handling.
            HandleEvent h = new HandleEvent(this);
            h.DealAllEvents(sender, e);
            h = null; //脏活累活都交给了HandleEvent，Init类只是起一个转发的作用，虽然简单，但还是很重要。
        }

        /// <summary>
        /// 页码发生变化时的操作
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void PageNumberChanged(object sender, EventArgs e)
        {
            // Reruns the main form's ExecuteQuery by reflection; the form must expose that method.
            oMainForm.GetType().InvokeMember("ExecuteQuery", BindingFlags.InvokeMethod, null, oMainForm, null);
        }
        /// <summary>
        /// 每页显示容量发生变化时的操作
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void PageSizeChanged(object sender, gerenalEventAgrs e)
        {
            // Copies the grid's new PageSize to the main form, converting it through its string
            // form, then reruns the query so the page is fetched again at the new size.
            int iSize = System.Convert.ToInt32(listGrid.GetType().InvokeMember("PageSize", BindingFlags.GetProperty, null, listGrid, null).ToString());
            oMainForm.GetType().InvokeMember("PageSize", BindingFlags.SetProperty, null, oMainForm, new object[] { iSize });
            oMainForm.GetType().InvokeMember("ExecuteQuery", BindingFlags.InvokeMethod, null, oMainForm, null);

        }

        private ContentAlignment Align(string v)
        {
            // "R" and "L", in either case, map to middle right and middle left; anything else is
            // centred.
            switch (v.ToUpper())
            {
                case "R":
                    return ContentAlignment.MiddleRight;
                case "L":
                    return ContentAlignment.MiddleLeft;
                default:
                    return ContentAlignment.MiddleCenter;
            }
        }

        private Image LoadImage(string url)
        {
            return Image.FromFile(url);
        }

        /// <summary>
        /// 拼接图标文件路径例如 A080.ico
        /// </summary>
        /// <param name="imageName"></param>
        /// <returns></returns>
        private string GetIconFilePath(string imageName)
        {
            // Builds RootDirectory\ImageDirectory\name.ico. Because ".ico" is appended, the name
            // must be given without its extension.
            return string.Format(@"{0}\{1}\{2}.ico",AppConfig.Instance.RootDirectory,ApplicationConstraints.ImageDirectory,imageName);

        }
        private Bitmap GetImage(string name)
        {
            string path;

            // Returns the icon at that path converted to a bitmap, or null when the file is
            // absent.
            path = GetIconFilePath(name);
            if (!File.Exists(path))
            {
                return null;
            }
            Icon icon = new Icon(path);
            return icon.ToBitmap();
        }

        /// <summary>
        /// 提交数据时是否保存
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void srcForm_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // For forms whose type name contains frmMain or frmDetail, the user is asked before
            // closing when HasChanged is true and HasSaved is false. Answering No cancels the
            // close.
            string s = sender.GetType().ToString();
            if (s.IndexOf("frmMain") >= 0 || s.IndexOf("frmDetail") >= 0)
            {
                bool Haschange = (bool)sourceForm.GetType().InvokeMember("HasChanged", BindingFlags.GetProperty, null, sourceForm, null);
                bool HasSaved = (bool)sourceForm.GetType().InvokeMember("HasSaved", BindingFlags.GetProperty, null, sourceForm, null);//经过commands类计算后得到Message
                if (Haschange && !HasSaved && RetailMessageBox.ShowQuestion(UFIDA_Retail_Components.RES_STR_INFO_0152) == System.Windows.Forms.DialogResult.No)
                {
                    e.Cancel = true;
                    return;
                }
            }
            // Every close that is not cancelled sets the form's DialogResult to Cancel.
            sourceForm.DialogResult = DialogResult.Cancel;
        }

        /// <summary>
        /// 向xmlfile中添加储值卡贮藏列表的文件
        /// </summary>
        /// <param name="node"></param>
        /// <returns></returns>
        private void  SetXmlFileForSavingCardNO(XmlNode node)
        {
            // Runs only when the root has a ShowSavingCardNO attribute and IsStoredCard is on. The
            // first Band anywhere in the document is reused, so a parent Band from the
            // serial-number step serves here. Without one, every Field in the document moves into
            // a new Band under DataGrid, keyed by DetailPrimaryKey, which must exist.
            XmlNode xmlAttributeNode = node.Attributes["ShowSavingCardNO"];
            if (xmlAttributeNode != null)
            {
                if (SysPara.GetBoolean("IsStoredCard"))
                {
                    //目标节点
                    XmlNode targetNode = node.SelectSingleNode("DataGrid");
                    //源节点
                    XmlNodeList sourceNodes = node.SelectNodes("//Field");
                    //找到是否有band节点
                    XmlNode bandNode = node.SelectSingleNode("//Band");
                    if (bandNode == null)
                    {
                        bandNode = node.OwnerDocument.CreateElement("Band");
                        XmlAttribute bandAttribute = bandNode.OwnerDocument.CreateAttribute("PrimaryKey");
                        if (node.Attributes["DetailPrimaryKey"] == null)
                        {
                            throw new Exception(UFIDA_Retail_Components.RES_STR_INFO_0153);
                        }
                        bandAttribute.Value = node.Attributes["DetailPrimaryKey"].Value;
                        bandNode.Attributes.Append(bandAttribute);
                        foreach (XmlNode node2 in sourceNodes)
                        {
                            bandNode.AppendChild(node2);
                        }
                        targetNode.AppendChild(bandNode);
                    }
                    //
                    //创建新节点
                    XmlNode tempNode1 = node.OwnerDocument.CreateElement("Band");
                    //复制field节点
                    XmlNode tempNode2 = sourceNodes[0].Clone();
                    // The child Band is keyed by fchrReceiptDetailID and linked to the parent
                    // Band's PrimaryKey through ForeignKey. The first Field is cloned three times,
                    // so it must carry Caption, MappingName, DataType, Hidden, Format, Width and
                    // Align. The clones give two hidden key columns and one visible 100-pixel text
                    // column mapped to fchrSCNO.
                    XmlAttribute a1 = tempNode1.OwnerDocument.CreateAttribute("TableName");
                    a1.Value = ApplicationConstraints.SavingCardNOTableName;
                    tempNode1.Attributes.Append(a1);
                    XmlAttribute a2 = tempNode1.OwnerDocument.CreateAttribute("PrimaryKey");
                    a2.Value = "fchrReceiptDetailID";
                    tempNode1.Attributes.Append(a2);
                    XmlAttribute a3 = tempNode1.OwnerDocument.CreateAttribute("ForeignKey");
                    a3.Value = bandNode.Attributes["PrimaryKey"].Value;
                    tempNode1.Attributes.Append(a3);
                    //复制单据号
                    tempNode2.Attributes["Caption"].Value = "fchrReceiptID";
                    tempNode2.Attributes["MappingName"].Value = "fchrReceiptID";
                    tempNode2.Attributes["DataType"].Value = "G";
                    tempNode2.Attributes["Hidden"].Value = "1";
                    tempNode1.AppendChild(tempNode2);
                    //
                    //复制明细ID
                    XmlNode tempNode3 = sourceNodes[0].Clone();
                    tempNode3.Attributes["Caption"].Value = "fchrReceiptDetailID";
                    tempNode3.Attributes["MappingName"].Value = "fchrReceiptDetailID";
                    tempNode3.Attributes["DataType"].Value = "G";
                    tempNode3.Attributes["Hidden"].Value = "1";
                    tempNode1.AppendChild(tempNode3);
                    //复制储值卡号
                    XmlNode tempNode4 = sourceNodes[0].Clone();
                    tempNode4.Attributes["Caption"].Value = "储值卡号";
                    tempNode4.Attributes["MappingName"].Value = "fchrSCNO";
                    tempNode4.Attributes["DataType"].Value = "T";
                    tempNode4.Attributes["Format"].Value = "";
                    tempNode4.Attributes["Width"].Value = "100";
                    tempNode4.Attributes["Align"].Value = "0";
                    tempNode4.Attributes["Hidden"].Value = "0";
                    tempNode1.AppendChild(tempNode4);
                    ////
                    targetNode.AppendChild(tempNode1);
                }
            }
        }

        /// <summary>
        /// 向xmlfile中添加礼券列表的文件
        /// </summary>
        /// <param name="node"></param>
        /// <returns></returns>
        private void SetXmlFileForGiftTokenNO(XmlNode node)
        {
            // Same construction as the saving card step, gated by ShowGiftTokenNO and IsGiftToken.
            // Its child Band uses UnSerialGiftToKenNoTableName, and its visible column is mapped
            // to fchrGTNO. It reuses the first Band already in the document and appends its own
            // child Band next to the others.
            XmlNode xmlAttributeNode = node.Attributes["ShowGiftTokenNO"];
            if (xmlAttributeNode != null)
            {
                if (SysPara.GetBoolean("IsGiftToken"))
                {
                    //目标节点
                    XmlNode targetNode = node.SelectSingleNode("DataGrid");
                    //源节点
                    XmlNodeList sourceNodes = node.SelectNodes("//Field");
                    //找到是否有band节点
                    XmlNode bandNode = node.SelectSingleNode("//Band");
                    if (bandNode == null)
                    {
                        bandNode = node.OwnerDocument.CreateElement("Band");
                        XmlAttribute bandAttribute = bandNode.OwnerDocument.CreateAttribute("PrimaryKey");
                        if (node.Attributes["DetailPrimaryKey"] == null)
                        {
                            throw new Exception(UFIDA_Retail_Components.RES_STR_INFO_0153);
                        }
                        bandAttribute.Value = node.Attributes["DetailPrimaryKey"].Value;
                        bandNode.Attributes.Append(bandAttribute);
                        foreach (XmlNode node2 in sourceNodes)
                        {
                            bandNode.AppendChild(node2);
                        }
                        targetNode.AppendChild(bandNode);
                    }
                    //
                    //创建新节点
                    XmlNode tempNode1 = node.OwnerDocument.CreateElement("Band");
                    //复制field节点
                    XmlNode tempNode2 = sourceNodes[0].Clone();
                    XmlAttribute a1 = tempNode1.OwnerDocument.CreateAttribute("TableName");
                    a1.Value = ApplicationConstraints.UnSerialGiftToKenNoTableName;
                    tempNode1.Attributes.Append(a1);
                    XmlAttribute a2 = tempNode1.OwnerDocument.CreateAttribute("PrimaryKey");
                    a2.Value = "fchrReceiptDetailID";
                    tempNode1.Attributes.Append(a2);
                    XmlAttribute a3 = tempNode1.OwnerDocument.CreateAttribute("ForeignKey");
                    a3.Value = bandNode.Attributes["PrimaryKey"].Value;
                    tempNode1.Attributes.Append(a3);
                    //复制单据号
                    tempNode2.Attributes["Caption"].Value = "fchrReceiptID";
                    tempNode2.Attributes["MappingName"].Value = "fchrReceiptID";
                    tempNode2.Attributes["DataType"].Value = "G";
                    tempNode2.Attributes["Hidden"].Value = "1";
                    tempNode1.AppendChild(tempNode2);
                    //
                    //复制明细ID
                    XmlNode tempNode3 = sourceNodes[0].Clone();
                    tempNode3.Attributes["Caption"].Value = "fchrReceiptDetailID";
                    tempNode3.Attributes["MappingName"].Value = "fchrReceiptDetailID";
                    tempNode3.Attributes["DataType"].Value = "G";
                    tempNode3.Attributes["Hidden"].Value = "1";
                    tempNode1.AppendChild(tempNode3);
                    //复制串号
                    XmlNode tempNode4 = sourceNodes[0].Clone();
                    tempNode4.Attributes["Caption"].Value = "礼券号码";
                    tempNode4.Attributes["MappingName"].Value = "fchrGTNO";
                    tempNode4.Attributes["DataType"].Value = "T";
                    tempNode4.Attributes["Format"].Value = "";
                    tempNode4.Attributes["Width"].Value = "100";
                    tempNode4.Attributes["Align"].Value = "0";
                    tempNode4.Attributes["Hidden"].Value = "0";
                    tempNode1.AppendChild(tempNode4);
                    ////
                    targetNode.AppendChild(tempNode1);
                }
            }
        }

        /// <summary>
        /// 向xmlfile中添加输入序列号的文件
        /// </summary>
        /// <param name="node"></param>
        /// <returns></returns>
        private void SetXmlFileForSerialNO(XmlNode node)
        {
            // Gated by ShowSerialNO and IsSerialNO. Unlike the other two steps, it always creates
            // the parent Band, moving only DataGrid's own Field children into it, keyed by
            // DetailPrimaryKey. DataGrid needs at least one Field to clone.
            XmlNode xmlAttributeNode = node.Attributes["ShowSerialNO"];
            if (xmlAttributeNode != null)
            {
                if (SysPara.GetBoolean("IsSerialNO"))
                {
                    //目标节点
                    XmlNode targetNode = node.SelectSingleNode("DataGrid");
                    //源节点
                    XmlNodeList sourceNodes = node.SelectNodes("DataGrid/Field");
                    //
                    XmlNode bandNode = node.OwnerDocument.CreateElement("Band");
                    XmlAttribute bandAttribute = bandNode.OwnerDocument.CreateAttribute("PrimaryKey");
                    if (node.Attributes["DetailPrimaryKey"] == null)
                    {
                        throw new Exception(UFIDA_Retail_Components.RES_STR_INFO_0153);
                    }
                    bandAttribute.Value = node.Attributes["DetailPrimaryKey"].Value;
                    bandNode.Attributes.Append(bandAttribute);
                    foreach (XmlNode node2 in sourceNodes)
                    {
                        bandNode.AppendChild(node2);
                    }
                    targetNode.AppendChild(bandNode);
                    //创建新节点
                    XmlNode tempNode1 = node.OwnerDocument.CreateElement("Band");
                    //复制field节点
                    XmlNode tempNode2 = sourceNodes[0].Clone();
                    // The child Band uses SerialNoTableName, with fchrReceiptDetailID as key and
                    // the parent key as ForeignKey. It holds the same two hidden key columns plus
                    // a visible fchrSN text column whose caption comes from the resources.
                    XmlAttribute a1 = tempNode1.OwnerDocument.CreateAttribute("PrimaryKey");
                    a1.Value = "fchrReceiptDetailID";
                    tempNode1.Attributes.Append(a1);
                    //
                    XmlAttribute a2 = tempNode1.OwnerDocument.CreateAttribute("TableName");
                    a2.Value = ApplicationConstraints.SerialNoTableName;
                    tempNode1.Attributes.Append(a2);
                    XmlAttribute a3 = tempNode1.OwnerDocument.CreateAttribute("ForeignKey");
                    a3.Value = bandNode.Attributes["PrimaryKey"].Value;
                    tempNode1.Attributes.Append(a3);
                    //复制单据号
                    tempNode2.Attributes["Caption"].Value = "fchrReceiptID";
                    tempNode2.Attributes["MappingName"].Value = "fchrReceiptID";
                    tempNode2.Attributes["DataType"].Value = "G";
                    tempNode2.Attributes["Hidden"].Value = "1";
                    tempNode1.AppendChild(tempNode2);

                    //复制明细ID
                    XmlNode tempNode3 = sourceNodes[0].Clone();
                    tempNode3.Attributes["Caption"].Value = "fchrReceiptDetailID";
                    tempNode3.Attributes["MappingName"].Value = "fchrReceiptDetailID";
                    tempNode3.Attributes["DataType"].Value = "G";
                    tempNode3.Attributes["Hidden"].Value = "1";
                    tempNode1.AppendChild(tempNode3);
                    //复制串号
                    XmlNode tempNode4 = sourceNodes[0].Clone();
                    tempNode4.Attributes["Caption"].Value = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_fchrSN_HeaderText;
                    tempNode4.Attributes["MappingName"].Value = "fchrSN";
                    tempNode4.Attributes["DataType"].Value = "T";
                    tempNode4.Attributes["Format"].Value = "";
                    tempNode4.Attributes["Width"].Value = "100";
                    tempNode4.Attributes["Align"].Value = "0";
                    tempNode4.Attributes["Hidden"].Value = "0";
                    tempNode1.AppendChild(tempNode4);
                    ////
                    targetNode.AppendChild(tempNode1);
                }

            }
        }

        /// <summary>
        /// 根据查看功能查看到相应的单据
        /// </summary>
        /// <param name="node"></param>
        private void SetXmlFileForManyDimension(XmlNode node)
        {
            // Finds the toolbar Control whose ToolTips Value equals the literal in the XPath, then
            // looks up that button's onClick handler under Events for its ReceiptTemplateName. A
            // template without that handler returns unchanged, except one list template recognised
            // by its file path, which gets a fixed receipt template id.
            string receiptTemplateID = string.Empty;
            XmlNode toolBarNode = node.SelectSingleNode("ToolBar/Control[./ToolTips[@Value='查看']]");
            if (toolBarNode != null)
            {
                XmlNode controlNameNode = toolBarNode.SelectSingleNode("Name");
                // The button must have a Name child, since its Value is inserted into the Events
                // path; an empty ReceiptTemplateName throws.
                XmlNode templateIDNode = node.SelectSingleNode(string.Format("Events/MainControl/ControlName[@Value='{0}']/onClick/执行函数/ReceiptTemplateName",controlNameNode.Attributes["Value"].Value));
                if (templateIDNode == null)
                {
                    if (node.BaseURI.Contains("列表_其他入库单列表_W"))
                    {
                        receiptTemplateID = "单据_其他入库单_R";
                    }
                    else
                        return;
                }
                else
                {
                    receiptTemplateID = templateIDNode.Attributes["Value"].Value;
                    if (string.IsNullOrEmpty(receiptTemplateID))
                    {
                        throw new Exception(UFIDA_Retail_Components.RES_STR_INFO_0155);
                    }
                }

                //目标节点
                XmlNode targetNode = node.SelectSingleNode("ListGrid");
                //源节点
                XmlNodeList sourceNodes = node.SelectNodes("ListGrid/Field");
                //
                XmlNode bandNode = node.OwnerDocument.CreateElement("Band");
                // The list's own Field children move into a parent Band keyed by the root's
                // PrimaryKey attribute, which must be present.
                XmlAttribute bandAttribute = bandNode.OwnerDocument.CreateAttribute("PrimaryKey");
                if (node.Attributes["PrimaryKey"] == null)
                {
                    throw new Exception(UFIDA_Retail_Components.RES_STR_INFO_0156);
                }
                bandAttribute.Value = node.Attributes["PrimaryKey"].Value;
                bandNode.Attributes.Append(bandAttribute);
                foreach (XmlNode node2 in sourceNodes)
                {
                    bandNode.AppendChild(node2);
                }
                targetNode.AppendChild(bandNode);
                //取得目标template的band节点
                XmlDocument targetDoc = new XmlDocument();
                // The receipt template is loaded from DataPath\xml\Receipt\<id>.xml, and its
                // DataGrid Field elements are moved into a new Band in that document.
                string path = System.IO.Path.Combine(SysPara.GetString("DataPath"), string.Format("xml\\Receipt\\{0}.xml", receiptTemplateID));
                targetDoc = Tools.LoadXml(path, true);
                sourceNodes = targetDoc.SelectNodes("Data/DataGrid/Field");
                //创建新的band节点
                XmlNode newBandNode = targetDoc.CreateElement("Band");
                foreach (XmlNode node2 in sourceNodes)
                {
                    newBandNode.AppendChild(node2);
                }
                // ImportNode copies the Band and its fields deeply into this document. The copy
                // gets a PrimaryKey from the receipt root's MainPrimaryKey, which must exist, and
                // is appended to ListGrid as a second Band after the list's own.
                XmlNode extractBandnode = node.OwnerDocument.ImportNode(newBandNode, true);
                bandAttribute = extractBandnode.OwnerDocument.CreateAttribute("PrimaryKey");
                if (targetDoc.SelectSingleNode("/Data").Attributes["MainPrimaryKey"] == null)
                {
                    throw new Exception(UFIDA_Retail_Components.RES_STR_INFO_0157);
                }
                bandAttribute.Value = targetDoc.SelectSingleNode("/Data").Attributes["MainPrimaryKey"].Value;
                extractBandnode.Attributes.Append(bandAttribute);

                targetNode.AppendChild(extractBandnode);
            }
        }
    }
}
