/*
 * Hosts a voucher screen whose layout, data link, printing and close behaviour all come from an
 * XML template read from the DataPath's xml\Receipt folder. InitForm loads that template and may
 * rewrite it. It then builds the controls through Init and wires a PrintProcess and the form
 * events, and the constructors restore the template caption afterwards. ExecuteQuery sends the
 * inherited sWhereAs condition to SQLSource. It either rebinds a paged list grid or merges new
 * detail rows into the detail grid, skipping rows whose fchrvipconsumerid is already there. A
 * single FrmLocate window drives LocateDataGrid to select the nth matching detail row.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.DataAccess;

using System.Data;

namespace UFIDA.Retail.Components
{
    public class FrmVoucher : UFIDA.Retail.Components.FrmBase
    {
        /// <summary>
        /// Read from the template's CloseWithoutAsk attribute; when true, CanClose returns true
        /// without checking HasChanged or prompting.
        /// </summary>
        bool closeWithoutAsk = false;
        /// <summary>
        /// Read from the CustomClosingEvent attribute; when true, InitForm also loads
        /// closeButtonName and attaches FrmVoucher_FormClosing.
        /// </summary>
        bool customClosingEvent = false;
        /// <summary>
        /// Name of the control FrmVoucher_FormClosing clicks; it is loaded only when
        /// customClosingEvent is true and otherwise stays null.
        /// </summary>
        string closeButtonName = null;
        /// <summary>
        /// The one open locate window, or null. ShowLocateForm creates it only while this is null,
        /// and both CloseLocateForm and the window's Closed handler reset it.
        /// </summary>
        FrmLocate locateForm = null;

        /// <summary>
        /// Set around the close button's PerformClick so that a FormClosing raised again during
        /// that click returns at once instead of clicking again.
        /// </summary>
        bool isClosing = false;
        public bool IsClosing { get { return isClosing; } set { isClosing = value; } }

        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// 每页显示行数
        /// </summary>
        private int iPageSize = 20;

        private string strMainPrimaryKey = string.Empty;
        private string strDetailPrimaryKey = string.Empty;

        /// <summary>
        /// FrmVoucher 构造方法
        /// 根据父窗体、配置文件指示器和当前单据类型，来创建一个新的当前对象实例。
        /// </summary>
        /// <param name="parentForm">父窗体。</param>
        /// <param name="TemplateID">标识当前对象的配置文件的指示器。</param>
        /// <param name="AddOrLookup">当前打开的单据的类型，详见 ApplicationConstraints.XXX</param>
        public FrmVoucher(System.Windows.Forms.Form parentForm, string TemplateID, int AddOrLookup) : base (parentForm,TemplateID,AddOrLookup) {
            //
            // Required for Windows Form Designer support
            //
            string caption = Text; // the template's caption, which the base constructor's InitForm set
            InitializeComponent();
            ApplyUIText();
            CustomApplyUIText();
            // InitializeComponent and ApplyUIText each overwrite Text with a fixed string, so the
            // saved template caption is put back last.
            Text = caption;
            this.ParentForm = parentForm;
        }

        /// <summary>
        /// Same sequence as the three-argument constructor, minus the ParentForm assignment.
        /// </summary>
        public FrmVoucher(System.Windows.Forms.Form ParentForm, string TemplateID) : base (ParentForm,TemplateID) {
            //
            // Required for Windows Form Designer support
            //
            string caption = Text; // the template's caption, which the base constructor's InitForm set
            InitializeComponent();
            ApplyUIText();
            CustomApplyUIText();
            Text = caption;
        }

        /// <summary>
        /// 主表主键
        /// </summary>
        public string MainPrimaryKey
        {
            get { return strMainPrimaryKey; }
            set { strMainPrimaryKey = value; }
        }

        /// <summary>
        /// 明细表主键
        /// </summary>
        public string DetailPrimaryKey
        {
            get { return strDetailPrimaryKey; }
            set { strDetailPrimaryKey = value; }
        }

        /// <summary>
        /// 页面初始化。
        /// </summary>
        /// <param name="TemplateID">配置文件名称。</param>
        /// <returns>true --成功 false --不成功</returns>
        protected override bool InitForm(System.Windows.Forms.Form ParentForm, string TemplateID)
        {
            // This overload passes AddOrLookup 0 to the full InitForm.
            return this.InitForm(ParentForm, TemplateID, 0);
        }

        /// <summary>
        /// 页面初始化。
        /// </summary>
        /// <param name="TemplateID">配置文件名称。</param>
        /// <param name="AddOrLookup">是新增还是本地查询。</param>
        /// <returns>true --成功 false --不成功</returns>
        protected override bool InitForm(System.Windows.Forms.Form ParentForm, string TemplateID, int AddOrLookup)
        {
            this.ParentForm = ParentForm;
            this.sTemplateID = TemplateID;
            this.nAddOrLookup = AddOrLookup;
            XmlDocument xmlDoc = new XmlDocument();

            try
            {
                // The path is DataPath + \xml\Receipt\ + TemplateID + .xml; for TemplateID R01
                // that ends in \xml\Receipt\R01.xml.
                string sFileFullPath = SysPara.GetSysPara("DataPath") + "\\xml\\Receipt\\"  + TemplateID + ".xml";
                xmlDoc = Tools.LoadXml(sFileFullPath, true);
                // TemplateID and AddOrLookup are stamped onto the root element, so the
                // ConfigDocument call and Init, which both receive this document, see them as
                // attributes.
                xmlDoc.DocumentElement.SetAttribute("TemplateID", TemplateID);
                xmlDoc.DocumentElement.SetAttribute("AddOrLookup", nAddOrLookup.ToString());

                // DataSourceLink names the data template that ExecuteQuery sends as TemplateName
                // in every query.
                sDataSourceLinkID = xmlDoc.DocumentElement.GetAttribute("DataSourceLink");

                #region 特殊配置文件支持
                // When a ConfigDocument node exists, HandleEventHelper.CallMethod gets that node
                // and the loaded document, and its result must be an XmlDocument that replaces it.
                // A null or non-XmlDocument result shows an error, and initialisation stops with
                // false.
                System.Xml.XmlNode configNode = xmlDoc.DocumentElement.SelectSingleNode("ConfigDocument");
                if (configNode != null)
                {
                    System.Xml.XmlDocument docChanged = HandleEventHelper.CallMethod(configNode, new object[] { xmlDoc }) as System.Xml.XmlDocument;
                    if (docChanged == null)
                    {
                        RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0224);
                        return false;
                    }
                    xmlDoc = docChanged;
                }
                #endregion // 特殊配置文件支持
            }
            catch (Exception ex)
            {
                // Any failure while loading or rewriting the template is shown in a message box
                // and in the status bar. InitForm then returns false before Init, printing or
                // events are set up.
                RetailMessageBox.ShowError(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0237, TemplateID, ex.Message));
                this.SetStatusText(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0238, ex.Message), StatusMessageType.Error);
                return false;
            }

            // Init builds the "Main" layout from the final document; its DGrid, ListGrid and
            // PrintColumnWidth are read only after BuildForm.
            this.Init = new Init(ParentForm, this, xmlDoc);
            Init.BuildForm("Main");

            printModel = new PrintModel();
            printModel.XsltFile = UFIDA.Retail.Common.Tools.GetStringAttribute(xmlDoc.DocumentElement, "PrintXsl");
            printModel.TemplateFile = UFIDA.Retail.Common.Tools.GetStringAttribute(xmlDoc.DocumentElement, "PrintTemplate");
            printModel.PrintType = UFIDA.Retail.Common.Tools.GetStringAttribute(xmlDoc.DocumentElement, "PrintType");
            printModel.PrintWidth = Init.PrintColumnWidth;
            // The detail grid takes priority for printing. The list grid is used only when there
            // is no detail grid, and its as-cast leaves DataGrid null if it is not an ExUltraGrid.
            if (Init.DGrid != null)
            {
                printModel.DataGrid = Init.DGrid;
            }
            else if (Init.ListGrid != null)
            {
                printModel.DataGrid = Init.ListGrid as ExUltraGrid;
            }
            printModel.PrintForm = this;

            this.printProcess = new PrintProcess(printModel);

            closeWithoutAsk = UFIDA.Retail.Common.Tools.GetBoolAttribute(xmlDoc.DocumentElement, "CloseWithoutAsk");
            customClosingEvent = UFIDA.Retail.Common.Tools.GetBoolAttribute(xmlDoc.DocumentElement, "CustomClosingEvent");
            // The custom closing handler is attached only here, so templates without
            // CustomClosingEvent keep the default close path apart from CanClose.
            if (customClosingEvent)
            {
                closeButtonName = UFIDA.Retail.Common.Tools.GetStringAttribute(xmlDoc.DocumentElement, "CloseButtonName");
                this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(FrmVoucher_FormClosing);
            }


            // Template-defined form events are attached last, after BuildForm has created the
            // controls.
            UFIDA.Retail.Components.HandleEventHelper.InitFormEvents(this, xmlDoc.DocumentElement);
            return true;
        }


        /// <summary>
        /// 判断行是否已添加到目标行集合中
        /// </summary>
        /// <param name="drFrom">数据行</param>
        /// <returns>行已添加返回true,没有返回false</returns>
        private bool IsRowAdded(DataRow drFrom, DataTable dtTarget)
        {
            // The check keys on the fchrvipconsumerid column. It answers true, meaning skip,
            // whenever it cannot decide: a null table or row, the column missing from either
            // table, or an empty ID. It answers false only for a non-empty ID that no target row
            // has, so ExecuteQuery never merges rows without an ID.
            string sIDENTITYID = "fchrvipconsumerid";
            bool isAdded = true;
            if (dtTarget == null || drFrom == null || drFrom.Table == null)
            {
                return isAdded;
            }
            if (!dtTarget.Columns.Contains(sIDENTITYID))
            {
                return isAdded;
            }
            if (!drFrom.Table.Columns.Contains(sIDENTITYID))
            {
                return isAdded;
            }
            string sID = drFrom[sIDENTITYID].ToString();
            if (sID == null || sID.Length <= 0)
            {
                return isAdded;
            }
            // Single quotes are doubled for the Select filter, so the ID O'Neil becomes
            // fchrvipconsumerid='O''Neil'.
            DataRow[] drs = dtTarget.Select(sIDENTITYID + "=" + "'" + sID.Replace("'", "''") + "'");
            if (drs.Length <= 0)
            {
                isAdded = false;
            }
            return isAdded;
        }


        /// <summary>
        /// Any open locate window is closed first, even when closing is then refused. Unchanged
        /// forms and CloseWithoutAsk templates close without a prompt. Otherwise only a No answer
        /// keeps the form open; any other answer lets it close.
        /// </summary>
        public override bool CanClose()
        {
            CloseLocateForm();

            if (closeWithoutAsk)
            {
                return true;
            }

            if (!this.HasChanged)
            {
                return true;
            }
            string strMessage = String.Format(UFIDA_Retail_Components.RES_STR_INFO_0239, this.Text);
            DialogResult Result = RetailMessageBox.ShowQuestion(strMessage);
            if (Result == DialogResult.No)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// 根据当前查询条件做查询，并绑定到列表或明细。
        /// </summary>
        public void ExecuteQuery()
        {
            string sXmlStr = "";
            string strResult = "";
            DataTable dtDetail = null;

            #region 查询当前单据

            // A list grid takes priority over a detail grid, and with neither nothing is queried.
            // The list grid is driven entirely through reflection, so it needs members named
            // CurrentPage, DataSource and DataBind.
            if (Init.ListGrid != null)
            {
                //取其类型。
                Type tran = Init.ListGrid.GetType();

                DataSet dsData = new DataSet();

                string pageIndex = tran.InvokeMember("CurrentPage", System.Reflection.BindingFlags.GetProperty, null, Init.ListGrid, null).ToString();
                // The request is a Data element carrying PageSize iPageSize (20), the page index
                // and the DataSourceLink template name, with sWhereAs as its inner text. A
                // CurrentPage of "0" is sent as PageIndex 1; any other value is sent unchanged.
                sXmlStr = "<Data ParentCondition=' 1=1 ' PageSize=\"" + iPageSize + "\"  PageIndex=\"" + (pageIndex == "0" || pageIndex == "0" ? "1" : pageIndex) + "\" TemplateName='" + this.sDataSourceLinkID + "' >" + sWhereAs + "</Data>";
                XmlDocument XmlDoc = new XmlDocument();
                XmlDoc.LoadXml(sXmlStr);
                try
                {
                    UFIDA.Retail.DataAccess.SQLSource sqlTrack = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
                    sqlTrack.GetReferData(XmlDoc.DocumentElement.OuterXml, dsData, out strResult);
                }
                catch (Exception ex)
                {
                    // A failed query shows a warning and returns before rebinding, so the grid
                    // keeps its current data.
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0228 + ex.Message);
                    strResult = ex.Message;
                    return;
                }

                try
                {
                    //绑定主表DataGrid                
                    tran.InvokeMember("DataSource", System.Reflection.BindingFlags.SetProperty, null, Init.ListGrid, new object[] { dsData });
                    tran.InvokeMember("DataBind", System.Reflection.BindingFlags.InvokeMethod, null, Init.ListGrid, null);
                }
                catch (Exception ex)
                {
                    RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0229 + ex.Message);
                }


            }
            else if (Init.DGrid != null)
            {
                DataSet dsData = new DataSet();

                // The detail branch asks for a single page of 10000 rows and takes the detail
                // table from the returned DataSet.
                sXmlStr = "<Data ParentCondition=' 1=1 ' PageSize=\"" + 10000 + "\"  PageIndex=\"" + 1 + "\" TemplateName='" + this.sDataSourceLinkID + "' >" + sWhereAs + "</Data>";
                XmlDocument XmlDoc = new XmlDocument();
                XmlDoc.LoadXml(sXmlStr);
                try
                {
                    UFIDA.Retail.DataAccess.SQLSource sqlTrack = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
                    sqlTrack.GetReferData(XmlDoc.DocumentElement.OuterXml, dsData, out strResult);
                    dtDetail = dsData.Tables[ApplicationConstraints.DetailTableName];

                }
                catch (Exception ex)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0228 + ex.Message);
                    strResult = ex.Message;
                    return;
                }

                try
                {
                    //绑定表头表体相关Grid
                    HandleEvent he = new HandleEvent(this.Init);
                    // New rows are added to the grid's own table instead of rebinding, so rows
                    // already in the grid stay as they are.
                    DataTable gridDataTable = he.GetDetailTableFromGrid(Init.DGrid);


                    bool isAdded = false;
                    foreach (DataRow drTmp in dtDetail.Rows)
                    {
                        if (this.IsRowAdded(drTmp, gridDataTable))
                        {
                            continue;
                        }
                        DataRow drTarget = gridDataTable.NewRow();
                        // Columns are matched by name ignoring case, and source columns the grid
                        // lacks are dropped. A row is added only if at least one column matched.
                        // For example, source columns FCHRVIPCONSUMERID and CExtra against a grid
                        // column fchrvipconsumerid copy only the ID, and the row is added.
                        foreach (DataColumn col in dtDetail.Columns)
                        {
                            foreach (DataColumn dc in gridDataTable.Columns)
                            {
                                if (dc.ColumnName.ToLower().Equals(col.ColumnName.ToLower()))
                                {
                                    drTarget[dc] = drTmp[col];
                                    isAdded = true;
                                    break;
                                }
                            }
                        }

                        if (isAdded)
                        {
                            gridDataTable.Rows.Add(drTarget);
                            // Resetting the flag after each add makes the next row prove its own
                            // match.
                            isAdded = false;
                        }
                    }
                }
                catch (Exception ex)
                {
                    RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0229 + ex.Message);
                }
            }

            #endregion //查询当前单据
        }

        /// <summary>
        /// 审核完后绑定单据。
        /// </summary>
        /// <param name="dsSource"></param>
        public void BindDetail(DataSet dsSource) {
            // The detail grid is rebound to the detail table of the given DataSet. The DataView
            // behind its CurrencyManager then refuses new and deleted rows; AllowEdit is left as
            // it is.
            this.Init.DGrid.DataSource = dsSource;
            this.Init.DGrid.DataMember = ApplicationConstraints.DetailTableName;
            System.Windows.Forms.CurrencyManager cm = (CurrencyManager)this.BindingContext[this.Init.DGrid.DataSource, this.Init.DGrid.DataMember];
            ((DataView)cm.List).AllowNew = false;
            ((DataView)cm.List).AllowDelete = false;
        }

        /// <summary>
        /// Moves every top-level control whose string Tag contains "Cal" directly under the
        /// MainGrid control; a grid at Top 100 with Height 300 puts them at Top 400.
        /// </summary>
        private void frmMain_Resize(object sender, System.EventArgs e)
        {
            Control collectGrid = HandleEventHelper.FindControl("MainGrid", this);

            for (int i = 0; i < this.Controls.Count; i++)
            {
                if (this.Controls[i].Tag != null)
                {
                    string strTag = this.Controls[i].Tag as string;
                    if (strTag.IndexOf("Cal") >= 0)
                    {
                        this.Controls[i].Top = collectGrid.Top + collectGrid.Height;
                    }
                }
            }
        }

        /// <summary>
        /// Routes a close request through the template's close button so its click logic runs,
        /// while IsClosing stops the nested FormClosing that the click may raise. If the button is
        /// not found nothing happens, and the event is never cancelled here.
        /// </summary>
        private void FrmVoucher_FormClosing(object sender, FormClosingEventArgs e) {
            if (this.IsClosing) {
                return;
            }
            if (customClosingEvent) {
                Button btnClose = HandleEventHelper.FindControl(closeButtonName, this) as Button;
                if (btnClose != null) {
                    this.isClosing = true;
                    btnClose.PerformClick();
                    this.isClosing = false;
                }
            }
        }


        /// <summary>
        /// 显示局部定位窗口
        /// </summary>
        /// <param name="configNode">定位窗口的配置节点</param>
        public void ShowLocateForm(XmlElement configNode)
        {
            // Only one locate window exists at a time; while it is open, later calls do nothing
            // and ignore their configNode.
            if (locateForm == null)
            {
                locateForm = new FrmLocate(configNode);
                locateForm.InputChanged += new LocateInputChangedEventHandler(locateForm_InputChanged);
                locateForm.Closed += new EventHandler(locateForm_Closed);
                locateForm.Show();
            }
        }

        public void CloseLocateForm()
        {
            if (locateForm != null)
            {
                // The field is cleared here as well as in locateForm_Closed, so either path leaves
                // ShowLocateForm free to create a new window.
                locateForm.Close();
                locateForm = null;
            }
        }

        private void locateForm_InputChanged(object sender, LocateInputChangedEventArgs e)
        {
            // Each InputChanged event from the locate window is answered through e.Found with the
            // result of LocateDataGrid.
            e.Found = LocateDataGrid(e.ColumnName, e.InputText, e.LocateIndex);
        }

        private void locateForm_Closed(object sender, EventArgs e)
        {
            locateForm = null;
        }

        /// <summary>
        /// 单据定位
        /// </summary>
        /// <param name="columnName">列名</param>
        /// <param name="inputText">关键字</param>
        /// <param name="locateIndex">定位的索引</param>
        /// <returns>定位成功返回true,定位失败返回false</returns>
        private bool LocateDataGrid(string columnName, string inputText, int locateIndex)
        {

            ExUltraGrid dgMain = Init.DGrid;
            DataTable dtMain = GetDetailTable();

            if (dgMain == null || dtMain == null)
            {
                return false;
            }

            // The search runs on a copy with AcceptChanges applied, which drops rows marked
            // deleted and leaves the grid's data untouched.
            DataTable dtCopy = dtMain.Copy();
            dtCopy.AcceptChanges();

            bool located = false;
            int counter = 0;
            int locatePosition = 0;
            // Counts rows whose named column contains the input, ignoring case, and stops at the
            // match that has locateIndex matches before it. With matches at rows 2, 5 and 9,
            // locateIndex 0 gives row 2 and locateIndex 1 gives row 5. Column names compare
            // case-sensitively, and empty input matches every row.
            for (; locatePosition < dtCopy.Rows.Count; locatePosition++)
            {
                DataRow dr = dtCopy.Rows[locatePosition];
                foreach (DataColumn dc in dtCopy.Columns)
                {
                    if (dc.ColumnName == columnName && dr[dc].ToString().ToUpper().IndexOf(inputText.ToUpper()) >= 0)
                    {
                        counter++;
                        break;
                    }
                }
                if (counter > locateIndex)
                {
                    located = true;
                    break;
                }
            }

            if (!located)
            {
                return false;
            }
            else
            {
                // All rows are unselected before the found row is selected and made current, so
                // only that row stays selected.
                for (int i = 0; i < dtCopy.Rows.Count; i++)
                {
                    dgMain.UnSelect(i);
                }
                dgMain.Select(locatePosition);
                dgMain.CurrentRowIndex = locatePosition;
                return true;
            }
        }

        /// <summary>
        /// 取明细表DataTable
        /// </summary>
        /// <returns>明细表DataTable，操作失败返回null</returns>
        public DataTable GetDetailTable()
        {
            // Returns null when Init is missing or the detail grid has no DataSource. Otherwise
            // the DataSource must be a DataSet, and the table is looked up by
            // ApplicationConstraints.DetailTableName.
            if (Init == null)
            {
                return null;
            }
            DataSet ds = (DataSet)Init.DGrid.DataSource;
            if (ds == null)
            {
                return null;
            }
            DataTable dt = ds.Tables[ApplicationConstraints.DetailTableName];
            return dt;
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code
        /// <summary>
        /// 初始化多语言支持方法
        /// </summary>
        private void CustomApplyUIText()
        {
        }
        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Text = "FrmVoucher";
        }
        #endregion
        /// <summary>
        /// 对应方法ApplyUIText，初始化窗体的UIText
        /// </summary>
        private void ApplyUIText()
        {
            // The constructors later replace this resource caption with the template caption.
            this.Text = UFIDA_Retail_Components.RES_STR_CONTROL_FrmVoucher_Text;          
        }
    }
}
