/*
 * Shows a dialog that creates a new member record or edits an existing one, building every input
 * at run time from XML fragments fed into ucContainer. Load calls LoadControl, which fills the
 * fixed fields from ViewVipConsumerList when editing or from defaults when adding, then appends
 * the user-defined fields listed in RMUserDefBase. The OK handler validates the inputs. It then
 * either inserts through VipConsumerAdd inside a transaction and pushes the new row to the online
 * service, or updates through VipConsumerModify. The referrer lookup fills fields that both save
 * paths read, and the dialog's size and position are saved to a template XML file.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.ComponentModel;
using System.Windows.Forms;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using System.Text;
using UFIDA.Retail.Business.Common;
using System.Xml;


namespace UFIDA.Retail.RetailReceipt 
{
	/// <summary>
	/// 修改会员信息
	/// </summary>
	public class frmVIPConsumerInfoModify : System.Windows.Forms.Form
	{
        /// <summary>
        /// Key of the member being edited; LoadControl selects by it and VipConsumerModify uses it
        /// in the WHERE clause. In edit mode an empty value makes Load close the form at once.
        /// </summary>
        private string vipID = "";
        private string vipCode = "";
        private string fchrVIPCardClass = "";
        private string fchrVipConsumerName = "";
        private bool isAddConsumer;
        private System.ComponentModel.IContainer components;
        private UFIDA.Retail.Components.UCValueControlContainer ucContainer;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Button btnOk;
        private System.Windows.Forms.GroupBox groupBox1;
        private CardScanner cardScanner1;

        /// <summary>
        /// Template document loaded in Load and saved again in FormClosing, so the dialog's size
        /// and position carry over to the next time it opens.
        /// </summary>
        XmlDocument xmlDoc = new XmlDocument();
        /// <summary>
        /// Set only in edit mode, from the loaded row. SetCardClassEnable and the phone-in-use
        /// check read it; in add mode it stays null.
        /// </summary>
        string strVipConsumerID;
        /// <summary>
        /// Replaced through the FormRetail property; after a successful edit it is handed to
        /// VipOperate.
        /// </summary>
        FormRetail objFormRetail = new FormRetail();
        /// <summary>
        /// Referrer ID as it was when the row was loaded. VipConsumerModify compares fchrElectVipID
        /// with it and writes the referrer columns only when the two differ.
        /// </summary>
        private string fchrOldElecVipID;
        /// <summary>
        /// Current referrer ID and name, set by the lookup in ForVip and BindVipResult. They are
        /// cleared when the referrer box is emptied or the lookup fails, and both save paths read
        /// them.
        /// </summary>
        private string fchrElectVipID;
        private string fchrElectVipName;
        /// <summary>
        /// Mobile number as loaded. btnOk_Click skips SMS verification in edit mode when the number
        /// typed matches it.
        /// </summary>
        private string fchrOldMobilePhone;        
        /// <summary>
        /// Set by refVipClass_FillControl from the fintCard flag of the chosen card class.
        /// </summary>
        private bool isNeedCode;
        /// <summary>
        /// GUID generated by VipConsumerAdd for the inserted row. After commit, btnOk_Click uses it
        /// to re-read the row for the online push and to store the returned fintwechatid.
        /// </summary>
        private string newVipConsumerID = string.Empty;

		public frmVIPConsumerInfoModify()
		{
			//
			// Windows 窗体设计器支持所必需的
			//
			InitializeComponent();
            // Runs after InitializeComponent because it writes to the buttons and form that method
            // creates.
            ApplyUIText();
		}

        /// <summary>
        /// 会员ID
        /// </summary>
        public string VIPID
        {
            get { return vipID; }
            set { vipID = value; }
        }
        /// <summary>
        /// 会员编码
        /// </summary>
        public string VIPCode
        {
            get { return vipCode; }
            set { vipCode = value; }
        }
        /// <summary>
        /// 会员卡类
        /// </summary>
        public string VIPCardClassName
        {
            get { return fchrVIPCardClass; }
            set { fchrVIPCardClass = value; }
        }
        /// <summary>
        /// 会员名称
        /// </summary>
        public string ConsumerName
        {
            get { return fchrVipConsumerName; }
            set { fchrVipConsumerName = value; }
        }
        /// <summary>
        /// 判断是新增还是修改
        /// </summary>
        public bool IsAddConsumer
        {
            // Must be set before the form loads: LoadControl reads it to choose between empty
            // defaults and the row loaded by VIPID, and btnOk_Click to choose between insert and
            // update.
            get { return this.isAddConsumer; }
            set { this.isAddConsumer = value; }
        }

        /// <summary>
        /// 窗体加载
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void VIPConsumerInfoModify_Load(object sender, System.EventArgs e)
        {
            // Add mode may start without an ID, but edit mode needs one, so the dialog closes
            // before any SQL runs.
            if (string.IsNullOrEmpty(VIPID) && !isAddConsumer)
            {
                this.Close();
                return;
            }
                         

            // Controls are built first so that ucContainer has its final height; the next two
            // lines use the designer size as the minimum and then fit the form to the container
            // plus the button panel, with 10 pixels to spare.
            this.LoadControl();
            this.MinimumSize = new System.Drawing.Size(this.Width, this.Height);
            this.Size = new System.Drawing.Size(this.ucContainer.Width, this.ucContainer.Height + this.panel1.Height + 10);

            // Any failure here is swallowed (missing file, missing VipConsumer node, bad
            // attribute), so the size computed above simply stays in effect.
            try
            {
                string fchrBillTemplateID = "单据_零售单模板";
                // Same path that FormClosing saves to, so the two must stay in step:
                // DataPath\xml\Receipt\<template>.xml, resolved by GetTemplateFileFullName.
                string strUIXMLFile = Tools.GetTemplateFileFullName(string.Format("{0}\\xml\\Receipt\\{1}.xml",Tools.GetStringSysPara("DataPath"),fchrBillTemplateID));
                xmlDoc.Load(strUIXMLFile);
                // Merges the resource file for the configured UI culture into the loaded template
                // before the node is read.
                Tools.ApplyXmlResource(xmlDoc, Tools.GetResFile(strUIXMLFile, new System.Globalization.CultureInfo(SysPara.GetString("UICultureName"))));
                // The EditVIPConsumerForm* attributes read below sit on this node; FormClosing
                // writes them back.
                XmlElement node = (XmlElement)xmlDoc.SelectSingleNode("Root/VipConsumer");

                int fintWidth = Tools.GetIntAttribute(node, "EditVIPConsumerFormWidth");
                int fintHeight = Tools.GetIntAttribute(node, "EditVIPConsumerFormHeight");
                this.Size = new System.Drawing.Size(fintWidth, fintHeight);

                int fintLocationX = Tools.GetIntAttribute(node, "EditVIPConsumerFormLocationX");
                int fintLocationY = Tools.GetIntAttribute(node, "EditVIPConsumerFormLocationY");
                // A saved position of (0,0) means none was stored, so the form keeps the
                // CenterScreen start position from the designer; for example X=0, Y=0 returns
                // here, while X=0, Y=40 moves the form.
                if (fintLocationX == fintLocationY && fintLocationX == 0)
                {
                    return;
                }
                this.Location = new System.Drawing.Point(fintLocationX, fintLocationY);
            }
            catch { }


        }


        /// <summary>
        /// 载入窗体信息
        /// </summary>
        private void LoadControl()
        {
            // Stays null in add mode; every later read of vipValue sits behind an isAddConsumer
            // test, including the one in LoadRMUserDefBaseCtl.
            DataRow vipValue = null;
            if (!this.isAddConsumer)
            {
                StringBuilder stb = new StringBuilder();
                // Reads the whole view row for this member; its columns supply the initial values
                // of the fixed fields and of the user-defined fields.
                stb.AppendFormat("select top 1  * from ViewVipConsumerList WITH(NOLOCK)  where fchrvipconsumerid ='{0}'", this.vipID);
                DataSet dtSet = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, stb.ToString());
                // When the row is missing, a message is shown and no controls are added, so the
                // dialog stays open with an empty container.
                if (dtSet == null || dtSet.Tables.Count == 0 || dtSet.Tables[0].Rows.Count == 0)
                {
                    RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0149, this.vipCode));
                    return;
                }
                vipValue = dtSet.Tables[0].Rows[0];
                // The ID is taken from the row, not from vipID, and feeds SetCardClassEnable and
                // the phone check.
                strVipConsumerID = vipValue["fchrvipconsumerid"].ToString();
                // Both fields start from the same column: one tracks edits made through the
                // referrer lookup, the other keeps the loaded value for comparison on save.
                fchrElectVipID = Tools.GetStringColumnValue(vipValue["fchrElectVipID"]);
                fchrOldElecVipID = Tools.GetStringColumnValue(vipValue["fchrElectVipID"]);
            }

            // Reused for each field below as the value placed in the fragment's ControlValue
            // attribute.
            string InitValue = "";

            //会员名
            StringBuilder sb = new StringBuilder();
            // Every field is built the same way: an XML fragment naming the control, its caption
            // from resources and its initial value, parsed by GetConfigNode and added to the
            // container in order. This order is also the order the save loops walk.
            sb.AppendFormat("<ValueControl Assembly='1' ControlType='4' Name='fnarconsumername' Caption='" + UFIDA_Retail_RetailReceipt.RES_STR_INFO_0259 + "' ControlValue='{0}' >", this.isAddConsumer ? "" : vipValue["fnarconsumername"].ToString());
            sb.Append("<InitParams TextMaxLength='50' />     ");
            sb.Append(" </ValueControl>");
            this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));

            //申请日期
            sb.Length = 0;
            // In add mode the apply time starts at the current time; in edit mode it comes from
            // the row.
            sb.AppendFormat("<ValueControl Assembly='1' ControlType='2' Format='T' Name='fdtmApplyTime' Caption='" + UFIDA_Retail_RetailReceipt.RES_STR_INFO_0257 + "' ControlValue='{0}' />", this.isAddConsumer ? DateTime.Now.ToString() : vipValue["fdtmApplyTime"].ToString());
            this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));

            //有效日期
            sb.Length = 0;
            // The end date's checkbox starts ticked only for an existing member whose fdtmEnd is
            // non-empty. The bool is formatted into the Checked attribute as its ToString text.
            bool isChecked = false;
            if (!this.isAddConsumer && Tools.GetStringColumnValue(vipValue["fdtmEnd"]).Length > 0)
            {
                isChecked = true;
            }
            // In add mode the control starts at the current time with its checkbox off; the Format
            // keeps only the date part, and the save code adds 23:59:59.
            sb.AppendFormat("<ValueControl Assembly='1' ControlType='2' Name='fdtmEnd' ShowCheckBox='true' Checked='{1}' Mustinput='0' Format='yyyy-MM-dd' Caption='" + UFIDA_Retail_RetailReceipt.RES_STR_INFO_0285 + "' ControlValue='{0}' />", this.isAddConsumer ? DateTime.Now.ToString() : vipValue["fdtmEnd"].ToString(), isChecked);
            this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));

            //会员卡类            
            sb = new StringBuilder();

            string fchrDefaultCardClassId = "";
            string fchrVIPCardClassname = "";

            // The default card class is the first row flagged fbitDefaultClass=1. With no such
            // row, both the name and the ID below stay empty.
            string sqlCommand = "select fchrVIPCardClassID as RefID, fchrVIPCardClassCode as RefNo,fchrVIPCardClassName as RefName from VIPCardClass where fbitDefaultClass=1";
            DataTable dtDefaultVipClass = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlCommand);
            
            // The column aliases match the RefID and RefName attributes the reference control
            // takes.
            if(dtDefaultVipClass != null && dtDefaultVipClass.Rows.Count > 0)
            {
                fchrVIPCardClassname = dtDefaultVipClass.Rows[0]["RefName"].ToString();
                fchrDefaultCardClassId = dtDefaultVipClass.Rows[0]["RefID"].ToString();
            }

            // RefName shows the class name and RefID holds its key. Add mode uses the default
            // class; edit mode uses the row's class.
            sb.AppendFormat("<ValueControl Assembly='1' ControlType='5' Name='fchrVIPCardClassID' Caption='" + UFIDA_Retail_RetailReceipt.RES_STR_INFO_0258 + "' ControlValue='{0}' RefName='{0}' RefID='{1}'>", this.isAddConsumer ? fchrVIPCardClassname : vipValue["fchrVIPCardClassName"].ToString(),
                this.isAddConsumer? fchrDefaultCardClassId : vipValue["fchrVIPCardClassID"].ToString());
            // Reference-lookup parameters: the ref_VIPCardClassName template returns the ID, 15
            // rows per page, and the typed text is not trimmed.
            sb.Append("<InitParams Value='查询模板' TextMaxLen='50' >\r\n                                            <AutoTrim Value='False'/>\r\n                                            <Template Value='ref_VIPCardClassName' Returntype='ID' />\r\n                                            <PageNumber Value='15'/>\r\n                                            </InitParams></ValueControl>");
            this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));

            // When a class is picked, refVipClass_FillControl decides whether the card code must
            // be entered.
            RefControl vipCardClass = this.ucContainer.GetControl("fchrVIPCardClassID") as RefControl;
            vipCardClass.FillControl += new CustomEventHandler(refVipClass_FillControl);

            //会员编码
            if (this.isAddConsumer)
            {
                // The card-code field exists only when adding; in edit mode
                // GetControl("fchrVipCode") finds nothing, and the handlers that use it check for
                // null.
                sb = new StringBuilder();
                sb.Append("<ValueControl Assembly='1' ControlType='5' Name='fchrVipCode' Caption='" + UFIDA_Retail_RetailReceipt.RES_STR_INFO_0147 + "' ControlValue='' >");
                sb.Append("<InitParams Value='查询模板' TextMaxLen='50' >                                            <AutoTrim Value='False'/>                                            <UseTextValue Value='True'/>                                            <Template Value='Ref_VipCode'/>                                            <PageNumber Value='15'/>                                            </InitParams></ValueControl>");
                this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));

                RefControl refVipCode = this.ucContainer.GetControl("fchrVipCode") as RefControl;         
                // When the code box is cleared, the card scanner's remembered code is cleared too
                // (see TextBox_TextChanged), so scanning the same card again is taken as new
                // input.
                refVipCode.TextBox.TextChanged += new EventHandler(TextBox_TextChanged);
                // Starts disabled; refVipClass_FillControl enables it once a card class with an ID
                // is known.
                refVipCode.EnableControl = "false";
            }


            //性别
            sb = new StringBuilder();
            // In add mode the sex field starts at a value from resources; the item list also comes
            // from resources.
            sb.AppendFormat("<ValueControl Assembly='1' ControlType='9' Name='fnarsex' Caption='" + UFIDA_Retail_RetailReceipt.RES_STR_INFO_0260 + "' ControlValue='{0}' >", this.isAddConsumer ? UFIDA_Retail_RetailReceipt.RES_STR_INFO_0338 : vipValue["fnarsex"].ToString());
            sb.Append("<InitParams Type='ARRAY' Value='" + UFIDA_Retail_RetailReceipt.RES_STR_INFO_0337 + "' NoAll='1' /></ValueControl>");
            this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));

            //出生日期
            sb = new StringBuilder();
            // The year is free text; btnOk_Click later limits it to 1900–2099.
            InitValue = this.isAddConsumer ? "" : vipValue["fintbirthdayyear"].ToString();
            sb.AppendFormat("<ValueControl Assembly='1' ControlType='4'  Name='fintbirthdayyear' Caption='" + UFIDA_Retail_RetailReceipt.RES_STR_INFO_0261 + "' ControlValue='{0}' ></ValueControl>", InitValue);
            this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));

            sb = new StringBuilder();
            InitValue = this.isAddConsumer ? "" : vipValue["fintbirthdaymonth"].ToString();
            // Kept so that the day list below can be sized for the loaded month.
            string fintbirthdaymonthvalue = InitValue;
            sb.AppendFormat("<ValueControl Assembly='1' ControlType='9'  Name='fintbirthdaymonth' Caption='" + UFIDA_Retail_RetailReceipt.RES_STR_INFO_0262 + "' ControlValue='{0}' >", InitValue);
            // Items are separated by '#', and each item is a comma-separated pair, here the same
            // number twice.
            sb.Append("<InitParams Type='ARRAY' Value='1,1#2,2#3,3#4,4#5,5#6,6#7,7#8,8#9,9#10,10#11,11#12,12' NoAll='0' /></ValueControl>");
            this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));

            sb = new StringBuilder();
            InitValue = this.isAddConsumer ? "" : vipValue["fintbirthdayday"].ToString();
            sb.AppendFormat("<ValueControl Assembly='1' ControlType='9'  Name='fintbirthdayday' Caption='" + UFIDA_Retail_RetailReceipt.RES_STR_INFO_0263 + "' ControlValue='{0}' >", InitValue);
            sb.Append("<InitParams Type='ARRAY' Value='");
            // Day count for the list: 31 for an empty month or a 31-day month, 30 for April, June,
            // September and November, and 29 for February so that leap-day birthdays fit. Any
            // other value keeps the starting 31.
            int intEnd = 31;
            switch (fintbirthdaymonthvalue)
            {
                case "":
                case "1":
                case "3":
                case "5":
                case "7":
                case "8":
                case "10":
                case "12":
                    intEnd = 31;
                    break;
                case "4":
                case "6":
                case "9":
                case "11":
                    intEnd = 30;
                    break;
                case "2":
                    intEnd = 29;
                    break;
            }
            // The '#' goes between items only; for month "4" this yields "1,1#2,2#…#30,30" with no
            // trailing separator.
            for (int i = 1; i <= intEnd; i++)
            {
                sb.AppendFormat("{0},{0}", i.ToString());
                if (i != intEnd)
                {
                    sb.Append("#");
                }
            }
            sb.Append("' NoAll='0' /></ValueControl>");
            this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));


            //证件类型
            sb = new StringBuilder();
            // Add mode starts with a certificate type from resources. The choices come from a
            // resource list, and the field is a dropdown that also accepts typed text.
            InitValue = this.isAddConsumer ? UFIDA_Retail_RetailReceipt.RES_STR_INFO_0282 : vipValue["fnarcertificatetype"].ToString();
            string paraValue = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0283;
            // The format string has no placeholder, so the initial value is not written into the
            // fragment; it is applied below through MyText.
            sb.AppendFormat("<ValueControl Assembly=\"1\" ControlType=\"9\" Name=\"fnarcertificatetype\" Caption=\"" + UFIDA_Retail_RetailReceipt.RES_STR_INFO_0264 + "\"><InitParams Type=\"ARRAY\" Value=\"" + paraValue + "\" NoAll=\"1\" TextMaxLength=\"20\"  Style=\"dropdown\"/></ValueControl>", InitValue);

            string strCertificatetype = sb.ToString();
            this.ucContainer.AddControl(GetConfigNode(strCertificatetype));

            // MyText sets the visible text directly, which also covers a stored type that is not
            // in the list. VipConsumerModify reads it back through MyText.
            ExComboBox cbxCertificatetype = this.ucContainer.GetControl("fnarcertificatetype") as ExComboBox;
            if (cbxCertificatetype != null)
            {
                cbxCertificatetype.MyText = InitValue;
            }


            //证件号码
            InitValue = this.isAddConsumer ? "" : vipValue["fnarcertificatecode"].ToString();
            sb = new StringBuilder();
            sb.AppendFormat("<ValueControl Assembly='1' ControlType='4' Name='fnarcertificatecode' Caption='" + UFIDA_Retail_RetailReceipt.RES_STR_INFO_0265 + "' ControlValue='{0}' >", InitValue);
            sb.Append("<InitParams TextMaxLength='30' /></ValueControl>");
            this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));


            //固定电话
            sb = new StringBuilder();
            InitValue = this.isAddConsumer ? "" : vipValue["fnarphone"].ToString();
            sb.AppendFormat("<ValueControl Assembly='1' ControlType='4' Name='fnarphone' Caption='" + UFIDA_Retail_RetailReceipt.RES_STR_INFO_0266 + "' ControlValue='{0}' >", InitValue);
            sb.Append("<InitParams TextMaxLength='30' /></ValueControl>");
            this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));

            //移动电话  
            sb = new StringBuilder();
            InitValue = this.isAddConsumer ? "" : vipValue["fnarmobilephone"].ToString();
            // Saved before the control exists so that btnOk_Click can tell whether the number
            // changed in edit mode.
            this.fchrOldMobilePhone = InitValue;
            sb.AppendFormat("<ValueControl Assembly='1' ControlType='4' Name='fnarmobilephone' Caption='" + UFIDA_Retail_RetailReceipt.RES_STR_INFO_0267 + "' ControlValue='{0}' >", InitValue);
            sb.Append("<InitParams TextMaxLength='30' /></ValueControl>");
            this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));
            ExTextBox txtMobilePhone = this.ucContainer.GetControl("fnarmobilephone") as ExTextBox;
            if (txtMobilePhone != null)
            {
                txtMobilePhone.TextBox.TextChanged += new EventHandler(txtMobilePhone_TextChanged);
            }

            // The SMS-code field is added only when the VIPMoblieSendCheck parameter is on.
            // btnOk_Click checks the code only when it finds this control, and both save loops
            // skip it by name.
            if (Tools.GetBoolSysPara("VIPMoblieSendCheck"))
            {
                sb = new StringBuilder();
                sb.AppendFormat("<ValueControl Assembly='1' ControlType='20' Name='fchrMobileCheckCode' Caption='短信验证码' ControlValue='{0}' >", "");
                sb.Append("<InitParams TextMaxLength='30' /></ValueControl>");
                this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));
                ExVerifiControl verifiMobileCheckCode = this.ucContainer.GetControl("fchrMobileCheckCode") as ExVerifiControl;
                // Clicking sends a code to the typed mobile number; see
                // verifiMobileCheckCode_onClick.
                verifiMobileCheckCode.onClick += new CustomEventHandler(verifiMobileCheckCode_onClick);
            }
            //E-MAIL
            sb = new StringBuilder();
            InitValue = this.isAddConsumer ? "" : vipValue["fnaremail"].ToString();
            sb.AppendFormat("<ValueControl Assembly='1' ControlType='4' Name='fnaremail' Caption='" + UFIDA_Retail_RetailReceipt.RES_STR_INFO_0268 + "' ControlValue='{0}' >", InitValue);
            sb.Append("<InitParams TextMaxLength='60' /></ValueControl>");
            this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));

            //邮政编码：
            sb = new StringBuilder();
            InitValue = this.isAddConsumer ? "" : vipValue["fnarpostalcode"].ToString();
            sb.AppendFormat("<ValueControl Assembly='1' ControlType='4' Name='fnarpostalcode' Caption='" + UFIDA_Retail_RetailReceipt.RES_STR_INFO_0269 + "' ControlValue='{0}' >", InitValue);
            sb.Append("<InitParams TextMaxLength='10' /></ValueControl>");
            this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));

            //通信地址：
            sb = new StringBuilder();
            InitValue = this.isAddConsumer ? "" : vipValue["fnaraddress"].ToString();
            sb.AppendFormat("<ValueControl Assembly='1' ControlType='4' Name='fnaraddress' Caption='" + UFIDA_Retail_RetailReceipt.RES_STR_INFO_0270 + "' ControlValue='{0}' >", InitValue);
            sb.Append("<InitParams TextMaxLength='200' /></ValueControl>");
            this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));

            //微信号
            sb = new StringBuilder();
            InitValue = this.isAddConsumer ? "" : vipValue["fchrWXCode"].ToString();
            sb.AppendFormat("<ValueControl Assembly='1' ControlType='4' Name='fchrWXCode' Caption='微信号' ControlValue='{0}' >", InitValue);
            sb.Append("<InitParams TextMaxLength='50' /></ValueControl>");
            this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));

            //营业员：
            sb = new StringBuilder();
            // Salesperson dropdown filled by SQL with the names of employees where fbitNoUsed=0,
            // ordered by employee code. The name serves as both value and display text, so the
            // name itself is what gets saved.
            sb.AppendFormat("<ValueControl Assembly='1' ControlType='9' Name='fchrEmployee' Caption='" + UFIDA_Retail_RetailReceipt.RES_STR_INFO_0271 + "' ControlValue='{0}' >", this.isAddConsumer ? "" : vipValue["fchrEmployee"].ToString());
            sb.Append("<InitParams Type='SQL' Value=\"SELECT fchrEmployeeName as [Value], fchrEmployeeName ");
            sb.Append(" as Display  FROM employee as T1 INNER JOIN EmployeeSource ON T1.fintSource = EmployeeSource.fintSource ");
            sb.Append(" left join department as T2 on T1.fchrDepartmentID=T2.fchrDepartmentID WHERE fbitNoUsed=0 Order By fchrEmployeeCode \" /></ValueControl>");
            this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));

            //推荐人
            sb = new StringBuilder();
            InitValue = "";
            // In edit mode the box shows the stored referrer name and is disabled below, so the
            // referrer normally cannot be changed there.
            if (!isAddConsumer)
                InitValue = Tools.GetStringColumnValue(vipValue["fchrElectVipName"]);
            sb.AppendFormat("<ValueControl Assembly='1' ControlType='4' Name='fchrElecVip' Caption='推荐人' ControlValue='{0}' BackText='卡号、名称、电话或证件号码' >", InitValue);
            sb.Append("<InitParams TextMaxLength='100'/></ValueControl>");
            this.ucContainer.AddControl(this.GetConfigNode(sb.ToString()));
            ExTextBox txtElecVip = this.ucContainer.GetControl("fchrElecVip") as ExTextBox;
            if (!isAddConsumer)
            {
                txtElecVip.EnableControl = "false";
            }
            // Leaving the box runs the lookup in ForVip, which resolves the text to a single
            // member and sets fchrElectVipID and fchrElectVipName.
            txtElecVip.TextLeave += new CustomEventHandler(SetVipConsumerForLeaveEvent);

            // User-defined fields come after the fixed ones; vipValue is null in add mode and is
            // read there only when not adding.
            LoadRMUserDefBaseCtl(vipValue);
            // Replaces the day list with the DataTable version from GetComboxData, whose first row
            // is the empty "全部" entry, so that list positions line up with day numbers.
            SetBirthdayMonth();
            ExComboBox cbGetBirthdayMonth = this.ucContainer.GetControl("fintbirthdaymonth") as ExComboBox;
            // The handler is attached after the first rebuild, so later month changes resize the
            // day list too.
            cbGetBirthdayMonth.ComboBox.SelectedIndexChanged += new EventHandler(ComboBox_SelectedIndexChanged);

            //设置编辑时，会员卡类是否可修改
            SetCardClassEnable();

            // Runs the class check once by hand so that, in add mode, the card-code requirement
            // matches the default class before the user picks anything.
            refVipClass_FillControl(null, null);
        }

        /// <summary>
        /// 会员卡类变化时，设置会员编码是否必输
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void refVipClass_FillControl(object sender, gerenalEventAgrs e)
        {
            // Both lookups must succeed, so outside add mode (no code field) this does nothing.
            // EnableControl holds text such as "true" or "false" and is turned into a bool here.
            RefControl fchrVipCode = this.ucContainer.GetControl("fchrVipCode") as RefControl;
            RefControl vipCardClass = this.ucContainer.GetControl("fchrVIPCardClassID") as RefControl;
            if (fchrVipCode != null && vipCardClass != null && Tools.GetBoolColumnValue(vipCardClass.EnableControl))
            {
                // With no class ID selected yet, the code field's state is left as it is.
                if(!string.IsNullOrEmpty(vipCardClass.RefID))
                {
                    try
                    {
                        //判断会员卡类是否需要卡号
                        string sqlCommand = string.Format("SELECT fintCard FROM VIPCardClass WITH(NOLOCK) WHERE fchrVIPCardClassID = '{0}'", vipCardClass.RefID);
                        // Queried through the SysConn parameter's connection, not
                        // SysPara.ConnectionString as elsewhere in the form.
                        object objSqlCommand = SqlAccess.ExecuteScalar(SysPara.GetSysPara("SysConn").ToString(), CommandType.Text, sqlCommand);
                        // fintCard is read as a bool: true makes the card code required, false
                        // makes it optional. Both branches enable the field.
                        isNeedCode = Tools.GetBoolColumnValue(objSqlCommand);

                        if (isNeedCode)
                        {
                            fchrVipCode.EnableControl = "true";
                            fchrVipCode.Mustinput = "1";
                        }
                        else
                        {
                            fchrVipCode.EnableControl = "true";
                            fchrVipCode.Mustinput = "0";
                        }
                    }
                    catch (Exception ex)
                    {
                        // Errors are logged in full and shown by message only; the code field
                        // keeps its previous state.
                        UFIDA.Retail.Utility.Logger.WriteLine("frmVIPConsumerInfoModify.refVipClass_FillControl," + ex.ToString());
                        RetailMessageBox.ShowExclamation(ex.Message);
                    }
                }
            }
        }
        /// <summary>
        /// 出生年月改变
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ComboBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Keeps the day list's length in step with the selected month.
            SetBirthdayMonth();
        }
        /// <summary>
        /// 动态加载下拉选项
        /// </summary>
        /// <param name="intEnd"></param>
        /// <returns></returns>
        private DataTable GetComboxData(int intEnd)
        {
            // Builds a Display/Value table for a day dropdown.
            DataTable dtCombox = new DataTable();
            DataColumn dc = new DataColumn();
            dc.ColumnName = "Display";
            dc.Caption = "Display";
            dtCombox.Columns.Add(dc);

            dc = new DataColumn();
            dc.ColumnName = "Value";
            dc.Caption = "Value";
            dtCombox.Columns.Add(dc);

            // Row 0 is the blank "全部" entry with an empty Value, so row i holds day i; for
            // intEnd=30 the table has 31 rows.
            DataRow dr = dtCombox.NewRow();
            dr["Display"] = "全部";
            dr["Value"] = "";
            dtCombox.Rows.Add(dr);
            
            // Days 1..intEnd, each with the same text as display and value.
            for (int i = 1; i <= intEnd; i++)
            {
                dr = dtCombox.NewRow();
                dr["Display"] = i.ToString();
                dr["Value"] = i.ToString();
                dtCombox.Rows.Add(dr);
            }

            return dtCombox;
        }

        /// <summary>
        /// 动态改变出生日
        /// </summary>
        private void SetBirthdayMonth()
        {
            // Does nothing until the day control exists; LoadControl calls this only after both
            // birthday controls are added.
            ExComboBox cbGetBirthdayDay = this.ucContainer.GetControl("fintbirthdayday") as ExComboBox;
            if (cbGetBirthdayDay == null)
            {
                return;
            }
            // The old position is read before rebinding because setting DataSource resets the
            // selection. Since row 0 is blank, the position equals the day number.
            int selectedIndex = Tools.GetIntColumnValue(cbGetBirthdayDay.ComboBox.SelectedIndex);
            // The cases below cover only "1" to "12"; for an empty or unknown month no case
            // matches and the day list is left unchanged.
            string fintbirthdaymonthvalue = (this.ucContainer.GetControl("fintbirthdaymonth") as ExComboBox).ControlValue;
            switch (fintbirthdaymonthvalue)
            {
                case "1":
                case "3":
                case "5":
                case "7":
                case "8":
                case "10":
                case "12":
                    {
                        // No clamp is needed here, since the 32-row list holds every earlier
                        // position.
                        cbGetBirthdayDay.ComboBox.DataSource = this.GetComboxData(31);
                        cbGetBirthdayDay.ComboBox.SelectedIndex = selectedIndex;
                        break;
                    }
                case "4":
                case "6":
                case "9":
                case "11":
                    {
                        // Positions past 30 are clamped, so day 31 becomes day 30 when the month
                        // changes to a 30-day month.
                        if (selectedIndex > 30)
                        {
                            selectedIndex = 30;
                        }
                        cbGetBirthdayDay.ComboBox.SelectedIndex = selectedIndex;                        
                        cbGetBirthdayDay.ComboBox.DataSource = this.GetComboxData(30);
                        cbGetBirthdayDay.ComboBox.SelectedIndex = selectedIndex;
                        break;
                    }
                case "2":
                    {
                        // February allows up to day 29; for example, day 31 selected, then month
                        // set to 2, gives day 29.
                        if (selectedIndex > 29)
                        {
                            selectedIndex = 29;
                        }
                        cbGetBirthdayDay.ComboBox.SelectedIndex = selectedIndex;                        
                        cbGetBirthdayDay.ComboBox.DataSource = this.GetComboxData(29);
                        cbGetBirthdayDay.ComboBox.SelectedIndex = selectedIndex;
                        break;
                    }
            }
        }

        /// <summary>
        /// 载入扩展信息
        /// </summary>
        private void LoadRMUserDefBaseCtl(System.Data.DataRow ctlValue)
        {
            DataSet RMUserDefBaseDataSet = new DataSet();
            // Only used items of the class 'VIP客户' are loaded, ordered by fchruid, and each row
            // becomes one more control.
            RMUserDefBaseDataSet = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, "select * from RMUserDefBase where fbitUsed='1' AND fchrClass='VIP客户' order by fchruid ");
            //define string
            StringBuilder stb;
            //声明一个控件类型
            string strControlType;
            bool fBitMust;

            // Each row becomes one control: fchrDicDbName is both the control name and the column
            // name used on save, and fchrItem is the caption.
            foreach (System.Data.DataRow dr in RMUserDefBaseDataSet.Tables[0].Rows)
            {
                stb = new StringBuilder();
                //判断fchrType 的值，替换字段ControlType的值
                strControlType = ControlType(dr);
                // ControlType maps the item's data type and source to the code used in the
                // fragment.
                stb.Append("<ValueControl Assembly='1'");
                stb.AppendFormat(" ControlType='{0}'", strControlType);
                stb.AppendFormat(" Name='{0}'", dr["fchrDicDbName"].ToString());
                stb.AppendFormat(" Caption='{0}'", dr["fchrItem"].ToString());

                // For code "9" the initial value comes from the view column named after the field
                // with "Name" appended; other types use the field's own column. Single quotes are
                // removed so the attribute value does not end early.
                if (strControlType.Equals("9"))
                {
                    stb.AppendFormat(" ControlValue='{0}'", this.IsAddConsumer ? "" : ctlValue[dr["fchrDicDbName"].ToString() + "Name"].ToString().Replace("'", ""));
                }
                else
                {
                    stb.AppendFormat(" ControlValue='{0}'", this.IsAddConsumer ? "" : ctlValue[dr["fchrDicDbName"].ToString()].ToString().Replace("'", ""));
                }

                // Code "8" gets a display format: a "数字" item uses the format from DecimalToFormat
                // for its decimal digits, and anything else uses "#0".
                if (strControlType.Equals("8"))
                {
                    if (dr["fchrType"].ToString().Equals("数字"))
                    {
                        stb.AppendFormat(" Format='{0}'", DecimalToFormat(dr["ftinDecimalDigits"].ToString()));
                    }
                    else
                    {
                        stb.Append(" Format='#0'");
                    }
                }
                // Code "2" shows the date in format D and may be left empty.
                if (strControlType.Equals("2"))
                {
                    stb.AppendFormat(" Format='{0}'", "D");
                    stb.AppendFormat(" IsCanNull='1'");
                }
                stb.Append(">");
                // Code "16" loads its choices from RMUserDefine for this item, with ',' as
                // separator and as left and right marks around the stored list.
                if (strControlType.Equals("16"))
                {
                    stb.Append("<InitParams DataSourceType='SQL' MaxValueLength='200'");
                    stb.AppendFormat(" CommandText=\"select fchrValue,fintAutoID from RMUserDefine where fchrUserDefBasePKID='{0}' Order by fchrAlias \"", dr["fchrUserDefBasePKID"]);
                    stb.Append(" ValueColumnName='fchrValue' KeyColumnName='fintAutoID' LeftMark=',' RightMark=',' Separator=',' />/");
                }
                else if (strControlType.Equals("9"))
                {
                    // Code "9" is a dropdown whose display is fchrValue and whose value is
                    // fintAutoID from RMUserDefine.
                    stb.Append("<InitParams Type='SQL' ");
                    stb.AppendFormat("Value=\"select fchrValue as Display,fintAutoID as [Value] from RMUserDefine Where fchrUserDefBasePKID='{0}' Order by fchrAlias \" DefaultProperty='ControlValue' />", dr["fchrUserDefBasePKID"]);
                }
                else if (strControlType.Equals("2"))  //日期格式
                {
                    stb.AppendFormat("<DateFormat Value='{0}' />", "D");
                }
                else if (strControlType.Equals("4"))  //文本
                {
                    stb.AppendFormat("<InitParams TextMaxLength='{0}' />", dr["fintLength"].ToString());
                }
                else if (strControlType.Equals("8"))  //数据格式  
                {
                    // A "整型" item is limited to 9 characters and ±1,000,000,000; any other code
                    // "8" item allows 19 characters in the same range, with its decimal format.
                    if (dr["fchrType"].Equals("整型")) //整型输入
                    {
                        stb.Append("<InitParams TextMaxLength='9' MaxValue='1000000000' MinValue='-1000000000' ");
                        stb.Append(" Format='#0'/>");
                    }
                    else  //小数输入
                    {
                        stb.Append("<InitParams TextMaxLength='19' MaxValue='1000000000' MinValue='-1000000000' ");
                        stb.AppendFormat(" Format='{0}' />", DecimalToFormat(dr["ftinDecimalDigits"].ToString()));
                    }
                }
                stb.Append("</ValueControl>");
                this.ucContainer.AddControl(this.GetConfigNode(stb.ToString()));
                // The container grows by three fifths of the first control's height for each added
                // field; for example, a 306-pixel container with 25-pixel controls gains 15 pixels
                // per field.
                this.ucContainer.Size = new System.Drawing.Size(this.ucContainer.Width, this.ucContainer.Height + this.ucContainer.Controls[0].Controls[0].Height * 3 / 5);

                // The fbitInput flag is applied as Mustinput only to ExTextBox controls;
                // btnOk_Click later enforces it for fields whose names contain "vipcusdefine".
                fBitMust = Tools.GetBoolColumnValue(dr["fbitInput"]);
                UFIDA.Retail.Components.IValueControl control = this.ucContainer.GetControl(dr["fchrDicDbName"].ToString());
                if (control is UFIDA.Retail.Components.ExTextBox)
                {
                    (control as UFIDA.Retail.Components.ExTextBox).Mustinput = fBitMust ? "1" : "0";
                }

            }
        }

        /// <summary>
        /// check class type
        /// </summary>
        /// <param name="row"></param>
        /// <returns></returns>
        private string ControlType(DataRow row)
        {
            // "文本" items with fintDataSource 1 become "16" when fbitMultiInput is set and "9" when
            // it is not; the bool cast expects a non-null value in that column.
            if (row["fchrType"].Equals("文本"))
            {
                if (row["fintDataSource"].ToString().Equals("1"))
                {
                    if ((bool)row["fbitMultiInput"])
                    {
                        return "16";
                    }
                    else
                    {
                        return "9";
                    }
                }
                else
                {
                    return "4";
                }
            }
            else if (row["fchrType"].ToString().Equals("日期"))
            {
                return "2";
            }
            else if (row["fchrType"].ToString().Equals("数字"))
            {
                return "8";
            }
            else if (row["fchrType"].ToString().Equals("整型"))
            {
                return "8";
            }
            // "日期" gives "2", both "数字" and "整型" give "8", and plain text or any unknown type
            // falls back to "4".
            return "4";
        }
        /// <summary>
        /// 获取Configure Node.
        /// </summary>
        /// <param name="configString">配置文字符串</param>
        /// <returns>XmlElement的root项</returns>
        private XmlElement GetConfigNode(string configString)
        {
            XmlDocument aXmlDoc = new XmlDocument();
            // Each fragment gets its own document. A fragment that is not well-formed throws an
            // XmlException here, which propagates out of LoadControl because Load calls it outside
            // its try block.
            aXmlDoc.LoadXml(configString);
            return aXmlDoc.DocumentElement;
        }

        /// <summary>
        /// 修改会员
        /// </summary>
        /// <returns></returns>
        private bool VipConsumerModify()
        {
            // Builds one UPDATE for VipConsumer from the controls in the container's first child.
            // Each control's lower-cased name is used as a column name, so every field name must
            // match a column.
            int iRecords = 0;
            string strValue = "";//textbox value
            string controlName = "";	//control name
            
            StringBuilder sbSql = null;
            sbSql = new StringBuilder();
            // Each assignment below ends with a comma; the fixed fbitexport='0' at the end closes
            // the list, so there is no trailing comma.
            sbSql.Append("update VipConsumer set ");

            // Walks the controls in the order they were added.
            foreach (Control cl in this.ucContainer.Controls[0].Controls)
            {
                controlName = cl.Name.ToLower();

                // The SMS code is not a column.
                if (controlName == "fchrmobilecheckcode")
                {
                    continue;
                }

                // The certificate type is read through MyText, the text as shown, so a typed value
                // outside the list is kept; single quotes are doubled for the SQL literal.
                if (controlName.Equals("fnarcertificatetype"))
                {
                    IValueControl vc = ucContainer.GetControl("fnarcertificatetype");
                    if (vc != null)
                    {
                        ExComboBox combox = vc as ExComboBox;
                        if (combox != null)
                        {
                            strValue = combox.MyText;
                            if (strValue.IndexOf("'") != -1)
                            {
                                strValue = strValue.Replace("'", "''");
                            }
                        }
                    }
                }
                else
                {
                    // Other values are trimmed and their single quotes doubled before being placed
                    // in a quoted literal.
                    strValue = ucContainer.GetControlValue(cl.Name).Trim().Replace("'", "''");
                }




                // An empty birthday part or end date is written as SQL NULL instead of an empty
                // string.
                if (controlName.Equals("fintbirthdayyear")
                    || controlName.Equals("fintbirthdaymonth")
                    || controlName.Equals("fintbirthdayday")
                    || controlName.Equals("fdtmend"))
                {
                    if (strValue == "")
                    {
                        strValue = "null";
                        sbSql.AppendFormat("{0}={1},", controlName, strValue);
                        continue;
                    }
                }

                // The end date is stored as the last second of its day, for example "<date>
                // 23:59:59", so the day itself still counts as valid.
                if (controlName.Equals("fdtmend"))
                {
                    strValue += " 23:59:59";
                }

                // The referrer box itself is not a column; it maps to fchrElectVipID,
                // fchrElectVipName and fdtmElectCount.
                if (controlName.Equals("fchrelecvip"))
                {
                 
                        // Choosing the member itself as its referrer cancels the whole save with a
                        // warning.
                        if (string.Compare(vipID, this.fchrElectVipID,true) == 0)
                        {
                            RetailMessageBox.ShowWarning("推荐人不能为自己！");
                            return false;
                        }
                    
                   
                        // Referrer columns are written only when the ID changed. A cleared
                        // referrer sets all three to NULL; a new one stores the ID and name and
                        // stamps fdtmElectCount with the server time.
                        if (string.Compare(this.fchrElectVipID, this.fchrOldElecVipID, true) != 0)
                        {
                            if (string.IsNullOrEmpty(this.fchrElectVipID))
                                sbSql.AppendFormat("fchrElectVipID=NULL,fchrElectVipName=NULL,fdtmElectCount=getdate(),");
                            else
                                sbSql.AppendFormat("fchrElectVipID='{0}',fchrElectVipName='{1}',fdtmElectCount=getdate(),", fchrElectVipID, (fchrElectVipName ?? string.Empty).Replace("'", "''"));
                        }
                    
                }
                else if ((cl is ExDatePicker) && string.IsNullOrEmpty(strValue))
                {
                    // An empty date picker other than fdtmend is written as NULL.
                    sbSql.AppendFormat("{0}=NULL,", controlName);
                }
                else
                {
                    // Every other value is written as a quoted string.
                    sbSql.AppendFormat("{0}='{1}',", controlName, strValue);
                }
            }
           
            // fbitexport is reset to '0' on every edit.
            sbSql.Append("fbitexport='0'");
            sbSql.AppendFormat(" where fchrvipconsumerid='{0}'", this.vipID);

            // Success means at least one row was updated; when no row matches vipID the method
            // returns false.
            iRecords = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sbSql.ToString());
            if (iRecords > 0)
            {
                return true;
            }
            else
            {
                return false;
            }

        }
        /// <summary>
        /// 确定
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnOk_Click(object sender, System.EventArgs e)
        {

            // Validation below runs in a fixed order and stops at the first failure, focusing the
            // field and showing a message.
            bool isNew = false;

            //verify VIP card class
            string fchrVipCode = ucContainer.GetControlValue("fchrVIPCardClassID").Trim();
            // The card class is required; the warning text differs depending on the
            // StoreAllowAppointVIPClass parameter.
            if (fchrVipCode.Equals(""))
            {
                (this.ucContainer.GetControl("fchrVIPCardClassID") as Control).Focus();

                // Only the wording depends on this parameter; the save is blocked either way.
                bool allowUpdateVipClass = Tools.GetBoolSysPara("StoreAllowAppointVIPClass");

                if(allowUpdateVipClass)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0150);
                }
                else
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0151);
                }

                return;
            }

            //verify VIP consumer fullname
            string fullName = ucContainer.GetControlValue("fnarconsumername").Trim();
            if (fullName.Equals(""))
            {
                (this.ucContainer.GetControl("fnarconsumername") as Control).Focus();
                RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0152);
                return;
            }

            //verify VIP consumer year
            string birthdayYear = ucContainer.GetControlValue("fintbirthdayyear").Trim();
            // Each birthday part is optional, but when it is filled it must be an integer in
            // range: year 1900–2099, month 1–12, day 1–31.
            int numValue = 0;
            if (!birthdayYear.Equals(""))
            {
                if (int.TryParse(birthdayYear, out numValue))
                {
                    if (numValue < 1900 || numValue > 2099)
                    {
                        (this.ucContainer.GetControl("fintbirthdayyear") as Control).Focus();
                        RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0153);
                        return;
                    }
                }
                else
                {
                    (this.ucContainer.GetControl("fintbirthdayyear") as Control).Focus();
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0154);
                    return;
                }
            }

            //verify VIP consumer month
            string birthdayMonth = ucContainer.GetControlValue("fintbirthdaymonth").Trim();
            if (!birthdayMonth.Equals(""))
            {
                if (int.TryParse(birthdayMonth, out numValue))
                {
                    if (numValue <= 0 || numValue >= 13)
                    {
                        (this.ucContainer.GetControl("fintbirthdaymonth") as Control).Focus();
                        RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0155);
                        return;
                    }
                }
                else
                {
                    (this.ucContainer.GetControl("fintbirthdaymonth") as Control).Focus();
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0156);
                    return;
                }
            }


            //verify VIP consumer day
            string birthdayDay = ucContainer.GetControlValue("fintbirthdayday").Trim();
            if (!birthdayDay.Equals(""))
            {
                if (int.TryParse(birthdayDay, out numValue))
                {
                    // The day is checked against 1–31 only, not against the chosen month; the day
                    // list built in SetBirthdayMonth limits the choice instead.
                    if (numValue <= 0 || numValue >= 32)
                    {
                        (this.ucContainer.GetControl("fintbirthdayday") as Control).Focus();
                        RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0157);
                        return;
                    }
                }
                else
                {
                    (this.ucContainer.GetControl("fintbirthdayday") as Control).Focus();
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0158);
                    return;
                }
            }

            // Trimmed; the checks below depend on whether it is empty.
            string strMobilePhone = ucContainer.GetControlValue("fnarmobilephone").Trim();

            if (string.IsNullOrEmpty(strMobilePhone))
            {
                // When IsMobileCheckOnly is on, a mobile number is required.
                if (Tools.GetBoolSysPara("IsMobileCheckOnly"))
                {
                    RetailMessageBox.ShowWarning("移动电话号码不能为空！");
                    return;
                }
            }

            //verify VIP consumer mobile phone
            if (!strMobilePhone.Equals(""))
            {
                long phoneNO = 0;
                // A number that is not exactly 11 digits only triggers a question, with No as
                // default, and the user may still go on; for example "1380013" (7 digits) asks
                // first.
                if (strMobilePhone.Length != 11 || !long.TryParse(strMobilePhone, out phoneNO))
                {
                    (this.ucContainer.GetControl("fnarmobilephone") as Control).Focus();
                    if (RetailMessageBox.ShowQuestion(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0159, MessageBoxDefaultButton.Button2) != DialogResult.Yes)
                    {
                        return;
                    }
                }
                // A non-empty number must also pass the online in-use check, which is given the
                // member's own ID (null when adding); when it fails, the save stops with no
                // further message.
                if (!VIPOnlineOperater.OpenCheckVipPhoneUsed(strMobilePhone, this.strVipConsumerID))
                {
                    return;
                }
            }

            // An SMS code is needed when adding, or when an edit changes the mobile number; the
            // comparison ignores case.
            bool isNeedSendCode = true;
            if (!this.IsAddConsumer && string.Compare(this.fchrOldMobilePhone, strMobilePhone, true) == 0)
            {
                isNeedSendCode = false;
            }

            // Found only when VIPMoblieSendCheck added the field; without it, SMS verification is
            // skipped entirely.
            ExVerifiControl txtMobileCheckCode = this.ucContainer.GetControl("fchrMobileCheckCode") as ExVerifiControl;

            if (txtMobileCheckCode != null)
            {
                if (isNeedSendCode)
                {
                    // The order matters: first a number, then an entered code, then the number
                    // must match the one the code was sent to, and last the code must match.
                    if (string.IsNullOrEmpty(strMobilePhone))
                    {
                        RetailMessageBox.ShowInformation("由于启用了短信验证的功能，请先输入会员的移动电话号码！");
                        return;
                    }

                    if (string.IsNullOrEmpty(txtMobileCheckCode.ControlValue))
                    {
                        RetailMessageBox.ShowWarning("由于启用了短信验证的功能，请输入短信验证码！");
                        return;
                    }

                    // VerifiPhone is the number recorded when the send button was clicked, so
                    // changing the number after sending asks for a new code.
                    if (string.Compare(txtMobileCheckCode.VerifiPhone, strMobilePhone, true) != 0)
                    {
                        RetailMessageBox.ShowInformation(string.Format("请给手机号为{0}的会员发送短信验证码！", strMobilePhone));
                        return;
                    }
                    else if (string.Compare(txtMobileCheckCode.VerificationCode, txtMobileCheckCode.ControlValue, true) != 0)
                    {
                        // The comparison with the sent code ignores case.
                        RetailMessageBox.ShowWarning("您输入的验证码错误，请重新输入！");
                        return;
                    }
                }
            }

            // The end date, when set, may not fall before the apply time.
            string endTime = ucContainer.GetControlValue("fdtmEnd").Trim();
            string applyTime = ucContainer.GetControlValue("fdtmApplyTime").Trim();
            if (!endTime.Equals(""))
            {
                // DateTime.Parse throws when the text cannot be read as a date, and nothing here
                // catches it.
                DateTime dtmApply = DateTime.Parse(applyTime);
                // The end date is taken as the last second of its day, so an apply time of 10:00
                // on that same day still passes.
                DateTime dtmEnd = DateTime.Parse(endTime + " 23:59:59");
                if (dtmEnd < dtmApply)
                {
                    (this.ucContainer.GetControl("fdtmEnd") as Control).Focus();
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0372);
                    return;
                }
            }

            // Required user-defined fields are found by the "vipcusdefine" substring in their
            // names; a Mustinput of any non-empty text counts as required.
            foreach (Control cl in this.ucContainer.Controls[0].Controls)
            {
                string controlName = cl.Name.ToLower();
                if (controlName.IndexOf("vipcusdefine") != -1)
                {
                    if ((cl is ExTextBox && (cl as ExTextBox).Mustinput.Length > 0 && string.IsNullOrEmpty((cl as ExTextBox).ControlValue))
                        || (cl is ExDatePicker && (cl as ExDatePicker).Mustinput.Length > 0 && string.IsNullOrEmpty((cl as ExDatePicker).ControlValue)))
                    {
                        // The message uses the caption up to the first ':' as the field name.
                        RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0063, (cl as ExTextBox).Caption.Split(new char[] { ':' })[0]));
                        cl.Select();
                        cl.Focus();
                        return;
                    }
                }
            }

            // Opened only in add mode; the card-code move and the insert share it.
            IDbTransaction tran = null;
            if (this.isAddConsumer)
            {
                //verify new card VIP code if use
                RefControl vipCodeRef = this.ucContainer.GetControl("fchrVipCode") as RefControl;
                // Reuses fchrVipCode, which until now held the card class value, to hold the new
                // card code.
                fchrVipCode = ucContainer.GetControlValue("fchrVipCode").Trim();

                // An empty code blocks the save only when the field carries a Mustinput value.
                if (fchrVipCode.Equals("") && vipCodeRef.Mustinput.Length > 0)
                {
                    (this.ucContainer.GetControl("fchrVipCode") as Control).Focus();
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0160);
                    return;
                }

                //verifyVIP code used exist other vip
                SqlConnection conn = new SqlConnection(SysPara.ConnectionString);
                // The connection is opened before the transaction starts; the lookup queries below
                // use separate connections, and only the UPDATE and the insert run on tran.
                SqlAccess.Open(conn);
                tran = SqlAccess.BeginTransaction(conn);

                //组装SQL语法，查出已存在其他会员的会员码
                string strsql = "";
                int index = 0;
                bool isApply = false;
                DataTable tb;
                string fchrVipConsumerName = "";
                string fchrVipConsumerID = "";
                string vipCode = "";
                string vipConsumerID = "";
                string[] arrVipCode;
                // Checks whether another member already holds this card code in its
                // comma-separated fchrVipCards list.
                if (!string.IsNullOrEmpty(fchrVipCode))
                {
                    // Commas are added around both the list and the code so that only whole
                    // entries match: ",A1,B2," LIKE "%,B2,%" matches, but code "B" does not.
                    strsql = string.Format("SELECT Vipconsumer.fchrvipconsumerid,fchrvipcards,Vipconsumer.fnarconsumername FROM Vipconsumer WITH(NOLOCK) WHERE ','+fchrVipCards+',' LIKE '%,{0},%'", fchrVipCode.Replace("'", "''"));
                    tb = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strsql);
                    if (tb != null && tb.Rows.Count > 0)
                    {
                        foreach (DataRow row in tb.Rows)
                        {
                            vipConsumerID = row["fchrVipCards"].ToString();
                            // Rebuilds that member's list without the matched code; for "A1,B2,C3"
                            // and code "B2", vipCode becomes "A1,C3". vipCode is reset for every
                            // row.
                            arrVipCode = vipConsumerID.Split(',');
                            vipCode = "";
                            for (index = 0; index < arrVipCode.Length; index++)
                            {
                                // The comparison is exact and case-sensitive, which is why the
                                // LIKE match is checked again here.
                                if (arrVipCode[index] == fchrVipCode)
                                {
                                    isApply = true;
                                    fchrVipConsumerName = row["fnarconsumername"].ToString();
                                    fchrVipConsumerID = row["fchrvipconsumerid"].ToString();

                                }
                                else if (vipCode.Length > 0)
                                {
                                    vipCode = vipCode + "," + arrVipCode[index];
                                }
                                else
                                {
                                    vipCode += arrVipCode[index];
                                }
                            }

                            // Stops at the first member that really holds the code, so vipCode and
                            // the ID belong to that row.
                            if (isApply) { break; }


                        }
                    }
                }

                //判断返回的结果是否有值
                if (isApply)
                {
                    // Asks, with No as default, whether to move the code from the named member;
                    // declining returns without saving.
                    string strUpdateMessage = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0161, fchrVipConsumerName);
                    if (RetailMessageBox.ShowQuestion(strUpdateMessage, MessageBoxDefaultButton.Button2) != DialogResult.Yes)
                    {
                        return;
                    }
                    else
                    {
                        // The code is removed from the other member inside the same transaction as
                        // the insert, so a failed insert rolls it back as well.
                        strsql = string.Format("UPDATE  Vipconsumer SET fchrvipcards='{0}' WHERE fchrvipconsumerid='{1}'", vipCode.Replace("'", "''"), fchrVipConsumerID);
                        SqlAccess.ExecuteNonQuery(tran, CommandType.Text, strsql);
                    }

                }
                // Kept in the vipCode field, which callers can read through VIPCode after the
                // dialog closes.
                this.vipCode = fchrVipCode;

            }

            if (this.isAddConsumer)
            {
                try
                {
                    // Stored in the field so that callers can read ConsumerName and so that
                    // VipConsumerAdd can write the name into VipCodeCollate.
                    this.fchrVipConsumerName = ucContainer.GetControlValue("fnarconsumername").Trim();
                    // Inserts the member and links the card code; it returns false when no rows
                    // were affected.
                    if (this.VipConsumerAdd(tran))
                    {
                        // The class name is exposed through VIPCardClassName after a successful
                        // add.
                        this.fchrVIPCardClass = (this.ucContainer.GetControl("fchrVIPCardClassID") as RefControl).RefName.Trim();
                        this.DialogResult = DialogResult.OK;
                        RetailMessageBox.ShowInformation(this, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0162);
                        // Committed after the success message; the online push below runs outside
                        // the transaction.
                        tran.Commit();

                        VIPConsumerInfo updatCon = new VIPConsumerInfo();
                        string error = string.Empty;
                        // Re-reads the new row with aliased columns plus the store name and
                        // account ID as literals, in the shape the online save expects.
                        DataTable tablemain = SqlAccess.ExecuteDataTable(SysPara.ConnectionString,
                                string.Format(@"SELECT *,dbo.VipConsumer.fchrEmployee AS fchrTransactor , dbo.VipConsumer.fchrStoreid AS fchrDigStore, dbo.VipConsumer.fchrVipCards AS fchrVIPCode,'{0}' AS fchrSource, '{1}' AS fchrAccountID 
                                                                               FROM VipConsumer WITH(NOLOCK) WHERE fchrVipConsumerID='{2}'",
                                Tools.GetStringSysPara("StoreName"),
                                Tools.GetStringSysPara("AccountId"),
                                this.newVipConsumerID));
                        updatCon.DetailData = tablemain;

                        // A push error is logged only; the local member is already committed.
                        string msg = VIPOnlineOperater.SaveVIPConsumerInfo(updatCon, ref error);

                        // No error text means success; the returned XML is then read for the
                        // member's fintwechatid.
                        if (!string.IsNullOrEmpty(error))
                        {
                            UFIDA.Retail.Utility.Logger.WriteLine("门店新增会员时，在线保存会员出错：" + error);
                        }
                        else
                        {
                            //把微信号保存到门店的会员信息
                            string strWxID = string.Empty;
                            XmlDocument vipConsumerDoc = null;
                            try
                            {
                                vipConsumerDoc = new XmlDocument();
                                vipConsumerDoc.LoadXml(msg);
                                XmlNode vipConsumerNode = vipConsumerDoc.DocumentElement;
                                // Reads the fintwechatid attribute of the response's root element;
                                // a missing attribute, or text that is not a number, throws and is
                                // logged below.
                                strWxID = vipConsumerNode.Attributes.GetNamedItem("fintwechatid").InnerXml;

                                // The value must parse as a long; it is then stored on the new row
                                // with a parameterized UPDATE on its own connection.
                                long wechatID = long.Parse(strWxID.Trim());
                                string sql = "update VipConsumer set fintWechatID=@fintWechatID where fchrvipconsumerid=@fchrvipconsumerid";
                                using (SqlConnection wxConn = new SqlConnection(SysPara.ConnectionString))
                                using (SqlCommand wxCmd = new SqlCommand(sql, wxConn))
                                {
                                    wxCmd.CommandType = CommandType.Text;
                                    wxCmd.Parameters.AddWithValue("@fintWechatID", wechatID);
                                    wxCmd.Parameters.AddWithValue("@fchrvipconsumerid", newVipConsumerID);
                                    wxConn.Open();
                                    wxCmd.ExecuteNonQuery();
                                }

                            }
                            catch (Exception ex)
                            {
                                UFIDA.Retail.Utility.Logger.WriteLine("在线推送会员后，更新fintwechatid" + strWxID + "错误" + ex.ToString());
                            }
                            finally { vipConsumerDoc = null; }
                        }
                    }
                    else
                    {
                        // On a failed insert the name is cleared so that callers do not read a
                        // member that was not saved.
                        this.fchrVipConsumerName = "";
                        this.btnOk.DialogResult = DialogResult.No;
                    }
                }
                catch (Exception ex)
                {
                    // Any exception in the insert, commit or push steps is logged and shown. The
                    // transaction is then rolled back; after a commit this call can itself throw.
                    UFIDA.Retail.Utility.Logger.WriteLine("vipadd error:" + ex.ToString());
                    RetailMessageBox.ShowInformation(this, ex.Message);
                    tran.Rollback();
                    this.btnOk.DialogResult = DialogResult.No;

                }
            }
            else
            {
                // The edit path uses no transaction; VipConsumerModify runs a single UPDATE.
                if (this.VipConsumerModify())
                {
                    RetailMessageBox.ShowInformation(this, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0162);
                    // After a successful edit, VipOperate is set up with the retail form, card
                    // code and member ID, and Init is called.
                    VipOperate vipOp = new VipOperate();
                    vipOp.FormRetail = this.objFormRetail;
                    vipOp.VipCode = this.vipCode;
                    vipOp.VipID = this.VIPID;
                    vipOp.Init();
                    this.btnOk.DialogResult = DialogResult.OK;
                }
                else
                {
                    this.btnOk.DialogResult = DialogResult.No;
                }
            }
            // The dialog closes after every save attempt that got this far, whether it succeeded
            // or failed; the validation returns above keep it open.
            this.Close();
        }
        /// <summary>
        /// 取消
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            // btnCancel also has DialogResult Cancel and is the form's CancelButton, so Esc ends
            // up here.
            this.Close();
        }
        /// <summary>
        /// 格式化数量、金额等数据
        /// </summary>
        /// <param name="decimalDigits">小数点位数</param>
        /// <returns>格式化字符串</returns>
        private string DecimalToFormat(string decimalDigits)
        {
            // An empty or null digit count gives an integer format.
            if (decimalDigits == null || decimalDigits == "")
            {
                return "#0";
            }

            // Appends one '0' per digit: "2" gives "#0.00" and "0" gives "#0.". Text that is not a
            // number makes Convert.ToInt32 throw.
            string strDecimalDigits = "#0.";
            int Count = Convert.ToInt32(decimalDigits);

            for (int i = 0; i < Count; i++)
            {
                strDecimalDigits += "0";
            }

            return strDecimalDigits;
        }

        /// <summary>
        /// ESC退出
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void frmVIPConsumerInfoModify_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            // Key value 27 is Esc, which closes the form.
            if (e.KeyValue.Equals(27))
            {
                this.Close();
            }
        }


        /// <summary>
        /// 接受从form中传来的retail的值
        /// </summary>
        public FormRetail FormRetail
        {
            set
            {
                // Also seeds vipCode from the retail form's card-code label, so it should be set
                // before the dialog is shown.
                this.objFormRetail = value;
                this.vipCode = objFormRetail.vipCardCodeLab.Value;
            }
        }      
        /// <summary>
        /// 添加会员信息
        /// </summary>
        /// <returns></returns>
        private bool VipConsumerAdd(IDbTransaction tran)
        {
            // Builds a parameterized INSERT from the non-empty controls, followed by an UPDATE of
            // VipCodeCollate, and runs both on the caller's transaction.
            int iRecords = 0;
            string strValue = "";
            string controlName = "";	//	control name
            StringBuilder sbColumns = new StringBuilder();//columns
            StringBuilder sbColumnValues = new StringBuilder();//columns values
            StringBuilder sbSql = new StringBuilder();//sql
            // Sized one above the control count so the three referrer parameters fit; slots past
            // columnIndex stay null.
            SqlParameter[] aParameter = new SqlParameter[this.ucContainer.Controls[0].Controls.Count + 1];
            string strVipCode = "";
            int columnIndex = 0;
            // Columns and parameters are added in control order; columnIndex is the next free
            // parameter slot.
            foreach (Control cl in this.ucContainer.Controls[0].Controls)
            {
                controlName = cl.Name.ToLower();

                // The SMS code is not a column.
                if (controlName == "fchrmobilecheckcode")
                {
                    continue;
                }

                strValue = ucContainer.GetControlValue(cl.Name).Trim();
                // Empty fields are left out, so the columns take their database defaults.
                if (strValue.Equals(""))
                {
                    continue;
                }
                // The card code is kept aside and written as the literal fchrVipCards value, not
                // through a parameter.
                if (controlName.Equals("fchrvipcode"))
                {
                    strVipCode = strValue;
                    continue;
                }
                if (controlName.Equals("fchrelecvip"))
                {
                    // The referrer is saved only when the lookup set both its ID and its name;
                    // otherwise it is skipped.
                    if (string.IsNullOrEmpty(this.fchrElectVipID) || string.IsNullOrEmpty(this.fchrElectVipName))
                        continue;
                    sbColumns.AppendFormat("fchrElectVipID,fchrElectVipName,fdtmElectCount,");
                }
                else
                {
                    // The lower-cased control name is the column name and also the parameter name.
                    sbColumns.AppendFormat("{0},", controlName);
                }

                // Only non-empty values reach this point, so the end date always gets 23:59:59
                // appended.
                if (controlName == "fdtmend")
                {
                    if (string.IsNullOrEmpty(strValue))
                    {
                        aParameter.SetValue(new SqlParameter("@" + controlName, DBNull.Value), columnIndex);
                    }
                    else
                    {
                        aParameter.SetValue(new SqlParameter("@" + controlName, strValue + " 23:59:59"), columnIndex);
                    }
                }
                else
                {
                    // For the referrer this slot is written here and then overwritten below by
                    // @fchrElectVipID at the same index.
                    aParameter.SetValue(new SqlParameter("@" + controlName, strValue), columnIndex);
                }
                // The referrer fills three slots, with the link time formatted as yyyy-MM-dd
                // HH:mm:ss; every other field fills one slot and advances the index.
                if (controlName.Equals("fchrelecvip"))
                {
                    if (!string.IsNullOrEmpty(this.fchrElectVipID) && !string.IsNullOrEmpty(this.fchrElectVipName))
                    {
                        aParameter.SetValue(new SqlParameter("@fchrElectVipID", this.fchrElectVipID), columnIndex);
                        columnIndex++;
                        sbColumnValues.AppendFormat("@fchrElectVipID,");

                        aParameter.SetValue(new SqlParameter("@fchrElectVipName", this.fchrElectVipName), columnIndex);
                        columnIndex++;
                        sbColumnValues.AppendFormat("@fchrElectVipName,");

                        aParameter.SetValue(new SqlParameter("@fdtmElectCount", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")), columnIndex);
                        columnIndex++;
                        sbColumnValues.AppendFormat("@fdtmElectCount,");
                    }
                }
                else
                {
                    columnIndex++;
                    sbColumnValues.AppendFormat("@" + controlName + ",");
                }
            }

            // The new key is kept in newVipConsumerID for the online push after commit.
            string newID = Guid.NewGuid().ToString();
            newVipConsumerID = newID;
            // sbColumns already ends with a comma, so the fixed columns follow directly, for
            // example "Insert Into
            // vipconsumer(fnarconsumername,…,fbitexport,fchrvipconsumerid,fchrStoreid,fchrVipCards)".
            sbSql.Append("Insert Into vipconsumer(");
            sbSql.Append(sbColumns.ToString());            
            // Fixed values: fbitexport '0', the new GUID, the StoreId parameter and the card code
            // with its quotes doubled.
            sbSql.Append("fbitexport,");
            sbSql.Append("fchrvipconsumerid,");
            sbSql.Append("fchrStoreid,fchrVipCards");
            sbSql.Append(")Values(");
            sbSql.Append(sbColumnValues.ToString());            
            sbSql.Append("'0',");
            sbSql.AppendFormat("'{0}',", newID);
            sbSql.AppendFormat("'{0}',", SysPara.GetString("StoreId"));
            sbSql.AppendFormat("'{0}'", strVipCode.Replace("'", "''"));
            sbSql.Append(");");

            // The second statement in the same batch links the card code in VipCodeCollate to the
            // new member and its name.
            sbSql.Append("UPDATE VipCodeCollate SET fchrvipconsumerid =");
            sbSql.AppendFormat(" '{0}',fnarconsumername='{1}'", newID, (this.fchrVipConsumerName ?? string.Empty).Replace("'", "''"));            
            sbSql.AppendFormat(" Where fchrVipCode='{0}';", strVipCode.Replace("'", "''"));

            // The result is the combined row count of both statements, so the method returns true
            // when any row changed.
            iRecords = SqlAccess.ExecuteNonQuery(tran, CommandType.Text, sbSql.ToString(), aParameter);
            if (iRecords > 0)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        private void frmVIPConsumerInfoModify_FormClosing(object sender, FormClosingEventArgs e)
        {
            try
            {
                // Writes the current size and position back into the template node and saves the
                // file; any failure, such as a template that never loaded, is ignored.
                XmlNode node = xmlDoc.SelectSingleNode("Root/VipConsumer");
                // The indexer needs the height and width attributes to exist already, while
                // SetAttribute below creates the location attributes when they are missing.
                node.Attributes["EditVIPConsumerFormHeight"].Value = this.Height.ToString();
                node.Attributes["EditVIPConsumerFormWidth"].Value = this.Width.ToString();
                (node as XmlElement).SetAttribute("EditVIPConsumerFormLocationX", this.Location.X.ToString());
                (node as XmlElement).SetAttribute("EditVIPConsumerFormLocationY", this.Location.Y.ToString());
                string fchrBillTemplateID = "单据_零售单模板";
                string strUIXMLFile = Tools.GetTemplateFileFullName(string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), fchrBillTemplateID));
                // Saved to the same path Load reads, so the next dialog opens with this size and
                // position.
                this.xmlDoc.Save(strUIXMLFile);
            }
            catch
            {
            }
        }

        /// <summary>
        /// 设置编辑时，会员卡类是否可修改
        /// </summary>
        private void SetCardClassEnable()
        {
            // Applies only when editing a member whose row was found.
            if (this.isAddConsumer || string.IsNullOrEmpty(this.strVipConsumerID))
            {
                return;
            }

            // With StoreAllowAppointVIPClass off this leaves the control alone; the Shown handler
            // disables it in that case.
            if (!Tools.GetBoolSysPara("StoreAllowAppointVIPClass"))
            {
                return;
            }

            //判断该会员是否有交易
            string strSql = string.Format(@"SELECT fchrVIPConsumerID FROM RetailVouch WITH(NOLOCK) WHERE fchrVIPConsumerID='{0}' UNION " +
                            "SELECT fchrVIPConsumerID FROM VipRetailVouchDetail  WITH(NOLOCK)  WHERE fchrVIPConsumerID='{0}'", this.strVipConsumerID);
            // A member with any row in RetailVouch or VipRetailVouchDetail keeps its card class
            // locked; one with no sales may change it.
            DataTable dtVipSaleData = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
            RefControl refVipCardClass = this.ucContainer.GetControl("fchrVIPCardClassID") as RefControl;
            if (refVipCardClass != null)
            {
                if (dtVipSaleData == null || dtVipSaleData.Rows.Count == 0)
                {
                    refVipCardClass.EnableControl = "true";
                }
                else
                {
                    refVipCardClass.EnableControl = "false";
                }
            }
        }

        /// <summary>
        /// 窗体Shown事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void frmVIPConsumerInfoModify_Shown(object sender, EventArgs e)
        {
            // Runs after Load, so with the parameter off the card class stays locked whatever
            // LoadControl and SetCardClassEnable set.
            if (!Tools.GetBoolSysPara("StoreAllowAppointVIPClass"))
            {
                RefControl refVipCardClass = this.ucContainer.GetControl("fchrVIPCardClassID") as RefControl;
                refVipCardClass.EnableControl = "false";
            }
        }

        /// <summary>
        /// 应用界面文字
        /// </summary>
        private void ApplyUIText()
        {
            // Button and title text come from resources, replacing the designer text.
            this.btnCancel.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVIPConsumerInfoModify_btnCancel_Text;
            this.btnOk.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVIPConsumerInfoModify_btnOk_Text;
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVIPConsumerInfoModify_Text;
        }

        #region 读卡器相关代码
        /// <summary>
        /// Puts the scanned code into whichever of the two fields has focus, then sends Tab to move
        /// focus onward.
        /// </summary>
        private void cardScanner1_cardScannedEvent(string cardCode)
        {
            RefControl NvipCode = this.ucContainer.GetControl("fchrVipCode") as RefControl;
            ExTextBox txtElecVip = this.ucContainer.GetControl("fchrElecVip") as ExTextBox;
            if (NvipCode != null && NvipCode.TextBox.Focused)
            {
                NvipCode.ControlValue = cardCode;
                SendKeys.Send("{Tab}");
            }

            if (txtElecVip != null && txtElecVip.TextBox.Focused)
            {
                txtElecVip.ControlValue = cardCode;
                SendKeys.Send("{Tab}");
            }
        }

        /// <summary>
        /// Reports to the scanner whether an enabled card-code or referrer box has focus; any other
        /// focus returns false.
        /// </summary>
        private bool cardScanner1_cardScanningEvent()
        {
            bool isVipCodeFocused = false;
            bool isElecVipFocused = false;

            RefControl vipCode = this.ucContainer.GetControl("fchrVipCode") as RefControl;
            ExTextBox txtElecVip = this.ucContainer.GetControl("fchrElecVip") as ExTextBox;

            if (vipCode != null)
            {
                isVipCodeFocused = vipCode.TextBox.Enabled && vipCode.TextBox.Focused;
            }

            if (txtElecVip != null)
            {
                isElecVipFocused = txtElecVip.TextBox.Enabled && txtElecVip.TextBox.Focused;
            }

            if (isVipCodeFocused || isElecVipFocused)
            {
                return true;
            }

            return false;          
        }




        /// <summary>
        /// The scanner is opened while the dialog is active and closed when it is not.
        /// </summary>
        private void frmVIPConsumerInfoModify_Activated(object sender, EventArgs e)
        {
            cardScanner1.OpenCardScanner();
        }

        private void frmVIPConsumerInfoModify_Deactivate(object sender, EventArgs e)
        {
            cardScanner1.CloseCardScanner();
        }
        #endregion

        /// <summary>
        /// Emptying the card-code box clears the scanner's last code.
        /// </summary>
        private void TextBox_TextChanged(object sender, EventArgs e)
        {
            TextBox txtVipCode = sender as TextBox;
            if (txtVipCode.TextLength == 0)
            {
                cardScanner1.ClearOldCardCode();
            }
        }

        /// <summary>
        /// Handler for TextLeave on the referrer box.
        /// </summary>
        public void SetVipConsumerForLeaveEvent(object sender, gerenalEventAgrs e)
        {
            ForVip(sender, e);           
        }

        /// <summary>
        /// Resolves the typed referrer text to one member; each failure clears the referrer fields
        /// and the box.
        /// </summary>
        private void ForVip(object sender, gerenalEventAgrs args)
        {
            ExTextBox textBox = sender as ExTextBox;            

            try
            {
                // An empty box clears the referrer, which on save writes NULLs in edit mode or
                // leaves the columns out in add mode.
                if (string.IsNullOrEmpty(textBox.ControlValue))
                {
                    fchrElectVipName = "";
                    fchrElectVipID = "";
                    return;
                }

                // Looks up both the encrypted and the plain text, since phone and certificate
                // columns may hold either; quotes are doubled before encryption.
                string fchrEncryptValue = DESCryptoServiceHelper.Encrypt(textBox.ControlValue.Trim().Replace("'", "''"));
                string fchrDecryptValue = textBox.ControlValue.Trim().Replace("'", "''");
                // A local search first, then BindVipResult, which may query the online service.
                DataTable dt = SelectVipConsumer(fchrEncryptValue, fchrDecryptValue);
                BindVipResult(args, textBox, dt, fchrEncryptValue, fchrDecryptValue);
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowException(ex.Message);
                fchrElectVipName = "";
                fchrElectVipID = "";
                textBox.ControlValue = "";
                textBox.TextBox.Text = "";
                textBox.TextBox.Focus();
                Logger.WriteLine(ex.ToString()); 
            }
        }

        /// <summary>
        /// Returns name, ID and class of members matching the text.
        /// </summary>
        private DataTable SelectVipConsumer(string encryptValue, string decryptValue)
        {
            StringBuilder selectVipIDs = new StringBuilder();
            // Only members whose fbitNoUsed is 0 or null; the value matches a whole entry of the
            // card list, the name, or the plain or encrypted phone, mobile or certificate number.
            selectVipIDs.AppendFormat(" ISNULL(vipconsumer.fbitNoUsed,0) = 0 and ((','+VipConsumer.fchrVipCards+',' like '%,{0},%') or ", decryptValue);
            selectVipIDs.AppendFormat(" (VipConsumer.fnarconsumername='{0}') or ", decryptValue);
            selectVipIDs.AppendFormat(" (fnarPhone='{0}') or (fnarPhone='{1}') or ", decryptValue, encryptValue);
            selectVipIDs.AppendFormat(" (fnarMobilePhone='{0}') or (fnarMobilePhone='{1}') or ", decryptValue, encryptValue);
            selectVipIDs.AppendFormat(" (fnarcertificatecode='{0}') or (fnarcertificatecode='{1}'))", decryptValue, encryptValue);

            StringBuilder selectVipSql = new StringBuilder();
            selectVipSql.Append("SELECT VipConsumer.fnarconsumername, VipConsumer.fchrvipconsumerid, VipConsumer.fchrVIPCardClassID ");
            selectVipSql.Append("FROM VipConsumer  ");
            selectVipSql.AppendFormat("WHERE {0}", selectVipIDs);
            return SqlAccess.ExecuteDataTable(SysPara.ConnectionString, selectVipSql.ToString());
        }

        /// <summary>
        /// Decides the referrer from the local result, falling back to the online service when
        /// nothing was found locally.
        /// </summary>
        private void BindVipResult(gerenalEventAgrs args, ExTextBox textBox, DataTable table, string encryptValue, string decryptValue)
        {
            ExTextBox txtElecVip = this.ucContainer.GetControl("fchrElecVip") as ExTextBox;
            // A null table means the query failed.
            if (table == null)
            {
                RetailMessageBox.ShowWarning("检索会员失败！");
                return;
            }

            if (table.Rows.Count == 0)
            {
                // dr is fixed at Yes, so no local match always goes on to the online query.
                DialogResult dr = DialogResult.Yes;
                if (DialogResult.Yes == dr)
                {
                    CursorHelper.SetCursorWaiting();
                    DataSet ds = new DataSet();
                    string errorText = "";
                    // Searches online with the typed text.
                    int intQueryResult = VIPOnlineOperater.QueryVIPConsumer(decryptValue, decryptValue, "", ref errorText, ref ds);
                    // -1 with error text shows the error and clears the box; -1 without error text
                    // matches none of the branches, leaving the table empty and the referrer
                    // unset.
                    if (intQueryResult == -1)
                    {
                        if (!string.IsNullOrEmpty(errorText))
                        {
                            RetailMessageBox.ShowExclamation(errorText);
                            textBox.ControlValue = "";
                            textBox.TextBox.Text = "";
                            textBox.TextBox.Focus();
                            return;
                        }
                    }
                    else if (ds.Tables[0].Rows.Count == 1)//在线服务返回一行
                    {
                        // A single online match is rejected when it is disabled, expired before
                        // today, or has a stop date on or after today.
                        bool fbitNoUsed = Tools.GetBoolColumnValue(ds.Tables[0].Rows[0]["fbitNoUsed"]);//已经停用
                        DateTime fdtmEnd = DateTime.MaxValue;
                        if (fbitNoUsed)
                        {
                            RetailMessageBox.ShowExclamation("会员已停用！");
                            textBox.ControlValue = "";
                            textBox.TextBox.Text = "";
                            textBox.TextBox.Focus();
                            return;
                        }
                        if (Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fdtmEnd"]).Length > 0)
                        {
                            DateTime.TryParse(Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fdtmEnd"]), out fdtmEnd);
                            if (fdtmEnd.Date < DateTime.Now.Date)
                            {
                                RetailMessageBox.ShowExclamation("会员已不在有效期内！");
                                textBox.ControlValue = "";
                                textBox.TextBox.Text = "";
                                textBox.TextBox.Focus();
                                return;
                            }
                        }

                        if (Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fdtmStop"]).Length > 0)
                        {
                            DateTime.TryParse(Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fdtmStop"]), out fdtmEnd);
                            if (fdtmEnd.Date >= DateTime.Now.Date)
                            {
                                RetailMessageBox.ShowExclamation("会员已停用！");
                                textBox.ControlValue = "";
                                textBox.TextBox.Text = "";
                                textBox.TextBox.Focus();
                                return;
                            }
                        }



                        // An accepted online match is appended to the local table so the
                        // single-row branch below takes it.
                        DataRow insertRow = table.NewRow();
                        insertRow["fnarconsumername"] = ds.Tables[0].Rows[0]["fnarconsumername"];
                        insertRow["fchrvipconsumerid"] = ds.Tables[0].Rows[0]["fchrvipconsumerid"];
                        insertRow["fchrvipcardclassid"] = ds.Tables[0].Rows[0]["fchrvipcardclassid"];
                        table.Rows.Add(insertRow);
                    }
                    else if (ds.Tables[0].Rows.Count > 1)
                    {
                        RetailMessageBox.ShowWarning("检索到的会员不唯一！");
                        textBox.ControlValue = "";
                        textBox.TextBox.Text = "";
                        textBox.TextBox.Focus();

                        CursorHelper.RestoreCursor();
                        return;
                    }
                    else
                    {
                        RetailMessageBox.ShowWarning("检索会员失败！");
                        textBox.ControlValue = "";
                        textBox.TextBox.Text = "";
                        textBox.TextBox.Focus();
                        CursorHelper.RestoreCursor();
                        return;
                    }

                    CursorHelper.RestoreCursor();
                }
            }

            // Exactly one row sets the referrer name and ID, and the box shows the name.
            if (table.Rows.Count == 1)
            {
                fchrElectVipName = Tools.GetStringColumnValue(table.Rows[0]["fnarconsumername"]);
                fchrElectVipID = Tools.GetStringColumnValue(table.Rows[0]["fchrvipconsumerid"]);
                txtElecVip.TextBox.Text = fchrElectVipName;
                        
            }
            else if (table.Rows.Count > 1)            
            {
                // Several matches are rejected; the user must type something that matches only one
                // member.
                RetailMessageBox.ShowWarning("检索到的会员不唯一！");
                textBox.ControlValue = "";
                textBox.TextBox.Text = "";
                textBox.TextBox.Focus();
            }
        }

        void txtMobilePhone_TextChanged(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Sends an SMS code to the mobile number typed and records the code and number on the
        /// control for btnOk_Click to check.
        /// </summary>
        void verifiMobileCheckCode_onClick(object sender, gerenalEventAgrs e)
        {
            try
            {
                ExTextBox txtMobilePhone = this.ucContainer.GetControl("fnarmobilephone") as ExTextBox;
                ExVerifiControl verifiMobileCheckCode = this.ucContainer.GetControl("fchrMobileCheckCode") as ExVerifiControl;
                string strMobilePhone = txtMobilePhone.TextBox.Text.Trim();
                // The number is recorded before sending, so btnOk_Click compares against the
                // number last used to try a send.
                verifiMobileCheckCode.VerifiPhone = strMobilePhone;
                string checkCode = string.Empty;

                // An empty number resets IsSendOver and moves focus to the phone field.
                if (string.IsNullOrEmpty(strMobilePhone))
                {
                    RetailMessageBox.ShowWarning("请先输入移动电话号码。");
                    verifiMobileCheckCode.IsSendOver = false;
                    txtMobilePhone.SetFocus();
                    return;
                }

                //verify VIP consumer mobile phone
                if (!string.IsNullOrEmpty(strMobilePhone))
                {
                    // Stricter than btnOk_Click: the number must be numeric, start with 1 and have
                    // 11 digits, or the user is asked whether to send anyway.
                    if (!Tools.IsNumber(strMobilePhone) || !strMobilePhone.StartsWith("1") || strMobilePhone.Length != 11)
                    {
                        if (RetailMessageBox.ShowQuestion("移动电话号码可能不正确，是否继续发送验证码？") == DialogResult.No)
                        {
                            verifiMobileCheckCode.IsSendOver = false;
                            return;
                        }
                    }
                }
                // On success the returned code is stored on the control; when the call returns
                // false, nothing changes.
                if (VIPOnlineOperater.GetVerifiCodeToPhone(strMobilePhone, "1", ref checkCode))
                {
                    verifiMobileCheckCode.IsSendOver = true;
                    verifiMobileCheckCode.VerificationCode = checkCode;
                    verifiMobileCheckCode.VerifiPhone = strMobilePhone;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine("verifiMobileCheckCode_onClick error:" + ex.ToString());
                RetailMessageBox.ShowException(ex.Message);
            }
        }

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Releases the components container, which holds the card scanner.
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows 窗体设计器生成的代码
        /// <summary>
        /// Designer layout: ucContainer fills the form above a 43-pixel button panel. The card
        /// scanner's two events and the form's Load, Shown, Activated, Deactivate, FormClosing and
        /// KeyDown events are wired to the handlers above.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.ucContainer = new UFIDA.Retail.Components.UCValueControlContainer();
            this.panel1 = new System.Windows.Forms.Panel();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnOk = new System.Windows.Forms.Button();
            this.cardScanner1 = new CardScanner(this.components);
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // ucContainer
            // 
            this.ucContainer.ColumnCount = 2;
            this.ucContainer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ucContainer.Location = new System.Drawing.Point(0, 0);
            this.ucContainer.Name = "ucContainer";
            this.ucContainer.Size = new System.Drawing.Size(473, 306);
            this.ucContainer.TabIndex = 0;
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.groupBox1);
            this.panel1.Controls.Add(this.btnCancel);
            this.panel1.Controls.Add(this.btnOk);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel1.Location = new System.Drawing.Point(0, 306);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(473, 43);
            this.panel1.TabIndex = 3;
            // 
            // groupBox1
            // 
            this.groupBox1.Dock = System.Windows.Forms.DockStyle.Top;
            this.groupBox1.Location = new System.Drawing.Point(0, 0);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(473, 2);
            this.groupBox1.TabIndex = 5;
            this.groupBox1.TabStop = false;
            // 
            // btnCancel
            // 
            this.btnCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(386, 10);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 4;
            this.btnCancel.Text = "退出(&Q)";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOk
            // 
            this.btnOk.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnOk.Location = new System.Drawing.Point(295, 10);
            this.btnOk.Name = "btnOk";
            this.btnOk.Size = new System.Drawing.Size(75, 23);
            this.btnOk.TabIndex = 3;
            this.btnOk.Text = "完成(&F)";
            this.btnOk.UseVisualStyleBackColor = true;
            this.btnOk.Click += new System.EventHandler(this.btnOk_Click);
            // 
            // cardScanner1
            // 
            this.cardScanner1.cardScannedEvent += new CardScanner.CardScannedHandler(this.cardScanner1_cardScannedEvent);
            this.cardScanner1.cardScanningEvent += new CardScanner.CardScanningHandler(this.cardScanner1_cardScanningEvent);
            // 
            // frmVIPConsumerInfoModify
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(236, 244, 249);
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(473, 349);
            this.Controls.Add(this.ucContainer);
            this.Controls.Add(this.panel1);
            this.MinimizeBox = false;
            this.Name = "frmVIPConsumerInfoModify";
            this.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "修改";
            this.Deactivate += new System.EventHandler(this.frmVIPConsumerInfoModify_Deactivate);
            this.Load += new System.EventHandler(this.VIPConsumerInfoModify_Load);
            this.Shown += new System.EventHandler(this.frmVIPConsumerInfoModify_Shown);
            this.Activated += new System.EventHandler(this.frmVIPConsumerInfoModify_Activated);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmVIPConsumerInfoModify_FormClosing);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.frmVIPConsumerInfoModify_KeyDown);
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion
	}
}
