/*
 * Builds and runs a modal dialog that collects header-level extra details for a retail receipt.
 * InitForm reads system parameters and the state of formRetail.ItemData and
 * formRetail.ModelRetailVouch to decide which fixed controls to create: sale type, shipment date,
 * center delivery, shipping store, delivery address, consignee, express company and number, remark
 * and modify flag. It then appends one control for each enabled header custom field in
 * RMUserDefBase, laying everything out two per row in pnContainer. On OK, btnOk_Click validates
 * the inputs, writes them onto formRetail's model and item data, copies custom values back by
 * reflection through SetRowValue, and closes with DialogResult.OK. formRetail and ParentRow must
 * be assigned before InitForm, and InitForm must run before the dialog is shown.
 */
using System;
using System.Data;
using System.Drawing;
using System.Reflection;
using System.Xml;
using System.Windows.Forms;

using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Components;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.Business.Common;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 表头其他信息窗口
    /// </summary>
    public class FormUHSetting : UFormBase
    {
        /// <summary>
        /// Host form whose ItemData and ModelRetailVouch supply every initial value and receive
        /// every result. InitForm, the Add methods and btnOk_Click use it without a null check, so
        /// it has to be set first.
        /// </summary>
        public FormRetail formRetail;
        #region 成员变量
        private System.ComponentModel.IContainer components;
        //控件生成容器
        private Panel pnContainer = new Panel();
        /// <summary>
        /// These fixed controls stay null unless InitForm creates them, and each one it creates
        /// goes into pnContainer. btnOk_Click tests most of them for null. txtComment and refJHMD
        /// are read only in branches whose conditions also created them.
        /// </summary>
        private UFIDA.Retail.Components.URefControl cboSaleType;
        private UFIDA.Retail.Components.ExDatePicker dateShipment;
        private URadioInfo zxps;
        private URadioInfo cmbModify;
        private URefControl refJHMD;
        private UTextInfo txtDeliverAdd;
        private UTextInfo txtCusPerson;
        private UTextInfo txtComment;
        private URefControl cboExpressName;
        private UTextInfo txtExpressCode;

        /// <summary>
        /// Backs ParentRow. InitForm reads fchritemid from it, and SetControlValue reads the
        /// columns named after each control.
        /// </summary>
        private DataRow _parentRow;
        private DataGrid _parentGrid;

        /// <summary>
        /// Snapshots of the model's delivery address and consignee, taken when AddDeliverAdd and
        /// AddCusPerson fill their boxes. After SetRowValue, btnOk_Click compares the model against
        /// them and resets PreSellDeliverType or PreSellCusPersonType to 0 when the text changed.
        /// </summary>
        private string OrgDeliver = "";
        private string OrgCusPerson = "";
        private string _productID = "";
        //授权编码
        private string _posName = "";
        private UFIDA.Retail.Components.URefControl refPos;
        /// <summary>
        /// Running tab index shared by MoveIndex and the custom-field loop. Each fixed control gets
        /// it as its TabIndex, and the index == 0 checks in the Add methods use it to decide which
        /// control takes first focus.
        /// </summary>
        private int intTabIndex = 0; //控件的Tab 序列
        public UFIDA.Retail.Discount.ItemData itemData;
        public bool isOnlyPos;
        public bool IsSavingCheck { get; set; }

        private int intMaxTop = 0; //最大控件的Top
        private ImageList imageList1;
        /// <summary>
        /// Backs PresellState. AddModify reads this field directly, not
        /// formRetail.ItemData.PresellState, so the caller must set PresellState before InitForm
        /// for that check to see the intended state.
        /// </summary>
        private int fintPresellState;
        /// <summary>
        /// 是否退货且引退单 
        /// </summary>
        private bool IsReferData
        {
            // True only for a line with negative quantity and a non-empty fchrCoRetailDetailID. A
            // null ParentRow gives false instead of throwing.
            get
            {
                bool bRet = false;
                if (ParentRow != null && UFIDA.Retail.Common.Tools.GetDblColumnValue(ParentRow["flotQuantity"]) < 0
                    && !string.IsNullOrEmpty(ParentRow["fchrCoRetailDetailID"].ToString()))
                {
                    bRet = true;
                }
                return bRet;
            }
        }
        /// <summary>
        /// 是否是统一品 
        /// </summary>
        private bool IsUniteItem
        {
            // True when ftinItemModel converts to 0. A null ParentRow gives false.
            get
            {
                bool bRet = false;
                if (ParentRow != null && UFIDA.Retail.Common.Tools.GetIntColumnValue(ParentRow["ftinItemModel"]) == 0)
                {
                    bRet = true;
                }
                return bRet;
            }
        }
        #endregion

        /// <summary>
        /// ApplyUIText runs after InitializeComponent, so the resource strings replace the designer
        /// captions of the buttons and the title.
        /// </summary>
        public FormUHSetting()
        {
            InitializeComponent();
            ApplyUIText();
            this.BackColor = Color.WhiteSmoke;
        }

        /// <summary>
        /// 清理正在使用的所有资源。
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows 窗体设计器生成的代码

        /// <summary>
        /// 设计器支持所需的方法 - 不要使用代码编辑器修改
        /// 此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormUHSetting));
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Size = new System.Drawing.Size(426, 148);
            // 
            // btnClose
            // 
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.Location = new System.Drawing.Point(372, 0);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(240, 7);
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(135, 7);
            this.btnOK.Text = "确定(&O)";
            this.btnOK.Click += new System.EventHandler(this.btnOk_Click);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Location = new System.Drawing.Point(0, 176);
            this.BottomPanel.Size = new System.Drawing.Size(434, 59);
            // 
            // imageList1
            // 
            this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList1.Images.SetKeyName(0, "");
            this.imageList1.Images.SetKeyName(1, "");
            // 
            // FormUHSetting
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size(434, 235);
            this.ControlBox = false;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormUHSetting";
            this.RightToLeftLayout = true;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "表头其他信息录入";
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmFreeItems_FormClosed);
            this.Shown += new System.EventHandler(this.frmFreeItems_Shown);
            this.Load += new System.EventHandler(this.frmFreeItems_Load);
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        #region 属性

        public System.Windows.Forms.DataGrid ParentGridDetail
        {
            set { _parentGrid = value; }
        }

        //预订状态
        public int PresellState
        {
            get
            {
                return fintPresellState;
            }
            set
            {
                fintPresellState = value;
            }
        }

        public System.Data.DataRow ParentRow
        {
            get { return _parentRow; }
            set { _parentRow = value; }
        }

        public string ProductID
        {
            get { return _productID; }
            set { _productID = value; }
        }

        /// <summary>
        /// 授权编码
        /// </summary>
        public string PosName
        {
            get { return _posName; }
            set { _posName = value; }
        }
        #endregion

        #region 方法
        /// <summary>
        /// 转义SQL字符串中的单引号
        /// </summary>
        private static string QuoteSql(string value)
        {
            // Doubles every single quote so a value can sit inside a quoted SQL literal, so it's
            // becomes it''s. Null becomes an empty string. Every query in this class that embeds a
            // runtime value passes it through here.
            return value == null ? "" : value.Replace("'", "''");
        }

        /// <summary>
        /// 移动控件位置索引
        /// </summary>
        /// <param name="row">控件行位置</param>
        /// <param name="index">Tab块位置</param>
        /// <param name="pos">控件列位置</param>
        public void MoveIndex(ref int row, ref int index, ref int pos)
        {
            // 行位置
            row = (index + 1) % 2 == 0 ? row + 1 : row + 0;
            // 列位置
            pos = pos + 1;
            // The column wraps back to 0 after 1, so controls alternate left and right. Starting
            // from row 0, index 0, column 0, successive calls give (0,1,1), then (1,2,0), then
            // (1,3,1), then (2,4,0). The row advances whenever the incoming index is odd.
            pos = (pos == 2) ? 0 : pos;
            //tab下标加1
            index = index + 1;
        }

        /// <summary>
        /// 根据单据头自定义配置，生成单据头自定义项
        /// </summary>
        public bool InitForm()
        {
            // Each flag records whether a group of controls was created. If all four stay false,
            // InitForm returns false before anything is laid out.
            bool bIsCrash = false;
            bool bIsPresell = false;
            bool bIsModify = false;//是否显示修改选项
            bool bIsDef = false;//是否显示单据头
            string strSql = "";
            // Starting width. Another 200 is added after the custom fields, so a successful call
            // always ends at 650.
            this.Width = 450;
            // ParentRow must be set before this call, because indexing a null row here throws.
            ProductID = Tools.GetStringColumnValue(ParentRow["fchritemid"]);
            //控件行位置
            int iRow = 0;
            //控件列位置
            int iPos = 0;
            int iInsideControl = 0;
            // The sale type comes first when InputSaleType is on, except in presell states 3 and 5
            // or when every line is a referred return. Placed first, it lands at row 0, column 0
            // with index 0, so AddSaleType also gives it focus.
            if (Tools.GetBoolSysPara("InputSaleType")
                && formRetail.ItemData.PresellState != 3
                && formRetail.ItemData.PresellState != 5
                && !formRetail.ItemData.IsAllReferBackItem)
            {
                bIsCrash = true;
                //如果配置了使用销售类型
                AddSaleType(iRow, intTabIndex, iPos);
                //根据行数、列位置、Tab Index 移动控件
                MoveIndex(ref iRow, ref intTabIndex, ref iPos);
            }

            //是否启用预订销售子系统
            if (formRetail.ItemData.PresellState > 0 || formRetail.ModelRetailVouch.IsECOrder == 1)
            {
                // The presell group is reached when the item is in any presell state above 0 or
                // the voucher is an e-commerce order.
                bIsPresell = true;

                // For refunds this group adds only the remark. The shipment, delivery, consignee
                // and express controls are skipped, so dateShipment stays null and btnOk_Click
                // skips its shipment logic.
                if (formRetail.CurReturnType != Discount.ReturnType.Refund)
                {
                    //预计发货时间
                    AddShipmentDate(iRow, intTabIndex, iPos);
                    //根据行数、列位置、Tab Index 移动控件
                    MoveIndex(ref iRow, ref intTabIndex, ref iPos);

                    // Center delivery is offered only without an owing customer, with
                    // CenterDelivery on and with a DeliveryWHID configured. Those same checks also
                    // satisfy the shipping-store condition below, so refJHMD is always created
                    // whenever zxps is. The zxps handler and btnOk_Click depend on that.
                    if (!formRetail.ModelRetailVouch.HasOweCustomer)
                    {
                        //是否总店配送
                        if (Tools.GetBoolSysPara("CenterDelivery") && !string.IsNullOrEmpty(Tools.GetStringSysPara("DeliveryWHID")))
                        {
                            AddZXPS(iRow, intTabIndex, iPos);
                            //根据行数、列位置、Tab Index 移动控件
                            MoveIndex(ref iRow, ref intTabIndex, ref iPos);
                        }
                    }

                    //判断门店类型
                    PresellType preSellType = (PresellType)Tools.GetIntSysPara("IsPreSaleMode");
                    // Reads the store type code returned first from storedefine. Unless that code
                    // trimmed is "01" and the sale has no owing customer, the presell mode from
                    // IsPreSaleMode is overridden to PresellType.Self.
                    strSql = "SELECT fchrstoretypecode FROM storedefine WITH(NOLOCK) ";
                    object _storeType = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql);
                    if (formRetail.ModelRetailVouch.HasOweCustomer || _storeType == null || _storeType.ToString().Trim() != "01")
                    {
                        //不启用多门店预订销售或门店本身为门店
                        preSellType = PresellType.Self;
                    }

                    //判断是否启用发货门店
                    if (preSellType != 0 || (Tools.GetBoolSysPara("CenterDelivery") && !string.IsNullOrEmpty(Tools.GetStringSysPara("DeliveryWHID")) && !formRetail.ModelRetailVouch.HasOweCustomer))
                    {
                        // The shipping-store picker is shown when the effective presell type is
                        // non-zero or center delivery applies. AddJHMD repeats the same store-type
                        // query and test internally before building it.
                        AddJHMD(iRow, intTabIndex, iPos, true);
                        //根据行数、列位置、Tab Index 移动控件
                        MoveIndex(ref iRow, ref intTabIndex, ref iPos);
                    }

                    // The member lookup runs before the address, consignee and remark controls are
                    // built. A matching member's address, name and mobile phone are therefore
                    // already on the model and on ItemData.Memo when those controls read them. The
                    // member id is compared as text and limited to stores listed in StoreDefine.
                    // An empty result leaves the existing values untouched.
                    if (formRetail.ModelRetailVouch.vipConsumerID != String.Empty)
                    {
                        strSql = String.Format(@"select fnarconsumername,fnarmobilephone,fnaraddress from VipConsumer with (nolock) 
							where convert(varchar(50),fchrvipconsumerid) ='{0}' and fchrStoreid in 
							(
								select fchrStoreDefineid from StoreDefine
							)", QuoteSql(formRetail.ModelRetailVouch.vipConsumerID));
                        DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                        if (dt.Rows.Count > 0)
                        {
                            formRetail.ModelRetailVouch.DELIVERADD = Tools.GetStringColumnValue(dt.Rows[0]["fnaraddress"]);
                            formRetail.ModelRetailVouch.CUSPERSON = Tools.GetStringColumnValue(dt.Rows[0]["fnarconsumername"]);
                            formRetail.ItemData.Memo = Tools.GetStringColumnValue(dt.Rows[0]["fnarmobilephone"]);
                        }
                    }

                    //收货地址
                    AddDeliverAdd(iRow, intTabIndex, iPos);
                    MoveIndex(ref iRow, ref intTabIndex, ref iPos);
                    //收货人
                    AddCusPerson(iRow, intTabIndex, iPos);
                    MoveIndex(ref iRow, ref intTabIndex, ref iPos);

                    // This group is only reached when PresellState is above 0 or the voucher is an
                    // e-commerce order, so state 0 here means a non-presell e-commerce order. Only
                    // then are the express company and number created, which also switches on the
                    // express checks in btnOk_Click.
                    if (formRetail.ItemData.PresellState == 0)
                    {
                        AddExpressName(iRow, intTabIndex, iPos);
                        MoveIndex(ref iRow, ref intTabIndex, ref iPos);

                        AddExpressCode(iRow, intTabIndex, iPos);
                        MoveIndex(ref iRow, ref intTabIndex, ref iPos);
                    }
                }

                //备注
                AddComment(iRow, intTabIndex, iPos);
                // The remark is added even for refunds, so txtComment exists in every case where
                // dateShipment does. btnOk_Click relies on this when it reads txtComment on the
                // shipment path.
                MoveIndex(ref iRow, ref intTabIndex, ref iPos);
            }

            // The modify option is skipped in presell states 3 and 5, with an owing customer, and
            // whenever any line is a returned item.
            if (Tools.GetBoolSysPara("RetailCanEditAfterSave")
                && formRetail.ItemData.PresellState != 3 //不为预订发货时做
                && formRetail.ItemData.PresellState != 5 //不为消费发货时做
                && !formRetail.ModelRetailVouch.HasOweCustomer
                && !formRetail.ItemData.IsExistBackItem)//存在退货商品时不允许编辑
            {
                //可以预交款修改
                AddModify(iRow, intTabIndex, iPos);
                MoveIndex(ref iRow, ref intTabIndex, ref iPos);
                bIsModify = true;
            }
            else
            {
                bIsModify = false;
            }
            #region 动态生成零售单据自定义项
            // Loads every enabled header custom field in fchrUID order. One control is generated
            // per row, continuing the same two-column grid from where the fixed controls stopped.
            strSql = "SELECT * FROM RMUserDefBase WITH(NOLOCK) " +
                     "WHERE fchrClass='单据头' AND fbitUsed = 1 ORDER BY fchrUID ASC";
            // This query uses the SysConn parameter as its connection string, while the other
            // queries here use SysPara.ConnectionString.
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.GetSysPara("SysConn").ToString(),
              CommandType.Text, strSql);
            DataTable dt1 = ds.Tables[0];

            if (dt1 != null && dt1.Rows.Count > 0)
            {
                bIsDef = true;
            }

            // When nothing at all would be shown, return false with pnContainer still empty and
            // not yet attached to the form.
            if (!bIsDef && !bIsCrash && !bIsPresell && !bIsModify)
            {
                return false;
            }

            // Set when the control just built is a reference picker, so the value copy below also
            // fills its TextBox text. It is cleared right after that copy.
            bool bIsTsm = false;
            for (int i = 0; i < dt1.Rows.Count; i++)
            {
                string strTyep = Tools.GetStringColumnValue(dt1.Rows[i]["fchrType"]);
                // The query returns only rows with fbitUsed = 1, so this starts as "true". It
                // turns "false" only in presell states 3 or 5 or when every line is a referred
                // return.
                string strUsed = Tools.GetBoolColumnValue(dt1.Rows[i]["fbitUsed"]) ? "true" : "false";
                //除预订售货，其他情况，原单的表头自定义项金额设置为不可用
                if ((formRetail.ItemData.PresellState == 3) || (formRetail.ItemData.PresellState == 5) || (formRetail.ItemData.IsAllReferBackItem))
                {
                    strUsed = "false";
                }
                string strFieldName = Tools.GetStringColumnValue(dt1.Rows[i]["fchrDicDbName"]);
                //长度
                int iLength = Tools.GetIntColumnValue(dt1.Rows[i]["fintLength"]);
                //是否不可为空
                bool bMustinput = Tools.GetBoolColumnValue(dt1.Rows[i]["fbitInput"]);//1位必须填的，0为可以不填的
                //控件显示       
                IValueControl cControlSingle = null;
                //小数位数
                int idigitsCount = Tools.GetIntColumnValue(dt1.Rows[i]["ftinDecimalDigits"]);

                // Both '整型' and '数字' get a numeric box. The type string is kept in Tag so
                // SetRowValue can convert the text back to an int or a double.
                if (strTyep == "整型" || strTyep == "数字")
                {
                    cControlSingle = new UNumbericText();
                    (cControlSingle as UNumbericText).Font = new System.Drawing.Font("\u5b8b\u4f53", 10.5F, ((System.Drawing.FontStyle)((System.Drawing.FontStyle.Bold))), System.Drawing.GraphicsUnit.Point);
                    (cControlSingle as UNumbericText).ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
                    (cControlSingle as UNumbericText).TextBox.GotFocusBorderColor = Color.FromArgb(255, 144, 0);
                    (cControlSingle as UNumbericText).AutoCaptionWidth = false;
                    (cControlSingle as UNumbericText).EnableControl = strUsed;
                    (cControlSingle as Control).Tag = strTyep;
                    if (strTyep == "整型")
                    {
                        (cControlSingle as UNumbericText).Format = "0";
                    }

                    if (strTyep == "数字")
                    {
                        (cControlSingle as UNumbericText).ControlValue = "";
                        (cControlSingle as UNumbericText).AllowNull = true;
                        // The decimal digit count builds the format. Two digits give "00" and the
                        // format "0.00". Zero digits give an empty string and fall back to "0".
                        string sFormat = new string('0', idigitsCount);
                        if (!string.IsNullOrEmpty(sFormat))
                        {
                            (cControlSingle as UNumbericText).Format = "0." + sFormat;
                        }
                        else
                        {
                            (cControlSingle as UNumbericText).Format = "0";
                        }
                    }
                }
                else if (strTyep == "文本")
                {
                    // A text field whose fintDataSource reads as "1" becomes a touch-style
                    // reference picker. Any other value gives a plain text box limited to
                    // fintLength characters.
                    string sDataSource = Tools.GetStringColumnValue(dt1.Rows[i]["fintDataSource"]);
                    if (sDataSource == "1")
                    {
                        bIsTsm = true;
                        // The picker's template id is "ref_" plus the field name with every fchr,
                        // flot, fdtm and fint removed, upper-cased. For example, fchrRemark gives
                        // ref_REMARK. Because it is a reference control, bIsTsm is set for the
                        // value copy below.
                        cControlSingle = new URefControl();
                        // The default width is captured before the fonts change and restored
                        // afterwards. The shared placement code later sets it to 300 anyway.
                        int width = (cControlSingle as URefControl).Width;
                        (cControlSingle as URefControl).IsTouchPanelStyle = true;
                        (cControlSingle as URefControl).Font = new System.Drawing.Font("\u5b8b\u4f53", 10.5F, ((System.Drawing.FontStyle)((System.Drawing.FontStyle.Bold))), System.Drawing.GraphicsUnit.Point);
                        (cControlSingle as URefControl).ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
                        (cControlSingle as URefControl).lblCaption.Font = new System.Drawing.Font("\u5b8b\u4f53", 10.5F, ((System.Drawing.FontStyle)((System.Drawing.FontStyle.Bold))), System.Drawing.GraphicsUnit.Point);
                        (cControlSingle as URefControl).lblCaption.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
                        (cControlSingle as URefControl).Width = width;
                        (cControlSingle as URefControl).Name = strFieldName;
                        (cControlSingle as URefControl).Caption = Tools.GetStringColumnValue(dt1.Rows[i]["fchrItem"]);
                        (cControlSingle as URefControl).PageNumber = "50";
                        (cControlSingle as URefControl).UseTextValue = true;
                        (cControlSingle as URefControl).TempalteID = "ref_" + strFieldName.ToString().Replace("fchr", "")
                            .Replace("flot", "").Replace("fdtm", "")
                            .Replace("fint", "").ToUpper();
                        //原单的表头自定义项金额设置为不可用
                        if ((formRetail.ItemData.PresellState == 3) || (formRetail.ItemData.PresellState == 5) || (formRetail.ItemData.IsAllReferBackItem))
                        {
                            (cControlSingle as URefControl).Mustinput = "0";
                            (cControlSingle as URefControl).EnableControl = "false";
                        }
                        else
                        {
                            (cControlSingle as URefControl).Mustinput = bMustinput ? "1" : "0";
                        }
                    }
                    else
                    {
                        // Plain text box. In states 3 and 5, or when every line is a referred
                        // return, it is disabled and not required. Otherwise fbitInput decides
                        // whether it is required.
                        cControlSingle = new UTextInfo();
                        (cControlSingle as UTextInfo).Font = new System.Drawing.Font("\u5b8b\u4f53", 10.5F, ((System.Drawing.FontStyle)((System.Drawing.FontStyle.Bold))), System.Drawing.GraphicsUnit.Point);
                        (cControlSingle as UTextInfo).ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
                        (cControlSingle as UTextInfo).TextMaxLen = iLength.ToString();
                        (cControlSingle as UTextInfo).TextBox.GotFocusBorderColor = Color.FromArgb(255, 144, 0);
                        //原单的表头自定义项金额设置为不可用
                        if (formRetail.ItemData.PresellState == 3 || formRetail.ItemData.PresellState == 5 || formRetail.ItemData.IsAllReferBackItem)
                        {
                            (cControlSingle as UTextInfo).Mustinput = "0";
                            (cControlSingle as UTextInfo).EnableControl = "false";
                        }
                        else
                        {
                            (cControlSingle as UTextInfo).Mustinput = bMustinput ? "1" : "0";
                        }
                    }

                }
                else if (strTyep == "日期")
                {
                    // Date fields start with the checkbox shown but unchecked. The value copy
                    // below checks it only when the model holds a date other than
                    // DateTime.MinValue. Their Tag "日期" tells SetRowValue to parse the text back
                    // into a DateTime.
                    cControlSingle = new ExDatePicker();
                    (cControlSingle as ExDatePicker).Font = new System.Drawing.Font("\u5b8b\u4f53", 10.5F, ((System.Drawing.FontStyle)((System.Drawing.FontStyle.Bold))), System.Drawing.GraphicsUnit.Point);
                    (cControlSingle as ExDatePicker).IsTouchPanelStyle = true;
                    (cControlSingle as ExDatePicker).lblCaption.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
                    (cControlSingle as UFIDA.Retail.Components.ExDatePicker).EnableControl = strUsed;
                    (cControlSingle as UFIDA.Retail.Components.ExDatePicker).Format = "yyyy-MM-dd";
                    (cControlSingle as UFIDA.Retail.Components.ExDatePicker).Tag = strTyep;
                    (cControlSingle as UFIDA.Retail.Components.ExDatePicker).ShowCheckBox = "true";
                    (cControlSingle as UFIDA.Retail.Components.ExDatePicker).Checked = "false";
                    //原单的表头自定义项金额设置为不可用
                    if (formRetail.ItemData.PresellState == 3 || formRetail.ItemData.PresellState == 5 || formRetail.ItemData.IsAllReferBackItem)
                    {
                        (cControlSingle as UFIDA.Retail.Components.ExDatePicker).Mustinput = "0";
                    }
                    else
                    {
                        (cControlSingle as UFIDA.Retail.Components.ExDatePicker).Mustinput = bMustinput ? "1" : "0";
                    }
                }
                // Shared placement for every custom control: 300 wide, top = row × 43 + 10, left =
                // column × 300 + (column + 1) × 15. Column 0 starts at 15, column 1 at 330, and
                // row 2 at 96. A type string outside the four handled ones leaves cControlSingle
                // null, and this line then throws.
                cControlSingle.Caption = Tools.GetStringColumnValue(dt1.Rows[i]["fchrItem"]) + ":";
                (cControlSingle as Control).Name = Tools.GetStringColumnValue(dt1.Rows[i]["fchrDicDbName"]);
                (cControlSingle as Control).Width = 300;
                (cControlSingle as Control).Top = iRow * 43 + 10;
                (cControlSingle as Control).Left = iPos * (cControlSingle as Control).Width + (iPos + 1) * 15;
                (cControlSingle as Control).TabIndex = intTabIndex;
                // Maps the control name to a model property by stripping every fchr, flot, fdtm
                // and fint and upper-casing the rest; fchrDeliverAdd maps to DELIVERADD.
                // GetProperty matches case-sensitively here. A field with no matching property
                // starts empty and is ignored by SetRowValue.
                PropertyInfo p = formRetail.ModelRetailVouch.GetType().GetProperty((cControlSingle as Control).Name.Replace("fchr", "")
                    .Replace("flot", "").Replace("fdtm", "")
                    .Replace("fint", "").ToUpper());
                if (p != null)
                {
                    object vaalue = p.GetValue(formRetail.ModelRetailVouch, null);
                    if (vaalue != null)
                    {
                        // DateTime.MinValue stands for no date, which is what SetRowValue writes
                        // for an empty date box. Such a value leaves the picker unchecked and
                        // blank. Any non-date value is copied as its text.
                        if ((vaalue is DateTime && (!vaalue.Equals(DateTime.MinValue))) || !(vaalue is DateTime))
                        {
                            if (vaalue is DateTime)
                            { (cControlSingle as UFIDA.Retail.Components.ExDatePicker).Checked = "true"; }
                            if (!bIsTsm)
                            {
                                cControlSingle.ControlValue = vaalue.ToString();
                            }
                            else
                            {
                                (cControlSingle as URefControl).ControlValue = vaalue.ToString();
                                (cControlSingle as URefControl).TextBox.Text = vaalue.ToString();
                                bIsTsm = false;
                            }
                        }
                    }
                }
                pnContainer.Controls.Add(cControlSingle as Control);

                //下列代码确定位置
                iInsideControl++;
                //控件行位置
                iRow = (intTabIndex + 1) % 2 == 0 ? iRow + 1 : iRow + 0;
                //控制列的位置
                iPos += 1;
                // Same stepping as MoveIndex, repeated inline on iRow, iPos and intTabIndex so
                // custom fields continue the grid after the fixed controls.
                iPos = (iPos == 2) ? 0 : iPos;
                intTabIndex++;
            }
            #endregion

            this.Width = this.Width + 200;
            // Height grows with the final row index. For example, iRow = 2 gives (2 + 2) × 43 + 60
            // = 232 pixels.
            this.Height = (iRow + 2) * 43 + 60;

            pnContainer.Top = 0;
            pnContainer.Left = 0;
            // Places the panel's tab index after every generated control index.
            pnContainer.TabIndex = this.intTabIndex + 3;
            pnContainer.Dock = DockStyle.Fill;

            this.Controls.Add(pnContainer);
            // A WinForms control has one parent, so this second Add moves pnContainer out of the
            // form and into MainPanel, where Dock.Fill makes it fill the area.
            this.MainPanel.Controls.Add(pnContainer);

            // The buttons straddle the centre of the new width. With 650, OK starts at 325 − 92 =
            // 233 and Cancel at 325 + 12 = 337.
            this.btnOK.Left = Width / 2 - 80 - 12;
            this.btnCancel.Left = Width / 2 + 12;

            // Except in presell state 1, focus moves to OK. In state 1, focus stays on whichever
            // control the index-0 checks focused.
            if (formRetail.ItemData.PresellState != 1)
            {
                btnOK.Select();
                btnOK.Focus();
            }
            return true;
        }

        /// <summary>
        /// 不允许输入小数点
        /// </summary>
        private void TextBox_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
        {
            // Swallows the '.' key so a box using this handler cannot receive a decimal point.
            if (e.KeyChar == '.')
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// 如果是小数或者整型类型则转换为对应数字
        /// </summary>
        private void b_Format(object sender, System.Windows.Forms.ConvertEventArgs e)
        {
            System.Windows.Forms.Binding b = sender as System.Windows.Forms.Binding;
            // Truncates a bound value whose control is tagged "整型" to its integer part when a dot
            // follows at least one character, so "12.7" becomes 12. A leading dot, as in ".5", is
            // left alone.
            if (b != null && b.Control.Tag.ToString() == "整型" && e.Value.ToString().IndexOf('.') != -1
                    && e.Value.ToString().IndexOf('.') > 0)
            {
                e.Value = UFIDA.Retail.Common.Tools.GetIntColumnValue(e.Value.ToString().Split('.')[0]);
            }
        }

        private void b_BindingComplete(object sender, BindingCompleteEventArgs e)
        {
        }

        private void FormUHSetting_ValueChanged(object sender, gerenalEventAgrs e)
        {
        }

        /// <summary>
        /// 如果是小数或者整型类型则转换为对应文本
        /// </summary>
        private void b_Parse(object sender, ConvertEventArgs e)
        {

        }

        /// <summary>
        /// 收货地址
        /// </summary>
        public void AddDeliverAdd(int row, int index, int pos)
        {
            txtDeliverAdd = new UTextInfo();
            txtDeliverAdd.Font = new System.Drawing.Font("\u5b8b\u4f53", 10.5F, ((System.Drawing.FontStyle)((System.Drawing.FontStyle.Bold))), System.Drawing.GraphicsUnit.Point);
            txtDeliverAdd.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            // Read-only unless the item is in presell state 1 or IsECOrder is non-zero. The
            // consignee, remark and express number boxes use the same rule.
            if (formRetail.ItemData.PresellState != 1 && formRetail.ModelRetailVouch.IsECOrder == 0)
            {
                txtDeliverAdd.EnableControl = "false";
            }

            txtDeliverAdd.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0052;
            txtDeliverAdd.Name = "fchrDeliverAdd";
            txtDeliverAdd.Width = 300;
            txtDeliverAdd.Top = row * 43 + 10;
            txtDeliverAdd.Left = pos * txtDeliverAdd.Width + (pos + 1) * 15;
            txtDeliverAdd.TabIndex = index;
            // Only the control placed at index 0 takes focus. In InitForm that is the first fixed
            // control created.
            if (index == 0)
            {
                txtDeliverAdd.TextBox.Focus();
            }

            txtDeliverAdd.ControlValue = formRetail.ModelRetailVouch.DELIVERADD;
            pnContainer.Controls.Add(txtDeliverAdd);
            // Saves the original address so btnOk_Click can tell whether the user changed it.
            OrgDeliver = formRetail.ModelRetailVouch.DELIVERADD;
        }

        /// <summary>
        /// 收货人
        /// </summary>
        public void AddCusPerson(int row, int index, int pos)
        {
            txtCusPerson = new UTextInfo();
            txtCusPerson.Font = new System.Drawing.Font("\u5b8b\u4f53", 10.5F, ((System.Drawing.FontStyle)((System.Drawing.FontStyle.Bold))), System.Drawing.GraphicsUnit.Point);
            txtCusPerson.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            if (formRetail.ItemData.PresellState != 1 && formRetail.ModelRetailVouch.IsECOrder == 0)
            {
                txtCusPerson.EnableControl = "false";
            }

            txtCusPerson.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0053;
            txtCusPerson.Name = "fchrCusPerson";
            txtCusPerson.Width = 300;
            txtCusPerson.Top = row * 43 + 10;
            txtCusPerson.Left = pos * txtCusPerson.Width + (pos + 1) * 15;
            txtCusPerson.TabIndex = index;
            txtCusPerson.ControlValue = formRetail.ModelRetailVouch.CUSPERSON;
            pnContainer.Controls.Add(txtCusPerson);
            // Saves the original consignee for the same change check in btnOk_Click.
            OrgCusPerson = formRetail.ModelRetailVouch.CUSPERSON;
        }

        /// <summary>
        /// 备注
        /// </summary>
        public void AddComment(int row, int index, int pos)
        {
            txtComment = new UTextInfo();
            txtComment.Font = new System.Drawing.Font("\u5b8b\u4f53", 10.5F, ((System.Drawing.FontStyle)((System.Drawing.FontStyle.Bold))), System.Drawing.GraphicsUnit.Point);
            txtComment.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            if (formRetail.ItemData.PresellState != 1 && formRetail.ModelRetailVouch.IsECOrder == 0)
            {
                txtComment.EnableControl = "false";
            }

            txtComment.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0054;
            txtComment.Width = 300;
            txtComment.GotFocusBorderColor = Color.FromArgb(255, 144, 0);
            txtComment.Top = row * 43 + 10;
            txtComment.Left = pos * txtComment.Width + (pos + 1) * 15;
            txtComment.TabIndex = index;
            // Shows ItemData.Memo, which the member lookup in InitForm may already have set to the
            // member's mobile phone. btnOk_Click writes this box back to Memo only on the
            // shipment-date path.
            txtComment.ControlValue = formRetail.ItemData.Memo;
            pnContainer.Controls.Add(txtComment);
        }

        /// <summary>
        /// 快递公司
        /// </summary>
        /// <param name="row"></param>
        /// <param name="index"></param>
        /// <param name="pos"></param>
        public void AddExpressName(int row, int index, int pos)
        {
            cboExpressName = new URefControl();
            // The saved express OID is shown as RefNo, the name as RefName and the id as
            // ControlValue. btnOk_Click reads them back in the same roles and turns RefNo into
            // EXPRESSOID.
            RetailTools.SetRefControlType(ref cboExpressName);
            cboExpressName.TempalteID = "Ref_ExpressNameForSale";
            cboExpressName.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0061;
            cboExpressName.Name = "fintExpressOID";
            cboExpressName.TabIndex = index;
            cboExpressName.Tag = "整型";
            if (index == 0) { cboExpressName.Focus(); }
            cboExpressName.Width = 300;
            cboExpressName.Top = row * 43 + 10;
            cboExpressName.Left = pos * cboExpressName.Width + (pos + 1) * 15;
            cboExpressName.RefNo = formRetail.ModelRetailVouch.EXPRESSOID.ToString();
            cboExpressName.RefName = formRetail.ModelRetailVouch.EXPRESSNAME;
            cboExpressName.ControlValue = formRetail.ModelRetailVouch.EXPRESSID.ToString();
            // A pickup code locks the company picker, and btnOk_Click then skips the express
            // checks.
            if (!string.IsNullOrEmpty(formRetail.ModelRetailVouch.PickupCode))
            {
                cboExpressName.EnableControl = "false";
            }
            pnContainer.Controls.Add(cboExpressName);
        }

        /// <summary>
        /// 快递单号
        /// </summary>
        /// <param name="row"></param>
        /// <param name="index"></param>
        /// <param name="pos"></param>
        public void AddExpressCode(int row, int index, int pos)
        {
            txtExpressCode = new UTextInfo();
            txtExpressCode.Font = new System.Drawing.Font("\u5b8b\u4f53", 10.5F, ((System.Drawing.FontStyle)((System.Drawing.FontStyle.Bold))), System.Drawing.GraphicsUnit.Point);
            txtExpressCode.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            if (formRetail.ItemData.PresellState != 1 && formRetail.ModelRetailVouch.IsECOrder == 0)
            {
                txtExpressCode.EnableControl = "false";
            }
            txtExpressCode.TextMaxLen = "50";
            txtExpressCode.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0062;
            txtExpressCode.Name = "fchrExpressCode";
            txtExpressCode.Width = 300;
            txtExpressCode.Top = row * 43 + 10;
            // Left uses txtCusPerson's width, which is 300 because AddCusPerson always runs before
            // this in InitForm.
            txtExpressCode.Left = pos * txtCusPerson.Width + (pos + 1) * 15;
            txtExpressCode.TabIndex = index;
            txtExpressCode.ControlValue = formRetail.ModelRetailVouch.EXPRESSCODE;
            if (!string.IsNullOrEmpty(formRetail.ModelRetailVouch.PickupCode))
            {
                txtExpressCode.EnableControl = "false";
            }
            pnContainer.Controls.Add(txtExpressCode);
        }

        /// <summary>
        /// 预计发货时间
        /// </summary>
        /// <param name="row"></param>
        /// <param name="index"></param>
        /// <param name="pos"></param>
        private void AddShipmentDate(int row, int index, int pos)
        {
            dateShipment = new UFIDA.Retail.Components.ExDatePicker();
            dateShipment.Font = new System.Drawing.Font("\u5b8b\u4f53", 10.5F, ((System.Drawing.FontStyle)((System.Drawing.FontStyle.Bold))), System.Drawing.GraphicsUnit.Point);
            dateShipment.lblCaption.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            dateShipment.IsTouchPanelStyle = true;
            // Editable only in presell state 1. btnOk_Click reads EnableControl to decide whether
            // to validate and save this date, so a locked date is neither checked nor written
            // back.
            if (formRetail.ItemData.PresellState != 1)
            {
                dateShipment.EnableControl = "false";
            }
            dateShipment.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0055;
            dateShipment.Format = SysPara.FormatDateTime();

            dateShipment.Width = 300;
            dateShipment.Top = row * 43 + 10;
            dateShipment.Left = pos * dateShipment.Width + (pos + 1) * 15;
            dateShipment.TabIndex = index;
            if (index == 0) { dateShipment.Focus(); }
            if (!string.IsNullOrEmpty(formRetail.ItemData.PlanShipmentDate))
            {
                dateShipment.ControlValue = formRetail.ItemData.PlanShipmentDate;
            }
            else
            {
                // With no saved plan, the date defaults to the bill date with " 23:59:59"
                // appended.
                dateShipment.ControlValue = formRetail.ItemData.RepairBillDate.ToString(SysPara.FormatDate()) + " 23:59:59";
            }
            pnContainer.Controls.Add(dateShipment);
        }

        /// <summary>
        /// 总部配送
        /// </summary>
        /// <param name="row"></param>
        /// <param name="index"></param>
        /// <param name="pos"></param>
        private void AddZXPS(int row, int index, int pos)
        {
            zxps = new URadioInfo();
            zxps.Font = new System.Drawing.Font("\u5b8b\u4f53", 10.5F, ((System.Drawing.FontStyle)((System.Drawing.FontStyle.Bold))), System.Drawing.GraphicsUnit.Point);
            zxps.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            zxps.BorderColor = Color.FromArgb(255, 144, 0);
            zxps.Name = "ftinCenterDelivery";
            // Disabled above presell state 1. btnOk_Click applies center delivery only while this
            // control is enabled.
            if (formRetail.ItemData.PresellState > 1)
            {
                zxps.Enabled = false;
            }
            if (Tools.GetIntColumnValue(formRetail.ModelRetailVouch.CenterDelivery) == 1)
            {
                zxps.ControlValue = "1";
            }
            else
            {
                zxps.ControlValue = "0";
            }

            zxps.ControlText = "1,0#是,否";
            zxps.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0056;
            zxps.TabIndex = index;
            if (index == 0) { zxps.Focus(); }
            zxps.Width = 300;
            zxps.Top = row * 43 + 10;
            zxps.Left = pos * zxps.Width + (pos + 1) * 15;
            // This last assignment replaces the "1" or "0" chosen above, so the control ends up
            // holding CenterDelivery's own text.
            zxps.ControlValue = formRetail.ModelRetailVouch.CenterDelivery.ToString();
            // The handler keeps refJHMD in step with the center-delivery choice.
            zxps.SelectChanged += new System.EventHandler(this.zxps_comboBoxSelectedIndexChanged);
            pnContainer.Controls.Add(zxps);
        }

        /// <summary>
        /// 可否修改
        /// </summary>
        /// <param name="row"></param>
        /// <param name="index"></param>
        /// <param name="pos"></param>
        private void AddModify(int row, int index, int pos)
        {
            cmbModify = new URadioInfo();
            cmbModify.BorderColor = Color.FromArgb(255, 144, 0);
            cmbModify.Font = new System.Drawing.Font("\u5b8b\u4f53", 10.5F, ((System.Drawing.FontStyle)((System.Drawing.FontStyle.Bold))), System.Drawing.GraphicsUnit.Point);
            cmbModify.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            cmbModify.Name = "fbitModify";
            // A bill whose lines are all returns gets the option locked at 0, and CanModify is
            // forced to 0 on the model immediately.
            if (formRetail.ItemData.IsAllBackItem)//单全退单据修改为不可用
            {
                cmbModify.Enabled = false;
                cmbModify.ControlValue = "0";
                formRetail.ModelRetailVouch.CanModify = 0;
            }
            // Here the presell state comes from the PresellState property, not from ItemData.
            if (fintPresellState == 1 && formRetail.ModelRetailVouch.oweCustomer.OweCustID != null)
            {
                cmbModify.Enabled = false;
                cmbModify.ControlValue = "0";
                formRetail.ModelRetailVouch.CanModify = 0;
            }
            cmbModify.Width = 300;
            cmbModify.ControlText = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0335;
            cmbModify.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0057;
            cmbModify.Top = row * 43 + 10;
            cmbModify.Left = pos * cmbModify.Width + (pos + 1) * 15;
            // Shows the model's CanModify, which the two checks above may just have forced to 0.
            cmbModify.ControlValue = formRetail.ModelRetailVouch.CanModify.ToString();
            pnContainer.Controls.Add(cmbModify);
        }

        /// <summary>
        /// 总部配送改变事件
        /// </summary>
        private void zxps_comboBoxSelectedIndexChanged(object sender, EventArgs e)
        {
            URadioInfo comboBox = sender as URadioInfo;
            if (comboBox != null)
            {
                // Choosing center delivery loads the configured delivery warehouse into refJHMD
                // and locks it, so btnOk_Click stores that warehouse as DeliveryWHID. If no
                // warehouse row is found, refJHMD keeps its current values and state.
                if (Tools.GetBoolColumnValue(comboBox.ControlValue))
                {
                    string strSql = "SELECT fchrWareHouseID,fchrWHCode,fchrWHName  FROM WareHouse WITH(NOLOCK) WHERE fchrWareHouseID='" + QuoteSql(Tools.GetStringSysPara("DeliveryWHID")) + "'";
                    IDataReader idr = SqlAccess.ExecuteReader(SysPara.ConnectionString, CommandType.Text, strSql);
                    if (idr != null && idr.Read())
                    {
                        refJHMD.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0058;
                        refJHMD.ControlValue = idr["fchrWareHouseID"].ToString();
                        refJHMD.RefID = idr["fchrWareHouseID"].ToString();
                        refJHMD.RefNo = idr["fchrWHCode"].ToString();
                        refJHMD.RefName = idr["fchrWHName"].ToString();
                        refJHMD.EnableControl = "false";
                        idr.Close();
                        idr = null;
                        return;
                    }
                }
                else
                {
                    // Switching back restores the current store from system parameters and unlocks
                    // the picker.
                    refJHMD.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0059;
                    refJHMD.ControlValue = SysPara.GetString("StoreId");
                    refJHMD.RefID = SysPara.GetString("StoreId");
                    refJHMD.RefNo = SysPara.GetString("StoreCode");
                    refJHMD.RefName = SysPara.GetString("StoreName");
                    refJHMD.EnableControl = "true";
                }
            }
        }

        /// <summary>
        /// 发货门店
        /// </summary>
        /// <param name="row"></param>
        /// <param name="index"></param>
        /// <param name="pos"></param>
        private void AddJHMD(int row, int index, int pos, bool addOrRefresh)
        {
            // Repeats InitForm's store-type test so this method decides on its own whether refJHMD
            // should be rebuilt. If the test fails, refJHMD is left as it was.
            PresellType preSellType = (PresellType)Tools.GetIntSysPara("IsPreSaleMode");
            //判断门店类型
            string strSql = "select fchrstoretypecode from storedefine ";
            object _storeType = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql);
            if (formRetail.ModelRetailVouch.HasOweCustomer || _storeType == null || _storeType.ToString().Trim() != "01")
            {
                //不启用多门店预订销售或门店本身为门店
                preSellType = PresellType.Self;
            }

            if (preSellType != 0 || (Tools.GetBoolSysPara("CenterDelivery") && !string.IsNullOrEmpty(Tools.GetStringSysPara("DeliveryWHID")) && !formRetail.ModelRetailVouch.HasOweCustomer))
            {
                refJHMD = new UFIDA.Retail.Components.URefControl();
                RetailTools.SetRefControlType(ref refJHMD);
                if (formRetail.ItemData.PresellState != 1)
                {
                    refJHMD.EnableControl = "false";
                }
                refJHMD.Name = "refJHMD";
                refJHMD.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0059;
                refJHMD.TabIndex = 1;
                if (index == 0) { refJHMD.TextBox.Focus(); }
                refJHMD.PageNumber = "2";
                refJHMD.TempalteID = "Ref_StoreForPresell";
                // The parent condition filters the store list, and both variants require
                // fintIsPreSaleSys = 1. For OtherOrganSupport, it allows the current store,
                // presell-mode-1 stores of type "01" in the same account, and presell-mode-2
                // stores of type "01" in any account. Otherwise, it allows same-account stores of
                // type "01" with a positive presell mode, plus the current store.
                if (preSellType == PresellType.OtherOrganSupport)
                {
                    refJHMD.ParentCondition = " ISNULL(fintIsPreSaleSys,0) = 1 AND ((fchrStoreDefineID='" + QuoteSql(SysPara.GetString("StoreId")) + "') OR (ISNULL(fintIsPreSaleMode,0) = 1 AND fchrStoreType='01' AND fchrAccountID='" + QuoteSql(SysPara.GetString("AccountId")) + "') OR (ISNULL(fintIsPreSaleMode,0) = 2 AND fchrStoreType='01')) ";

                }
                else
                {
                    refJHMD.ParentCondition = " ISNULL(fintIsPreSaleSys,0) = 1 AND fchrAccountID='" + QuoteSql(SysPara.GetString("AccountId")) + "' AND ((ISNULL(fintIsPreSaleMode,0) > 0 AND fchrStoreType='01') OR fchrStoreDefineID='" + QuoteSql(SysPara.GetString("StoreId")) + "') ";
                }

                // The template and condition reach InitControl through an XML fragment. The
                // condition sits in a double-quoted attribute because it contains single-quoted
                // SQL literals.
                string reg = string.Format("<Data><ShowIcon Value='true'/><Template Value='{0}'/><ParentCondition Value=\"{1}\"/></Data>",
                    refJHMD.TempalteID,
                    refJHMD.ParentCondition);
                XmlDocument xml = new XmlDocument();
                xml.LoadXml(reg);
                refJHMD.InitControl(xml.DocumentElement);
                // With no saved shipping store name, the picker defaults to the current store.
                // Otherwise it shows the saved store id, code and name.
                if (string.IsNullOrEmpty(formRetail.ItemData.StoreName))
                {
                    refJHMD.ControlValue = SysPara.GetString("StoreId");
                    refJHMD.RefID = SysPara.GetString("StoreId");
                    refJHMD.RefNo = SysPara.GetString("StoreCode");
                    refJHMD.RefName = SysPara.GetString("StoreName");
                }
                else
                {
                    refJHMD.RefID = formRetail.ItemData.ShipementStoreDefineID;
                    refJHMD.RefNo = formRetail.ItemData.StoreCode;
                    refJHMD.RefName = formRetail.ItemData.StoreName;
                }
                // With addOrRefresh false, the control is rebuilt and filled but not positioned or
                // added to the panel.
                if (addOrRefresh)
                {
                    refJHMD.Width = 300;
                    refJHMD.Top = row * 43 + 10;
                    refJHMD.Left = pos * refJHMD.Width + (pos + 1) * 15;
                    refJHMD.TabIndex = index;
                    if (formRetail.ItemData.PresellState != 1)
                    {
                        refJHMD.EnableControl = "false";
                    }
                    pnContainer.Controls.Add(refJHMD);
                }
                // A saved center-delivery choice replaces the store with the saved delivery
                // warehouse and locks the picker, matching what the zxps handler does.
                if (Tools.GetIntColumnValue(formRetail.ModelRetailVouch.CenterDelivery) == 1)
                {
                    refJHMD.EnableControl = "false";
                    refJHMD.ControlValue = formRetail.ModelRetailVouch.DeliveryWHID;
                    refJHMD.RefName = formRetail.ModelRetailVouch.DeliveryWHName;
                    refJHMD.RefID = formRetail.ModelRetailVouch.DeliveryWHID;
                    refJHMD.RefNo = formRetail.ModelRetailVouch.DeliveryWHCode;
                }
            }
        }

        /// <summary>
        /// 销售类型
        /// </summary>
        /// <param name="row"></param>
        /// <param name="index"></param>
        /// <param name="pos"></param>
        private void AddSaleType(int row, int index, int pos)
        {
            cboSaleType = new URefControl();
            RetailTools.SetRefControlType(ref cboSaleType);
            cboSaleType.TempalteID = "Ref_SaleTypeForSale";
            cboSaleType.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0060;
            cboSaleType.TabIndex = index;
            if (index == 0) { cboSaleType.Focus(); }
            cboSaleType.Width = 300;
            cboSaleType.Top = row * 43 + 10;
            cboSaleType.Left = pos * cboSaleType.Width + (pos + 1) * 15;
            // A saved sale type code is shown with formRetail.SaleTypeName as its label. With no
            // code, the picker starts empty.
            if (!string.IsNullOrEmpty(formRetail.ModelRetailVouch.SaleTypeCode))
            {
                cboSaleType.RefName = formRetail.SaleTypeName;
                cboSaleType.ControlValue = formRetail.ModelRetailVouch.SaleTypeCode;
            }
            pnContainer.Controls.Add(cboSaleType);
        }

        /// <summary>
        /// 关闭窗口
        /// </summary>
        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        /// <summary>
        /// 取得包含某名称的控件
        /// </summary>
        private Control GetValueControls(string name)
        {
            // Returns the first direct child of pnContainer with exactly this name, or null.
            // Nested controls are not searched.
            foreach (Control c in pnContainer.Controls)
            {
                if (c.Name == name)
                {
                    return c;
                }
            }
            return null;
        }

        /// <summary>
        /// Accepts the fdtmproducedate box when it is absent, empty, or parses to a date between
        /// the two literals below, which match SQL Server's datetime range. Unparseable text
        /// returns false. The control found must be a UTextInfo, or the cast throws before the try
        /// block.
        /// </summary>
        private bool CheckDateFormat()
        {
            string strDateValue = "";
            Control c = GetValueControls("fdtmproducedate");
            if (c == null)
            {
                return true;
            }
            strDateValue = ((UTextInfo)c).ControlValue;
            if (strDateValue == string.Empty)
            {
                return true;
            }

            try
            {
                DateTime dt = Convert.ToDateTime(strDateValue);
                if (dt < Convert.ToDateTime("1753-1-1"))
                {
                    return false;
                }
                if (dt > Convert.ToDateTime("9999-12-31"))
                {
                    return false;
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// 确定，录入其他信息和销售类型
        /// </summary>
        private void btnOk_Click(object sender, EventArgs e)
        {
            // Set once the shipment date passes BillDateCompare and its fields are stored. If it
            // stays false while the date is editable, the method returns before saving.
            bool bIsDeliver = false;
            if (cboExpressName != null && txtExpressCode != null)
            {
                // An empty company name clears the id and code so no leftover reference is saved.
                if (string.IsNullOrEmpty(cboExpressName.RefName))
                {
                    cboExpressName.RefID = "";
                    cboExpressName.RefNo = "";
                }
                // Express checks apply only to non-refund sales without a pickup code. They are
                // also skipped when the back-office check passes and the bill carries a
                // DRPECOrderID but no ECOrderID.
                if (formRetail.CurReturnType != Discount.ReturnType.Refund && string.IsNullOrEmpty(formRetail.ModelRetailVouch.PickupCode))//退货及提货不要求必录
                {
                    //License860下的DRP，电商订单单据不用必填
                    if (!(SysPara.IsBackSystemDRP860() && !string.IsNullOrEmpty(formRetail.ModelRetailVouch.DRPECOrderID) && string.IsNullOrEmpty(formRetail.ModelRetailVouch.ECOrderID)))
                    {
                        // Inside this branch PickupCode is already empty, so the first half fires
                        // whenever no company is chosen. The same holds for the number check
                        // below, which makes both fields required.
                        if ((string.IsNullOrEmpty(formRetail.ModelRetailVouch.PickupCode) && string.IsNullOrEmpty(cboExpressName.RefName)) || (string.IsNullOrEmpty(cboExpressName.RefName) && !string.IsNullOrEmpty(txtExpressCode.Text)))//快递公司不能为空
                        {
                            RetailMessageBox.ShowInformation("请填写快递公司！");
                            cboExpressName.TextBox.Focus();
                            return;
                        }

                        if ((string.IsNullOrEmpty(formRetail.ModelRetailVouch.PickupCode) && string.IsNullOrEmpty(txtExpressCode.Text)) || (!string.IsNullOrEmpty(cboExpressName.RefName) && string.IsNullOrEmpty(txtExpressCode.Text)))//快递单号为空
                        {
                            RetailMessageBox.ShowInformation("请填写快递单号");
                            txtExpressCode.TextBox.Focus();
                            return;
                        }
                    }
                }
            }
            if (cboSaleType != null)
            {
                string strSaleType = cboSaleType.ControlValue;
                //需要必录销售类型
                bool isInputSaleType = Tools.GetBoolSysPara("InputSaleType");
                // With InputSaleType on, an empty sale type blocks OK. Otherwise an empty one
                // leaves the model's sale type as it was.
                if (isInputSaleType && string.IsNullOrEmpty(strSaleType))
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0294);
                    cboSaleType.TextBox.Focus();
                    return;
                }
                // The code is resolved to fchrSaleTypeID among sale types not marked unused and
                // whose fintModel is not 2. The code, display name and id are then stored on the
                // model and on formRetail.
                if (!string.IsNullOrEmpty(strSaleType))
                {
                    //销售类型GUID
                    string strSql1 = "SELECT fchrSaleTypeID FROM SaleType WITH(NOLOCK) WHERE ISNULL(fbitNoUsed,0) = 0 AND ISNULL(fintModel,1) != 2" +
                                     " AND fchrSaleTypeCode = '" + QuoteSql(strSaleType) + "'";
                    object _saleTypeID = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql1);
                    formRetail.ModelRetailVouch.SaleTypeCode = strSaleType;
                    formRetail.SaleTypeName = cboSaleType.RefName;
                    formRetail.ModelRetailVouch.SaleTypeID = _saleTypeID.ToString();
                }
            }

            //是否可修改单据
            if (cmbModify != null && cmbModify.Enabled)
            {
                // An absent or disabled modify option always saves CanModify as 0.
                formRetail.ModelRetailVouch.CanModify = Tools.GetIntColumnValue(cmbModify.ControlValue);
            }
            else
            {
                formRetail.ModelRetailVouch.CanModify = 0;
            }

            //是否开启总部配送
            if (zxps != null && zxps.Enabled && Tools.GetBoolColumnValue(zxps.ControlValue))
            {
                // Center delivery stores the warehouse from refJHMD and the DeliveryOrgID
                // parameter. It clears the shipping-store fields, because the warehouse takes the
                // store's place.
                formRetail.ModelRetailVouch.CenterDelivery = Tools.GetIntColumnValue(zxps.ControlValue);
                formRetail.ModelRetailVouch.DeliveryWHID = refJHMD.ControlValue;//配送仓库
                formRetail.ModelRetailVouch.DeliveryWHName = refJHMD.RefName;
                formRetail.ModelRetailVouch.DeliveryWHCode = refJHMD.RefNo;
                formRetail.ModelRetailVouch.DeliveryOrgID = Tools.GetStringSysPara("DeliveryOrgID");//发货机构
                formRetail.ItemData.ShipementStoreDefineID = "";
                formRetail.ItemData.StoreCode = "";
                formRetail.ItemData.StoreName = "";
                formRetail.ModelRetailVouch.ShipmentStoreID = "";
            }
            else
            {
                // Otherwise every center-delivery field is reset, so an earlier choice does not
                // survive when the option is off, locked or absent.
                formRetail.ModelRetailVouch.CenterDelivery = 0;
                formRetail.ModelRetailVouch.DeliveryWHID = "";
                formRetail.ModelRetailVouch.DeliveryWHName = "";
                formRetail.ModelRetailVouch.DeliveryWHCode = "";
                formRetail.ModelRetailVouch.DeliveryOrgID = "";
            }

            //预计发货时间
            if (dateShipment != null && Tools.GetBoolColumnValue(dateShipment.EnableControl))
            {

                // Validation runs only when the date is editable. On failure, BillDateCompare
                // shows its message and focus returns to the date.
                if (BillDateCompare(Tools.GetDateTime(dateShipment.ControlValue)))
                {
                    // Ends as 0 for the current store, 1 for another store in the same account and
                    // 2 for a store in another account. With no matching ShipmentStoreDefine row,
                    // it stays 0.
                    int _preSellType = 0;

                    //启用发货门店
                    if (refJHMD != null)
                    {
                        // An empty shipping store id stops the save with message YD0046.
                        if (string.IsNullOrEmpty(refJHMD.RefID))
                        {
                            Discount.ItemData.MessageBox("预订", "YD0046");
                            refJHMD.TextBox.Focus();
                            return;
                        }

                        string strSql = "select fchrAccountID from ShipmentStoreDefine  with(nolock) where fchrStoreDefineID=cast('" + QuoteSql(refJHMD.RefID) + "' as uniqueidentifier)";
                        IDataReader idr = SqlAccess.ExecuteReader(SysPara.ConnectionString, CommandType.Text, strSql);
                        if (idr.Read())
                        {
                            if (idr[0].ToString() != Tools.GetStringSysPara("AccountId"))
                            {
                                _preSellType = 2;//跨账套
                            }
                            else
                            {
                                _preSellType = refJHMD.RefID == Tools.GetStringSysPara("StoreId") ? 0 : 1; //本门店、其他门店
                            }
                            idr.Close();
                            idr = null;
                        }
                        formRetail.ItemData.PlanShipmentDate = dateShipment.ControlValue;
                        formRetail.ItemData.Memo = txtComment.ControlValue;

                        //不是总店配送，发货门店=总店
                        if (Tools.GetIntColumnValue(formRetail.ModelRetailVouch.CenterDelivery) != 1)
                        {
                            // Without center delivery, the chosen store becomes the shipping store
                            // on both item data and model. With center delivery, these fields were
                            // cleared above.
                            formRetail.ItemData.ShipementStoreDefineID = refJHMD.RefID;
                            formRetail.ItemData.StoreCode = refJHMD.RefNo;
                            formRetail.ItemData.StoreName = refJHMD.RefName;
                            formRetail.ModelRetailVouch.ShipmentStoreID = refJHMD.RefID;
                        }
                        formRetail.ModelRetailVouch.PreSellType = _preSellType;
                        formRetail.ModelRetailVouch.PreSellStoreID = Tools.GetStringSysPara("StoreId");
                    }
                    else
                    {
                        // Without a store picker, the bill ships from the current store, and a
                        // non-e-commerce bill is marked presell state 1.
                        formRetail.ItemData.PlanShipmentDate = dateShipment.ControlValue;
                        formRetail.ItemData.Memo = txtComment.ControlValue;
                        if (formRetail.ModelRetailVouch.IsECOrder != 1)
                        {
                            formRetail.ItemData.PresellState = 1;

                        }
                        //不是总店配送，发货门店=总店
                        if (Tools.GetIntColumnValue(formRetail.ModelRetailVouch.CenterDelivery) != 1)
                        {
                            formRetail.ItemData.ShipementStoreDefineID = Tools.GetStringSysPara("StoreId");
                            formRetail.ItemData.StoreCode = Tools.GetStringSysPara("StoreCode");
                            formRetail.ItemData.StoreName = Tools.GetStringSysPara("StoreName");
                            formRetail.ModelRetailVouch.ShipmentStoreID = Tools.GetStringSysPara("StoreId");
                        }
                        formRetail.ModelRetailVouch.PreSellType = _preSellType;
                        formRetail.ModelRetailVouch.PreSellStoreID = Tools.GetStringSysPara("StoreId");
                    }
                    bIsDeliver = true;
                }
                else
                {
                    dateShipment.Select();
                    dateShipment.Focus();
                }
            }

            // ProfitTo follows the last matching rule: 2 by default, the PreSaleOwner parameter
            // when both presell and shipment stores are set, 0 for center delivery, and 3 for
            // e-commerce orders. A center-delivered e-commerce bill therefore ends at 3.
            formRetail.ModelRetailVouch.ProfitTo = 2;
            if (!string.IsNullOrEmpty(formRetail.ModelRetailVouch.PreSellStoreID) && !string.IsNullOrEmpty(formRetail.ModelRetailVouch.ShipmentStoreID))
            {
                formRetail.ModelRetailVouch.ProfitTo = Tools.GetIntSysPara("PreSaleOwner");
            }
            if (formRetail.ModelRetailVouch.CenterDelivery == 1)
            {
                formRetail.ModelRetailVouch.ProfitTo = 0;
            }
            if (formRetail.ModelRetailVouch.IsECOrder == 1)
            {
                formRetail.ModelRetailVouch.ProfitTo = 3;
            }

            // A failed shipment-date check stops here. The model changes already made above remain
            // in place.
            if (dateShipment != null && Tools.GetBoolColumnValue(dateShipment.EnableControl) && !bIsDeliver)
            {
                return;
            }

            //其他信息一定不允许为空加限制
            foreach (Control c in pnContainer.Controls)
            {
                // A text box counts as missing when its Mustinput string is non-empty, its value
                // is empty and Enabled converts to true. The first such control in panel order
                // gets a message naming its caption up to the first colon, and takes focus.
                if (c is UTextInfo && ((UTextInfo)c).Mustinput.Length > 0 && string.IsNullOrEmpty(((UTextInfo)c).ControlValue) && Tools.GetBoolColumnValue((c as UTextInfo).Enabled))
                {
                    RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0063, (c as UTextInfo).Caption.Split(':')[0]));
                    (c as UTextInfo).TextBox.Focus();
                    return;
                }
                // Date pickers use the same rule but test EnableControl instead of Enabled.
                if (c is UFIDA.Retail.Components.ExDatePicker && ((UFIDA.Retail.Components.ExDatePicker)c).Mustinput.Length > 0 && string.IsNullOrEmpty(((UFIDA.Retail.Components.ExDatePicker)c).ControlValue) && Tools.GetBoolColumnValue(((UFIDA.Retail.Components.ExDatePicker)c).EnableControl))
                {
                    RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0063, ((UFIDA.Retail.Components.ExDatePicker)c).Caption.Split(':')[0]));
                    (c as UFIDA.Retail.Components.ExDatePicker).Focus();
                    return;
                }
                if (c is URefControl && ((URefControl)c).Mustinput.Length > 0 && string.IsNullOrEmpty(((URefControl)c).ControlValue) && Tools.GetBoolColumnValue((c as URefControl).Enabled))
                {
                    RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0063, (c as URefControl).Caption.Split(':')[0]));
                    (c as URefControl).TextBox.Focus();
                    return;
                }
            }

            // Custom and mapped fixed values are copied to the model first, so the comparisons and
            // express assignments below see, and can override, the copied values.
            SetRowValue();
            // A changed address or consignee resets its presell source type to 0.
            if (formRetail.ModelRetailVouch.DELIVERADD != null && !formRetail.ModelRetailVouch.DELIVERADD.Equals(OrgDeliver))
            {
                formRetail.ModelRetailVouch.PreSellDeliverType = 0;
            }
            if (formRetail.ModelRetailVouch.CUSPERSON != null && !formRetail.ModelRetailVouch.CUSPERSON.Equals(OrgCusPerson))
            {
                formRetail.ModelRetailVouch.PreSellCusPersonType = 0;
            }

            // These run after SetRowValue, so EXPRESSOID always ends up from the picker's RefNo
            // even though fintExpressOID also maps to that property. An empty RefNo stores 0, and
            // a non-numeric one makes Convert.ToInt32 throw.
            if (cboExpressName != null)
            {
                if (string.IsNullOrEmpty(cboExpressName.RefNo))
                {
                    formRetail.ModelRetailVouch.EXPRESSOID = 0;
                }
                else
                {
                    formRetail.ModelRetailVouch.EXPRESSOID = Convert.ToInt32(cboExpressName.RefNo);
                }
                formRetail.ModelRetailVouch.EXPRESSID = cboExpressName.RefID;
                formRetail.ModelRetailVouch.EXPRESSNAME = cboExpressName.RefName;
            }

            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        /// <summary>
        /// 检查预计发货日期
        /// </summary>
        /// <param name="planShipmentDate"></param>
        private bool BillDateCompare(DateTime planShipmentDate)
        {
            // Only presell state 1 enforces the rule. In that state, a planned date earlier than
            // RepairBillDate shows message YD0036 with the bill date and returns false, while an
            // equal date passes.
            bool ret = false;
            DateTime billDate = formRetail.ItemData.RepairBillDate;
            //单据为预订单据，
            if (formRetail.ItemData.PresellState != 1 || planShipmentDate.CompareTo(billDate) >= 0)
            {
                ret = true;
            }
            else
            {
                Discount.ItemData.MessageBox("预订", "YD0036", billDate.ToString(SysPara.FormatDateTime()));
            }
            return ret;
        }

        /// <summary>
        /// 为表体的赋值
        /// </summary>
        private void SetRowValue()
        {
            //给表体赋值
            foreach (Control c in pnContainer.Controls)
            {
                // Each value control whose stripped, upper-cased name matches a model property is
                // written by reflection, with Tag choosing the conversion. Untagged controls pass
                // their text unchanged, so the target property must accept a string or SetValue
                // throws.
                if (c is IValueControl)
                {
                    PropertyInfo p = formRetail.ModelRetailVouch.GetType().GetProperty(c.Name.Replace("fchr", "").Replace("flot", "").Replace("fdtm", "").Replace("fint", "").ToUpper());
                    if (p != null)
                    {
                        object value = ((IValueControl)c).ControlValue;
                        if (c.Tag != null && c.Tag.ToString() == "数字")
                        {
                            value = Tools.GetDblColumnValue(((IValueControl)c).ControlValue);
                        }
                        if (c.Tag != null && c.Tag.ToString() == "整型")
                        {
                            // Integer tags keep only the part before the first dot, so "12.9"
                            // becomes 12, not 13.
                            value = Tools.GetIntColumnValue(((IValueControl)c).ControlValue.Split('.')[0]);
                        }
                        if (c.Tag != null && c.Tag.ToString() == "日期")
                        {
                            if (!string.IsNullOrEmpty(((IValueControl)c).ControlValue))
                            {
                                // Only the text before the first space is converted, dropping any
                                // time part. An empty date becomes DateTime.MinValue, which
                                // InitForm treats as no date.
                                value = Tools.GetDateTime(((IValueControl)c).ControlValue.Split(' ')[0]);
                            }
                            else
                            {
                                value = DateTime.MinValue;
                            }
                        }
                        p.SetValue(formRetail.ModelRetailVouch, value, null);
                    }
                }
            }
        }

        /// <summary>
        /// Fills the panel's controls from the parent row, matching each control name to a column.
        /// A control whose name has no matching column makes the DataRow indexer throw.
        /// </summary>
        private void SetControlValue()
        {
            foreach (Control c in pnContainer.Controls)
            {
                if (c is UNumbericText)
                {
                    SetControlProperty(c, "ControlValue", _parentRow[c.Name]);
                }
                if (c is UTextInfo)
                {
                    SetControlProperty(c, "ControlValue", _parentRow[c.Name]);
                }

                // For the fbitspecial combo box, a row tied to a promotion forces the value "0".
                // Otherwise the column value is copied.
                if (c.Enabled && c is ExComboBox && c.Name == "fbitspecial")//判断是否是促销赠送商品
                {
                    if (Tools.GetStringColumnValue(_parentRow["fchrPromotionId"]) == "")
                    {
                        SetControlProperty(c, "ControlValue", _parentRow[c.Name]);
                    }
                    else
                    {
                        SetControlProperty(c, "ControlValue", "0");
                    }
                }
                if (c is URefControl)
                {
                    SetControlProperty(c, "ControlValue", _parentRow[c.Name]);
                    SetControlProperty(c, "RefName", _parentRow[c.Name]);
                }
            }

            // The position picker takes its name from fchrPosName and its id from fchrPosID.
            if (refPos != null)
            {
                RetailTools.SetRefControlType(ref refPos);
                refPos.ControlValue = Tools.GetStringColumnValue(_parentRow["fchrPosName"]);
                refPos.RefID = Tools.GetStringColumnValue(_parentRow["fchrPosID"]);
                refPos.RefName = Tools.GetStringColumnValue(_parentRow["fchrPosName"]);
            }
        }

        /// <summary>
        /// 获取控件的属性值
        /// </summary>
        /// <param name="src">控件</param>
        /// <param name="prop">属性名</param>
        private object GetPropertyValue(Control src, PropertyInfo prop)
        {
            return prop.GetValue(src, null);
        }

        /// <summary>
        ///根据控件名 和 属性名 获取数据
        /// </summary>
        private object GetControlValue(Control c, string strProName)
        {
            PropertyInfo pp = GetPropertyInfo(c, strProName);

            object o = GetPropertyValue(c, pp);
            // An empty string becomes DBNull.Value. Any other value is returned unchanged.
            if (!o.Equals(""))
            {
                return o;
            }
            return System.DBNull.Value;
        }

        private PropertyInfo GetPropertyInfo(Control src, string propertyName)
        {
            if (src == null)
            {
                return null;
            }
            return src.GetType().GetProperty(propertyName);
        }

        /// <summary>
        /// Does nothing when the control has no such property. Otherwise DBNull becomes null and a
        /// DateTime becomes text in the system date format before the reflective set.
        /// </summary>
        public void SetControlProperty(Control src, string PropertyName, object PropertyValue)
        {
            PropertyInfo p = GetPropertyInfo(src, PropertyName);
            if (p == null)
            {
                return;
            }
            if (PropertyValue == System.DBNull.Value)
            {
                PropertyValue = null;
            }
            else if (PropertyValue.GetType().ToString() == "System.DateTime")
            {
                PropertyValue = ((DateTime)PropertyValue).ToString(SysPara.FormatDate());
            }
            p.SetValue(src, PropertyValue, null);
        }

        private void frmFreeItems_Load(object sender, EventArgs e)
        {
            int iX, iY;

            // Centres the form on the full primary screen bounds, which include the taskbar area,
            // rather than on the work area.
            Rectangle rectWorkArea = System.Windows.Forms.Screen.PrimaryScreen.Bounds;
            iX = rectWorkArea.Width;
            iY = Screen.PrimaryScreen.Bounds.Height;
            iX = (iX - this.Width) / 2;
            iY = (iY - this.Height) / 2;

            this.Location = new Point(iX, iY);
        }

        private void frmFreeItems_Shown(object sender, EventArgs e)
        {
            // On touch panels, the on-screen keyboard opens at the form's left edge just below its
            // bottom and is linked to this window's handle. FormClosed removes that link.
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                Point p = this.Location;
                KeyboardControl.OpenKeyboard(p.X, this.Location.Y + this.Height, true, InputMode.English, SysPara.GetBoolean("IspopVirtkeyboard"));
                KeyboardControl.AddParentHandle(this.Handle);
            }

            // The modify option is hidden when the bill cannot be modified and
            // formRetail.PickUpSelfDoing is set.
            if (formRetail.ModelRetailVouch.CanModify == 0 && formRetail.PickUpSelfDoing && cmbModify != null)
            {
                cmbModify.Visible = false;
            }
            this.Activate();
        }

        private void frmFreeItems_FormClosed(object sender, FormClosedEventArgs e)
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                KeyboardControl.RemoveParentHandle(this.Handle);
            }
        }

        private void ApplyUIText()
        {
            // Replaces the designer captions with resource strings. The constructor calls this
            // after InitializeComponent.
            btnCancel.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormUHSetting_btnCancel_Text;
            btnOK.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormUHSetting_btnOK_Text;
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormUHSetting_Text;
        }
        #endregion
    }
}
