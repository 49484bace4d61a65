/*
 * A base data-entry form that builds its screen from a receipt XML template, sets up printing, and
 * passes save, temporary-save, print and detail-line commands to HandleEvent and BaseProcess. Both
 * constructors call InitializeComponent and the UI-text setters, then InitForm, which loads the
 * template, creates the Init engine and builds the PrintModel and PrintProcess. The fields init
 * and printProcess are shared by nearly every public command, so those commands only work after
 * InitForm has succeeded. Status text reaches a container window only when the two-argument
 * constructor has resolved one.
 */
using System;
using System.ComponentModel;
using System.Data.SqlClient;
using System.Drawing;
using System.Windows.Forms;

using System.Xml;
using System.Xml.XPath;

using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
namespace UFIDA.Retail.Components {
    public partial class FrmBase : Form, IDataWindow, IEditForm, ICheckableForm {
        private IContainer components;

        /// <summary>
        /// Form engine created by InitForm from the final template; it stays null if template
        /// loading fails, and the save, detail and navigation methods all hand it on.
        /// </summary>
        private Init init = null;
        /// <summary>
        /// Default template ID, replaced by the value InitForm receives.
        /// </summary>
        protected string sTemplateID = "0306";
        /// <summary>
        /// Read from the template root's DataSourceLink attribute; it is an empty string when the
        /// attribute is absent.
        /// </summary>
        protected string sDataSourceLinkID = "";
        protected string sWhereAs = "";
        /// <summary>
        /// Written back onto the template root as its AddOrLookup attribute before the engine is
        /// built; the two-argument InitForm passes 0.
        /// </summary>
        protected int nAddOrLookup = 0;
        protected bool bHasChanged = false;

        /// <summary>
        /// Shared helper used by the detail-line, barcode, clear, batch-edit and temporary-save
        /// commands.
        /// </summary>
        private BaseProcess Process = new BaseProcess();// 引擎处理方法接口

        protected PrintModel printModel;
        protected PrintProcess printProcess;
        private string _primarycontrolname = "";         //当前窗口获得焦点的初始控件名称

        private ValueControls valueControls = new ValueControls();

        /// <summary>
        /// Set only by GetContainerWindow, so it stays null for forms built with the three-argument
        /// constructor.
        /// </summary>
        private IDataWindowContainer2 _parent;
        private Form parentForm;

        /// <summary>
        /// This constructor ignores InitForm's result and does not resolve a container, so
        /// SetStatusText does nothing for these forms.
        /// </summary>
        public FrmBase(Form parentForm, string TemplateID, Int32 AddOrLookup) {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
            ApplyUIText();
            CustomApplyUIText();
            this.parentForm = parentForm;
            this.InitForm(parentForm, TemplateID, AddOrLookup);
        }

        public FrmBase(Form ParentForm, string TemplateID) {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
            ApplyUIText();
            CustomApplyUIText();
            // The container is resolved before InitForm, so a template load error can still be
            // reported in the container's status bar.
            this.GetContainerWindow(ParentForm);
            InitForm(ParentForm, TemplateID);
        }

        public Init Init {
            get { return init; }
            set { init = value; }
        }

        private frmQuery queryForm = null;
        public Form ParentForm {
            set { parentForm = value; }
            get { return parentForm; }
        }
        public string WhereAs {
            get { return sWhereAs; }
            set { sWhereAs = value; }
        }
        public bool HasChanged {
            set { bHasChanged = value; }
            get { return bHasChanged; }
        }
        public frmQuery QueryForm {
            get { return queryForm; }
            set { queryForm = value; }
        }

        #region IDataWindow 成员

        public string Description {
            // Always null for this form.
            get { return null; }
        }

        public System.Drawing.Icon WindowIcon {
            get { return this.Icon; }
        }

        public IDataWindowContainer2 ContainerWindow {
            get { return _parent; }
        }

        public string PrimaryControlName {
            get {
                return _primarycontrolname;
            }
            set {
                _primarycontrolname = value;
            }
        }                          //当前窗口获得焦点的初始控件名称


        /// <summary>
        /// 自己编写代码控件维护
        /// </summary>
        public ValueControls OwnValueControls {
            get { return valueControls; }
        }
        #endregion

        protected virtual bool InitForm(Form ParentForm, string TemplateID) {
            return InitForm(ParentForm, TemplateID, 0);
        }
        /// <summary>
        /// Returns false, without creating init or printProcess, when the template fails to load or
        /// when a ConfigDocument hook does not return an XmlDocument.
        /// </summary>
        protected virtual bool InitForm(Form ParentForm, string TemplateID, int AddOrLookup) {
            this.ParentForm = ParentForm;
            this.sTemplateID = TemplateID;
            this.nAddOrLookup = AddOrLookup;
            XmlDocument domTemplate = new XmlDocument();
            try {
                // Built from the DataPath system parameter; for example, TemplateID "0306"
                // resolves to <DataPath>\xml\Receipt\0306.xml.
                string sTempFile = SysPara.GetSysPara("DataPath") + "\\xml\\Receipt\\" + TemplateID + ".xml";
                domTemplate = Tools.LoadXml(sTempFile, true);
                domTemplate.DocumentElement.SetAttribute("TemplateID", TemplateID);
                domTemplate.DocumentElement.SetAttribute("AddOrLookup", nAddOrLookup.ToString());
                sDataSourceLinkID = domTemplate.DocumentElement.GetAttribute("DataSourceLink");
                //是否存在单个不同的单据视图逻辑
                XmlNode xmlnodeType = domTemplate.DocumentElement.SelectSingleNode("ConfigDocument");
                // When the root has a ConfigDocument child, that node names a method called with
                // the loaded template, and the XmlDocument it returns replaces the template for
                // everything that follows.
                if (xmlnodeType != null) {
                    XmlDocument domTemp = HandleEventHelper.CallMethod(xmlnodeType, new object[] { domTemplate }) as System.Xml.XmlDocument;
                    if (domTemp == null) {
                        RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0224);
                        return false;
                    }
                    domTemplate = domTemp;
                }
            } catch (Exception ex) {
                RetailMessageBox.ShowError(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0237, TemplateID, ex.Message));
                SetStatusText("装载单据视图错误:" + ex.Message, StatusMessageType.Error);
                return false;
            }

            // The engine is built from the final template, after any ConfigDocument replacement,
            // and BuildForm("Main") creates the form's controls.
            init = new Init(ParentForm, this, domTemplate);
            init.BuildForm("Main");

            //若采用统一的打印功能
            printModel = new PrintModel();
            printModel.XsltFile = Tools.GetStringAttribute(domTemplate.DocumentElement, "PrintXsl");
            printModel.TemplateFile = Tools.GetStringAttribute(domTemplate.DocumentElement, "PrintTemplate");
            printModel.PrintType = Tools.GetStringAttribute(domTemplate.DocumentElement, "PrintType");
            printModel.PrintWidth = this.init.PrintColumnWidth;
            // DGrid takes precedence; ListGrid is used only through an "as" cast, so a list grid
            // that is not an ExUltraGrid leaves the print grid null.
            if (this.init.DGrid != null) {
                this.printModel.DataGrid = this.init.DGrid;
            } else if (this.init.ListGrid != null) {
                this.printModel.DataGrid = this.init.ListGrid as ExUltraGrid;
            }
            this.printModel.PrintForm = this;
            this.printProcess = new PrintProcess(this.printModel);
            return true;
        }

        #region IDataWindow 成员

        private void GetContainerWindow(Form ParentForm) {
            try {
                // Only an exact frmList match uses its SourceForm as the container; subclasses
                // fall through to the direct cast.
                if (ParentForm.GetType().Equals(typeof(frmList))) {
                    frmList form = (frmList)ParentForm;
                    _parent = (IDataWindowContainer2)form.SourceForm;
                } else {
                    _parent = (IDataWindowContainer2)ParentForm;
                }
            } catch {
                _parent = null;
            }
        }

        public virtual bool CanClose() {

            return true;
        }

        public void SetStatusText(string Text, StatusMessageType sType) {
            if (this._parent == null) return;
            this._parent.SetStatusText(Text, sType);
        }

        #endregion

        /// <summary>
        /// 保存
        /// </summary>
        /// <param name="strSaveTemplate"></param>
        /// <returns></returns>
        public string SaveVoucher(string strSaveTemplate) {
            // Returns the raw save result; a null or empty result is returned silently, and a
            // result that is not valid XML shows an error but is still returned.
            HandleEvent IE = new HandleEvent(this.init);
            string result = IE.SaveVoucher(this, strSaveTemplate, true);

            if (string.IsNullOrEmpty(result)) {
                return result;
            }
            XmlDocument dom = new XmlDocument();
            try {
                dom.LoadXml(result);
            } catch (System.Xml.XmlException ex) {
                RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0085 + ex.Message);
                dom = null;
                return result;
            }

            String ss = "";
            String sKey = "";
            String sData = "";
            // Each root child with a non-empty Title adds one "Title:Value" line, skipping titles
            // that contain the resource text or "Doc ID"; for example, Title="Total" with
            // Value="12" adds "Total:12\n".
            foreach (XmlNode nodeData in dom.DocumentElement.ChildNodes) {
                sKey = nodeData.Attributes["Title", ""].Value;
                if (sKey != null && sKey.Length > 0) {
                    if (sKey.IndexOf(UFIDA_Retail_Components.RES_STR_INFO_0357) >= 0 || sKey.IndexOf("Doc ID") >= 0) continue;
                    sData = nodeData.Attributes["Value", ""].Value;
                    ss += sKey + ":" + sData + "\n";
                }
            }
            string msg = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0318, ss);
            RetailMessageBox.ShowInformation(msg);
            return result;
        }
        /// <summary>
        /// 临时保存
        /// </summary>
        /// <param name="strSaveTemplate"></param>
        public void TempSaveVoucher(string strSaveTemplate) {
            // After a successful save, the result is handed to BaseProcess to mark the receipt as
            // temporarily saved.
            HandleEvent IE = new HandleEvent(this.init);
            string result = IE.SaveVoucher(this, strSaveTemplate, true);

            if (string.IsNullOrEmpty(result)) {
                return;
            }
            Process.UpdateRecetiptToTempSave(result, strSaveTemplate);
        }

        public void SaveAndPrint(string strSaveTemplate) {
            HandleEvent IE = new HandleEvent(this.init);
            // Unlike the other save paths, this one passes false as the third SaveVoucher
            // argument.
            string result = IE.SaveVoucher(this, strSaveTemplate, false);
            if (string.IsNullOrEmpty(result)) {
                return;
            }
            string strTemp = string.Empty;
            // The fchrCode label briefly shows the saved primary number so the printout carries
            // it; its earlier text is kept in strTemp.
            Control ctrNo = HandleEvent.FindControl("fchrCode", IE.SourceForm);
            if (ctrNo != null)//单据编码
            {
                ExLabel txt = ctrNo as ExLabel;
                if (txt != null) {
                    string strNo = string.Empty;
                    string strPrimaryNo = string.Empty;
                    IE.GetPrimaryKeyAndNo(result, string.Empty, "fchrCode", ref strNo, ref strPrimaryNo);
                    strTemp = txt.ControlValue;
                    txt.ControlValue = strPrimaryNo;
                }
            }
            // Print runs before ClearClick, so printing sees the saved data and the swapped label
            // value; the label is restored only after clearing.
            Print();
            IE.ClearClick(null, this);
            if (ctrNo != null) {
                ExLabel txt = ctrNo as ExLabel;
                if (txt != null) {
                    txt.ControlValue = strTemp;
                }
            }
        }
        /// <summary>
        /// 保存
        /// </summary>
        /// <param name="strSaveTemplate"></param>
        public void SaveReceiptForEdit(string strSaveTemplate) {
            HandleEvent IE = new HandleEvent(this.init);
            string result = IE.SaveVoucher(this, strSaveTemplate, true);

            if (string.IsNullOrEmpty(result)) {
                return;
            }
            // A save only converts the receipt to a full save when BaseProcess reports that it is
            // currently a temporary save.
            if (Process.IsTempSaveRecetipt(this.init, strSaveTemplate)) {
                Process.UpdateRecetiptToSave(result, strSaveTemplate);
            }
        }
        public void TempSaveReceiptForEdit(string strSaveTemplate) {
            try {
                // Runs only for receipts already temporarily saved; otherwise a warning is shown
                // and nothing is saved.
                if (Process.IsTempSaveRecetipt(this.init, strSaveTemplate)) {
                    HandleEvent IE = new HandleEvent(this.init);
                    string result = IE.SaveVoucher(this, strSaveTemplate, true);

                    if (string.IsNullOrEmpty(result)) {
                        return;
                    }
                    XmlDocument dom = new XmlDocument();
                    // The data-source definition is read first, to get the primary-key node name
                    // and the ReceiptNo node name used to look values up in the save result.
                    dom = Tools.LoadXml(String.Format("{0}\\XML\\DataSource\\{1}.xml", SysPara.GetSysPara("DataPath"), strSaveTemplate), true);
                    String sNodeName = dom.DocumentElement.GetAttribute("MainPrimaryKey");
                    XmlElement xmlnReceiptNo = (XmlElement)dom.DocumentElement.SelectSingleNode("ReceiptNo");
                    String ReceiptNoName = xmlnReceiptNo.GetAttribute("NodeName");//收银台单号

                    // The same XmlDocument is then reloaded with the save result, so the two names
                    // must be read out before this point.
                    dom.LoadXml(result);

                    String sPrimary = dom.SelectSingleNode(String.Format("Data/{0}", sNodeName)).Attributes["Value"].Value;
                    String ssReceiptNo = dom.SelectSingleNode(String.Format("Data/{0}", ReceiptNoName)).Attributes["Value"].Value;

                    // The receipt number is shown only when both values are non-empty; any
                    // exception in this method is swallowed with no message.
                    if (sPrimary != "" && ssReceiptNo != "") {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_Components.RES_STR_INFO_0295 + ssReceiptNo);
                    }
                } else {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0298);
                }
            } catch {
            }
        }
        public void CopyLineData() {
            this.Process.CopyLineData(init, Utility.GetDataGrid(this.init));
        }
        public void AddByBarCodeForInVouch() {
            this.Process.AddByBarCode(init, true, "InVouch");
        }
        public void AddByBarCodeForOutVouch() {
            this.Process.AddByBarCode(init, true, "OutVouch");
        }
        public void AddDetailData(Control control) {
            Process.AddDetailData(control, init);
        }
        public void ModifyDetailData(Control control) {
            Process.ModifyDetailData(control, init);
        }
        public void DelDetailData() {
            Process.DelDetail(init);
        }

        public void Clear() {
            Process.Clear(init);
        }

        public void BatchEdit(string strDetailNodeName) {
            Process.BatchEdit(init, strDetailNodeName);
        }
        public void Quit() {
            HandleEvent IE = new HandleEvent(this.init);
            // The template's first child is passed as the element for the query action.
            IE.QueryClick(this.init.dom.FirstChild as XmlElement, this);
        }

        public void InputSerialNo() {
            HandleEvent IE = new HandleEvent(this.init);
            IE.InputSerialNo(this.init.dom.SelectSingleNode("/Data") as XmlElement,this);
        }

        /// <summary>
        /// Moves each direct child control whose Tag contains "Cal" to sit just under MainGrid; for
        /// example, a grid at Top 40 with Height 300 puts those controls at Top 340. Non-null tags
        /// must be strings because of the cast.
        /// </summary>
        private void frmMain_Resize(object sender, EventArgs e) {
            Control DGrid = HandleEventHelper.FindControl("MainGrid", this);
            for (int i = 0; i < this.Controls.Count; i++) {
                if (this.Controls[i].Tag != null) {
                    String s = (String)this.Controls[i].Tag;
                    if (s.IndexOf("Cal") >= 0) this.Controls[i].Top = DGrid.Top + DGrid.Height;
                }
            }
        }

        #region IDataWindow 成员


        /// <summary>
        /// 窗体标题
        /// </summary>
        public virtual string Title {
            get { return this.Text; }
        }

        /// <summary>
        /// 打印
        /// </summary>
        public virtual void Print() {
            this.printProcess.Print();
        }
        /// <summary>
        /// 打印预览
        /// </summary>
        public virtual void PrintPreview() {
            this.printProcess.PrintPreview();
        }
        /// <summary>
        /// 页面设置
        /// </summary>
        public virtual void PrintSetup() {
            this.printProcess.PrintSetup();
        }
        /// <summary>
        /// The base form supplies no POS print data; overrides can return true with data.
        /// </summary>
        public virtual bool GetPOSPrintData(out string Data) {
            Data = null;
            return false;
        }


        #endregion

        #region IEditForm 成员

        /// <summary>
        /// Returns the same engine as the Init property.
        /// </summary>
        public Init FormEngine {
            get { return init; }
        }

        public System.Windows.Forms.Form SourceForm {
            // Returns the same form as the ParentForm property.
            get { return parentForm; }
        }

        #endregion

        #region ICheckableForm 成员

        public bool CanOpen() {
            // Opening is allowed unless CancelOpen has been set.
            return !CancelOpen;
        }
        private bool _cancelOpen = false;
        public bool CancelOpen {
            get { return _cancelOpen; }
            set { _cancelOpen = value; }
        }

        #endregion

        private void CustomApplyUIText() {
        }

        private void ApplyUIText() {
            // The caption comes from the resource string and is set before InitForm runs.
            this.Text = UFIDA_Retail_Components.RES_STR_CONTROL_FrmBase_Text;
        }
    }
}
