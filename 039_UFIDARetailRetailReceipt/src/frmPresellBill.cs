/*
 * Shows a dialog that collects a planned shipment date and a memo for a pre-sale, and optionally
 * the store that will fill the order. The constructor reads the pre-sale mode and, when it is
 * nonzero, builds a store reference control at runtime and makes the form taller to fit it. The
 * caller must set FormRetail before the form loads, because both Load and the OK check read its
 * ItemData.RepairBillDate. On OK the date is validated and the chosen store is classified into
 * iPreSellType. The caller then reads the public store fields, PlanShipmentDate and Memo.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Data;
using UFIDA.Retail.Components;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Discount;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 文件名  :frmPresellBill.cs
    /// 程序说明：对单据的预订支持
    /// 文件功能描述:
    /// 在门店销售管理系统资源中设置：
    /// 零售小票--->>操作选项--->>是否使用预订模式   PreItemFlag
    /// 销售预订  IsPreSaleMode
    /// 预订门店类型 PresellStoreType
    /// </summary>
    public partial class frmPresellBill : System.Windows.Forms.Form
    {
        /// <summary>
        /// Created only by AddJHMDControl when the mode is nonzero; when it stays null, btnOK_Click
        /// falls back to the current store.
        /// </summary>
        UFIDA.Retail.Components.RefControl refJHMD;
        PresellType curPreselType;
        /// <summary>
        /// After OK: 1 means another store under the same account, 2 means a store under a
        /// different account.
        /// </summary>
        public int iPreSellType = 0; // 0--本门店
        private DateTime shipmentDate;
        /// <summary>
        /// Must be assigned through FormRetail before the form is shown, or Load and
        /// BillDateCompare dereference null.
        /// </summary>
        FormRetail objFormRetail;

        /// <summary>
        /// When false, InitPreselType forces the Self mode whatever the system parameter says.
        /// </summary>
        private bool canDoForOtherStore = true;
        /// <summary>
        /// These three store fields are filled only when OK succeeds and stay empty after a cancel.
        /// </summary>
        public string strStoreName = "";
        public string strStoreCode = "";
        public string strStoreDefineID = "";


        public frmPresellBill(bool canDoForOtherStore)
        {
            InitializeComponent();
            ApplyUIText();
            // This must be assigned before AddJHMDControl runs, because InitPreselType reads it.
            this.canDoForOtherStore = canDoForOtherStore;
            this.txtPlanShipmentDate.Format = SysPara.FormatDateTime();
            this.AddJHMDControl();

        }

        /// <summary>
        /// 确定预订模式
        /// </summary>
        private void InitPreselType()
        {
            //预订模式设置 --0--是否启用预订销售--IsPreSaleMode  PresellType
            curPreselType = (PresellType)Tools.GetIntSysPara("IsPreSaleMode");

            // With no WHERE clause, ExecuteScalar returns the first column of the first row the
            // table yields.
            string tmpSql = "select fchrstoretypecode from storedefine ";
            object obj = UFIDA.Retail.Utility.SqlAccess.ExecuteScalar(UFIDA.Retail.Common.SysPara.ConnectionString, CommandType.Text,tmpSql);

            // A missing row or any store type code other than "01" limits pre-sale to the own
            // store.
            if (!canDoForOtherStore || obj == null || obj.ToString().Trim() != "01")
                curPreselType = PresellType.Self;
        }

        /// <summary>
        /// 生成完整预订控件
        /// </summary>
        private void AddJHMDControl()
        {
            // This call must run first, since curPreselType decides whether the reference is built
            // and which filter it gets.
            InitPreselType();
            //销售预订
            if (curPreselType != 0)
            {
                this.SuspendLayout();
                this.refJHMD = new RefControl();
                this.refJHMD.BackColor = System.Drawing.Color.WhiteSmoke;
                this.refJHMD.Name = "refJHMD";
                this.refJHMD.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0059;
                this.refJHMD.TabIndex = 1;
                this.refJHMD.PageNumber = "2";
                this.refJHMD.TempalteID = "Ref_StoreForPresell";
                //参照回填事件
                this.refJHMD.FillControl += new CustomEventHandler(this.refJHMD_FillControl);
                // OtherOrganSupport offers pre-sale-enabled stores with mode 0 or the current
                // store, mode-1 stores of type '01' in the same account, and mode-2 stores of type
                // '01' in any account.
                if (curPreselType == PresellType.OtherOrganSupport)
                {
                    //可作为预订门店的门店类型：发货门店， 总部，本门店
                    this.refJHMD.ParentCondition = " ISNULL(fintIsPreSaleSys,0) = 1 AND ((ISNULL(fintIsPreSaleMode,0) = 0 OR fchrStoreDefineID='" + SysPara.GetString("StoreId") + "') OR (ISNULL(fintIsPreSaleMode,0) = 1 AND fchrStoreType='01' AND fchrAccountID='" + SysPara.GetString("AccountId") + "') OR (ISNULL(fintIsPreSaleMode,0) = 2 AND fchrStoreType='01')) ";
                }
                else
                {
                    // Otherwise the list is limited to the current account: stores of type '01'
                    // with a nonzero mode, plus the current store.
                    this.refJHMD.ParentCondition = " ISNULL(fintIsPreSaleSys,0) = 1 AND fchrAccountID='" + SysPara.GetString("AccountId") + "' AND ((ISNULL(fintIsPreSaleMode,0) > 0 AND fchrStoreType='01') OR fchrStoreDefineID='" + SysPara.GetString("StoreId") + "') ";
                };
                // ParentCondition goes inside a double-quoted attribute, so its single-quoted SQL
                // literals do not end the attribute.
                string tmpParam = string.Format("<Data><ShowIcon Value='true'/><Template Value='{0}'/><ParentCondition Value=\"{1}\"/></Data>", this.refJHMD.TempalteID, this.refJHMD.ParentCondition);
                System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
                doc.LoadXml(tmpParam);
                this.refJHMD.InitControl(doc.DocumentElement);
                // The reference starts on the current store, so OK passes without a selection and
                // yields type 0.
                this.refJHMD.ControlValue = SysPara.GetString("StoreId");
                this.refJHMD.RefID = SysPara.GetString("StoreId");
                this.refJHMD.RefNo = SysPara.GetString("StoreCode");
                this.refJHMD.RefName = SysPara.GetString("StoreName");
                this.refJHMD.Size = txtConsumerName.Size;
                // The reference takes the memo's slot, and the memo moves down by one row step.
                // With the designer values (date at 19, memo at 56) the memo moves to 112 - 19 =
                // 93.
                Point pt1 = new Point(txtConsumerName.Location.X, txtConsumerName.Location.Y * 2 - txtPlanShipmentDate.Location.Y);
                Point pt2 = txtConsumerName.Location;
                this.Controls.Add(refJHMD);
                // The form, separator and buttons shift down by the row gap plus the reference
                // height. If the reference keeps the memo's 21-pixel height, that is 37 + 21 = 58.
                int addNum = txtConsumerName.Location.Y - txtPlanShipmentDate.Location.Y + refJHMD.Height;
                this.Height = this.Height + addNum;
                lblLine.Location = new Point(lblLine.Location.X, lblLine.Location.Y + addNum);
                btnOK.Location = new Point(btnOK.Location.X, btnOK.Location.Y + addNum);
                btnCancel.Location = new Point(btnCancel.Location.X, btnCancel.Location.Y + addNum);
                this.refJHMD.Location = pt2;
                this.txtConsumerName.Location = pt1;

                this.ResumeLayout();

            }
        }

        /// <summary> 参照弹出时，修改显示 </summary>
        private void refJHMD_SelectFormOpenning(object sender, gerenalEventAgrs e)
        {
            
            string tmpSql = "SELECT COUNT(*) FROM ShipmentStoreDefine WITH(NOLOCK)";
            object objRecCount = UFIDA.Retail.Utility.SqlAccess.ExecuteScalar(UFIDA.Retail.Common.SysPara.ConnectionString, CommandType.Text, tmpSql);
            // COUNT(*) comes back as an int, so the cast holds. When no shipment stores are
            // defined, the popup lists every StoreDefine row, with empty region and organisation
            // columns.
            if ((int)objRecCount <= 0)
            {
                ((RefControl)sender).CustomSQL = "SELECT fchrStoreDefineID AS 门店ID,fchrStoreCode AS 门店编码,fchrStoreName AS 门店名称,NULL AS 地区名称,NULL AS 机构名称 FROM StoreDefine  WITH(NOLOCK)";
            }

        }

        /// <summary> 参照选择后的回填方法 </summary>
        protected void refJHMD_FillControl(object sender, gerenalEventAgrs e)
        {
        }

        protected void jHMDControl_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Enter)
            {
                // Enter opens the same query window as a click, passing null for the event args.
                jHMDControl_Click(sender, null);
            }
        }

        private void jHMDControl_Click(object sender, System.EventArgs e)
        {
            FormQuery frm = new FormQuery();
            // The retail-bill template is looked up under the DataPath system parameter, then
            // resolved by GetTemplateFileFullName.
            string TempletPath = string.Format("{0}\\Xml\\Receipt\\{1}", SysPara.GetSysPara("DataPath"), "单据_零售单模板.xml");
            TempletPath = Tools.GetTemplateFileFullName(TempletPath);
            frm.Init(TempletPath);
            frm.ShowDialog(this);
        }


        private void btnOK_Click(object sender, System.EventArgs e)
        {
            // The date check runs first; a failure leaves the dialog open with focus on the date.
            if (BillDateCompare(Tools.GetDateTime(txtPlanShipmentDate.ControlValue)))
            {
                if (this.refJHMD != null)
                {
                    // A cleared reference blocks confirmation with message YD0046.
                    if (string.IsNullOrEmpty(this.refJHMD.RefID) == true)
                    {
                        ItemData.MessageBox("预订", "YD0046");
                        return;
                    }
                    else
                    {
                        strStoreCode = this.refJHMD.RefNo;
                        strStoreDefineID = this.refJHMD.RefID;
                        strStoreName = this.refJHMD.RefName;
                        // The account that owns the chosen store decides the pre-sale type; the ID
                        // is cast to uniqueidentifier in SQL.
                        string tmpSql = "select fchrAccountID from ShipmentStoreDefine  with(nolock) where fchrStoreDefineID=cast('" + strStoreDefineID.Replace("'", "''") + "' as uniqueidentifier)";
                        System.Data.IDataReader iReader = UFIDA.Retail.Utility.SqlAccess.ExecuteReader(UFIDA.Retail.Common.SysPara.ConnectionString, CommandType.Text, tmpSql);
                        if (iReader.Read())
                        {
                            // For example, a store in another account gives 2, and a same-account
                            // store that is not StoreId gives 1. If no row is found, iPreSellType
                            // keeps its earlier value.
                            if (iReader[0].ToString() != Tools.GetStringSysPara("AccountId"))
                                this.iPreSellType = 2;
                            else
                                this.iPreSellType = strStoreDefineID == Tools.GetStringSysPara("StoreId") ? 0 : 1;

                            iReader.Close();
                            iReader = null;

                        }
                    }
                }
                else
                {
                    // With no reference control, the order is always for the current store.
                    strStoreCode = Tools.GetStringSysPara("StoreCode");
                    strStoreDefineID = Tools.GetStringSysPara("StoreId");
                    strStoreName = Tools.GetStringSysPara("StoreName");
                    this.iPreSellType = 0;
                }
                // The date is parsed again here; PlanShipmentDate is only meaningful after OK.
                shipmentDate = Tools.GetDateTime(txtPlanShipmentDate.ControlValue);
                DialogResult = DialogResult.OK;
                Close();
            }
        }

        public DateTime PlanShipmentDate
        {
            get { return shipmentDate; }
        }
        public string Memo
        {
            // The value is read live from the text box rather than captured on OK.
            get { return txtConsumerName.ControlValue; }
        }

        public FormRetail FormRetail 
        {
            get { return objFormRetail; }
            set { objFormRetail = value; }
        }

        #region 比较日期
        /// <summary>
        /// Returns true only when the planned date is at or after the bill's repair date. Otherwise
        /// it refocuses the date field and shows YD0036 with that date.
        /// </summary>
        private bool BillDateCompare(DateTime planShipmentDate)
        {
            bool result = false;
            DateTime itemDataBillDate = objFormRetail.ItemData.RepairBillDate;

            if (planShipmentDate.CompareTo(itemDataBillDate) >= 0)
                result = true;
            else
            {
                txtPlanShipmentDate.Select();
                txtPlanShipmentDate.Focus();
                ItemData.MessageBox("预订", "YD0036", itemDataBillDate.ToString(SysPara.FormatDateTime()));
            }
            return result;
        }

        #endregion

        private void frmPresellBill_Load(object sender, System.EventArgs e)
        {
            // The default is the end of the bill's day, for example 23:59:59 on the bill date, so
            // it passes BillDateCompare unless the user picks an earlier time.
            this.txtPlanShipmentDate.ControlValue = objFormRetail.ItemData.RepairBillDate.ToString(SysPara.FormatDate()) + " 23:59:59";
            this.txtPlanShipmentDate.Select();
            this.txtPlanShipmentDate.Focus(); ;

        }

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            string tmpKey = keyData.ToString();
            switch (tmpKey)
            {

                // Escape closes without setting DialogResult. The key is still passed to the base
                // handler afterwards.
                case "Escape":
                    this.Close();
                    break;

                default:
                    break;

            }
            return base.ProcessCmdKey(ref msg, keyData);
        }

        private void txtConsumerName_Load(object sender, EventArgs e)
        {

        }

        #region UI多语言支持
        /// <summary>
        /// 对界面上的文本控件应用多语言资源
        /// </summary>
        private void ApplyUIText()
        {
            this.txtPlanShipmentDate.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmPresellBill_txtPlanShipmentDate_Caption;
            this.txtPlanShipmentDate.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmPresellBill_txtPlanShipmentDate_ToolTips;
            this.btnCancel.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmPresellBill_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmPresellBill_btnOK_Text;
            this.txtConsumerName.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmPresellBill_txtConsumerName_Caption;
            this.txtConsumerName.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmPresellBill_txtConsumerName_ToolTips;
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmPresellBill_Text;
        }
        #endregion
    }
}
