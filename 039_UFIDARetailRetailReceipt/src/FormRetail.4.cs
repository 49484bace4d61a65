/*
 * Builds the header strip of the retail receipt screen and sizes and docks the item picker from
 * XML layout settings. Both header builders place label controls one at a time into headInfoPanel
 * at the shared col and row position, call MoveItemIndex after each one to move on, and call
 * AutoAddPanelHeight when a field would start a new row at column zero. Which fields appear
 * depends on system parameters, the presell state, the owe customer and database lookups.
 * ReSetBillHeadByPercent and ReSetBillHead follow the same field order but differ in margins, in
 * the steps passed to MoveItemIndex and in its second argument. The owe-customer control's buttons
 * route to SelectButton_Click and ClearButton_Click, which change ModelRetailVouch.oweCustomer and
 * refresh that control, while InitItemPercentage and InitItemDock read the Root/ItemPicker node of
 * xmlDoc.
 */
using System;
using System.Data;
using System.Text;
using System.Xml;
using System.Windows.Forms;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Lifetime;

using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.WebServiceAgent;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.NPos;
using UFIDA.Retail.Report;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Business.Common;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Components.NewControls;
using UFIDA.Retail.RetailReceipt;
using System.Xml.XPath;
using Infragistics.Win;

namespace UFIDA.Retail.RetailReceipt
{
    public partial class FormRetail : Form, ICheckableForm, IDataWindow
    {
        #region 业务流程事件相关
        /// <summary>
        /// 进入单据操作界面后初始化头部
        /// </summary>
        public void ReSetBillHeadByPercent()
        {
            // Each header field below follows one pattern: create the label, style it, fill its
            // cell, set caption and value, add it at the current (col, row), copy caption plus
            // value into the tooltip, then call MoveItemIndex. In this layout single-cell fields
            // step by 1, the right margin is 0, and MoveItemIndex always gets true as its second
            // argument.
            UControlLabelInfo uLabelReceiptNo = new UControlLabelInfo();
            uLabelReceiptNo.Name = "ReceiptNo";                                                                 //设置名字
            RetailTools.SetLabelInfoStyle(ref uLabelReceiptNo);                                                 //设置控件基本样式
            uLabelReceiptNo.Dock = DockStyle.Fill;                                                              //设置Dock填充属性
            uLabelReceiptNo.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0309;          //设置标题

            // Equals is called on ReceiptNo itself, so it must not be null here. An empty receipt
            // number shows the RES_STR_INFO_0323 text in place of a number.
            if (this.ReceiptNo.Equals(""))                                                                      //设置单据号
                uLabelReceiptNo.Value = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0323;
            else
                uLabelReceiptNo.Value = this.ReceiptNo;

            uLabelReceiptNo.Margin = new Padding(9, 5, 0, 2);
            headInfoPanel.Controls.Add(uLabelReceiptNo, col, row);           //将Label添加到面板上
            uLabelReceiptNo.ToolTips = uLabelReceiptNo.Caption + uLabelReceiptNo.Value;
            MoveItemIndex(1, true);

            UControlLabelInfo uLabelBillDate = new UControlLabelInfo();
            uLabelBillDate.Name = "BillDate";                                                               //设置名字
            RetailTools.SetLabelInfoStyle(ref uLabelBillDate);                                              //设置控件基本样式
            uLabelBillDate.Dock = DockStyle.Fill;                                                           //设置Dock填充属性
            uLabelBillDate.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0244;       //设置标题
            // The empty branch is taken only if ToString of RepairBillDate yields an empty string.
            // Otherwise the date is formatted with the system date format from SysPara.FormatDate.
            if (!string.IsNullOrEmpty(objItemData.RepairBillDate.ToString()))
            {
                string i = objItemData.RepairBillDate.ToString(SysPara.FormatDate());
                uLabelBillDate.Value = i;
            }
            else
                uLabelBillDate.Value = string.Empty;
            uLabelBillDate.Margin = new Padding(9, 5, 0, 2);
            headInfoPanel.Controls.Add(uLabelBillDate, col, row);        //将Label添加到面板上
            uLabelBillDate.ToolTips = uLabelBillDate.Caption + uLabelBillDate.Value;
            MoveItemIndex(1, true);


            //判断是否欠款销售
            if (Tools.GetBoolSysPara("IsOweSale") && !pickUpSelfDoing && IsDisplayOweCustomer())
            {
                // The owe-customer search appears only when the IsOweSale parameter is on, no self
                // pick-up is in progress and IsDisplayOweCustomer returns true. A new control is
                // created on every build and kept in the OweSearch field, so the click handlers
                // update the instance currently shown.
                OweSearch = new ULabelControl();
                OweSearch.TabStop = false;
                OweSearch.Name = "OweSearch";
                RetailTools.SetLabelControlType(ref OweSearch);
                OweSearch.Dock = DockStyle.Fill;
                OweSearch.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0047;
                // With no owe customer, or one without a name, the value falls back to
                // RES_STR_INFO_0325. SelectButton_Click applies the same rule after a selection.
                if (ModelRetailVouch.oweCustomer != null
                    && !string.IsNullOrEmpty(ModelRetailVouch.oweCustomer.OCTName))
                    OweSearch.Value = ModelRetailVouch.oweCustomer.OCTName;
                else
                    OweSearch.Value = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0325;

                OweSearch.Margin = new Padding(9, 0, 0, 12);
                OweSearch.IsChangeSize = true;
                // The handlers are attached to this new instance only; both of them write to
                // whatever OweSearch refers to when they run.
                OweSearch.SelectButton.Click += new EventHandler(SelectButton_Click);
                OweSearch.ClearButton.Click += new EventHandler(ClearButton_Click);
                headInfoPanel.Controls.Add(OweSearch, col, row);
                // The search spans two columns, which is why the position advances by 2 right
                // after it.
                headInfoPanel.SetColumnSpan(OweSearch, 2);
                MoveItemIndex(2, true);
            }

            //如果是预售单据
            if (ItemData.PresellState > 0 || pickUpSelfDoing)
            {
                // A field that would start a new row (column 0, row above 0) first grows the panel
                // through AutoAddPanelHeight. The same guard comes before each later field.
                if (row > 0 && col == 0)
                    AutoAddPanelHeight();//自动增加表头占用空间的高度

                //预交期
                UControlLabelInfo uLabelShipDate = new UControlLabelInfo();
                uLabelShipDate.Name = "ShipDateLab";                                                 //设置名字
                RetailTools.SetLabelInfoStyle(ref uLabelShipDate);                                  //设置控件基本样式
                uLabelShipDate.Dock = DockStyle.Fill;                                               //设置Dock填充属性
                uLabelShipDate.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0310;           //设置标题
                // Uses the planned shipment date when present. Otherwise it uses the bill date in
                // the system date format followed by " 23:59:59", so the default is the end of the
                // bill's day.
                if (!string.IsNullOrEmpty(ItemData.PlanShipmentDate))
                    uLabelShipDate.Value = ItemData.PlanShipmentDate;
                else
                    uLabelShipDate.Value = ItemData.RepairBillDate.ToString(SysPara.FormatDate()) + " 23:59:59"; //设置为服务器的日期加时间
                uLabelShipDate.Margin = new Padding(9, 5, 0, 2);
                headInfoPanel.Controls.Add(uLabelShipDate, col, row);        //将Label添加到面板上
                uLabelShipDate.ToolTips = uLabelShipDate.Caption + uLabelShipDate.Value;
                MoveItemIndex(1, true);

                if (row > 0 && col == 0)
                    AutoAddPanelHeight();

                #region 不管是不是预售，如果配送库存来开单，就显示“进货门店”
                string s = "";
                // Starts from the IsPreSaleMode parameter cast to PresellType. It is then forced
                // to Self when there is an owe customer, or when the storedefine store type code
                // is null or, after trimming, is not "01".
                PresellType type = (PresellType)Tools.GetIntSysPara("IsPreSaleMode");
                s = "SELECT fchrstoretypecode FROM storedefine WITH(NOLOCK) ";
                // The scalar read from storedefine is compared as text, so a stored "01 " with
                // trailing spaces still counts as "01".
                object str = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, s);
                if (ModelRetailVouch.HasOweCustomer || str == null || str.ToString().Trim() != "01")
                {
                    type = PresellType.Self;
                }
                // The store label is shown when type is non-zero, or when CenterDelivery is on,
                // DeliveryWHID is set and there is no owe customer. Example: IsPreSaleMode 0,
                // store code "01" and no owe customer keep type at 0, so only the central-delivery
                // branch can show the label.
                if (type != 0 || (Tools.GetBoolSysPara("CenterDelivery") && !string.IsNullOrEmpty(Tools.GetStringSysPara("DeliveryWHID")) && !ModelRetailVouch.HasOweCustomer))
                {
                    //进货门店
                    UControlLabelInfo uLabelJHMD = new UControlLabelInfo();
                    uLabelJHMD.Name = "JHMDLab";                                                    //设置名字
                    RetailTools.SetLabelInfoStyle(ref uLabelJHMD);                                  //设置控件基本样式
                    uLabelJHMD.Dock = DockStyle.Fill;                                               //设置Dock填充属性
                    uLabelJHMD.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0312;           //设置标题
                    // Prefers the item's StoreName and falls back to the StoreName system
                    // parameter when it is null or empty.
                    if (!string.IsNullOrEmpty(ItemData.StoreName))
                        uLabelJHMD.Value = ItemData.StoreName;
                    else
                        uLabelJHMD.Value = SysPara.GetString("StoreName");    //仓库名称
                    uLabelJHMD.Margin = new Padding(9, 5, 0, 2);
                    headInfoPanel.Controls.Add(uLabelJHMD, col, row);        //将Label添加到面板上
                    uLabelJHMD.ToolTips = uLabelJHMD.Caption + uLabelJHMD.Value;
                    MoveItemIndex(1, true);
                }
                #endregion

                if (row > 0 && col == 0)
                    AutoAddPanelHeight();

                //送货地址
                UControlLabelInfo uLabelDeliverAdd = new UControlLabelInfo();
                uLabelDeliverAdd.Name = "DeliverAddLab";                                    //设置名字
                RetailTools.SetLabelInfoStyle(ref uLabelDeliverAdd);                        //设置控件基本样式
                uLabelDeliverAdd.Dock = DockStyle.Fill;                                     //设置Dock填充属性
                uLabelDeliverAdd.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0313;                     //设置标题
                // The delivery address, contact and memo below are copied as they are from
                // ModelRetailVouch and ItemData, with no fallback text for empty values.
                uLabelDeliverAdd.Value = ModelRetailVouch.DELIVERADD;
                uLabelDeliverAdd.Margin = new Padding(9, 5, 0, 2);
                headInfoPanel.Controls.Add(uLabelDeliverAdd, col, row);        //将Label添加到面板上
                uLabelDeliverAdd.ToolTips = uLabelDeliverAdd.Caption + uLabelDeliverAdd.Value;
                MoveItemIndex(1, true);

                if (row > 0 && col == 0)
                    AutoAddPanelHeight();

                //客户联系人
                UControlLabelInfo uLabelCusPerson = new UControlLabelInfo();
                uLabelCusPerson.Name = "CusPersonLab";                                  //设置名字
                RetailTools.SetLabelInfoStyle(ref uLabelCusPerson);                     //设置控件基本样式
                uLabelCusPerson.Dock = DockStyle.Fill;                                  //设置Dock填充属性
                uLabelCusPerson.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0314;                  //设置标题
                uLabelCusPerson.Value = ModelRetailVouch.CUSPERSON;
                uLabelCusPerson.Margin = new Padding(9, 5, 0, 2);
                headInfoPanel.Controls.Add(uLabelCusPerson, col, row);        //将Label添加到面板上
                uLabelCusPerson.ToolTips = uLabelCusPerson.Caption + uLabelCusPerson.Value;
                MoveItemIndex(1, true);

                if (row > 1 && col == 0)
                    AutoAddPanelHeight();

                //备注
                UControlLabelInfo uLabelMemo = new UControlLabelInfo();
                uLabelMemo.Name = "MomoLab";                                     //设置名字
                RetailTools.SetLabelInfoStyle(ref uLabelMemo);                   //设置控件基本样式
                uLabelMemo.Dock = DockStyle.Fill;                                //设置Dock填充属性
                uLabelMemo.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0315;                  //设置标题
                uLabelMemo.Value = ItemData.Memo;
                uLabelMemo.Margin = new Padding(9, 5, 0, 2);
                headInfoPanel.Controls.Add(uLabelMemo, col, row);          //将Label添加到面板上
                uLabelMemo.ToolTips = uLabelMemo.Caption + uLabelMemo.Value;
                MoveItemIndex(1, true);
            }

            // The sale type field appears only when the InputSaleType parameter is on, whether or
            // not the bill is a presell.
            bool inputSaleType = Tools.GetBoolSysPara("InputSaleType");        //获取是否填写营业类型参数
            if (inputSaleType)
            {//自动折行
                if (row > 0 && col == 0)
                    AutoAddPanelHeight();

                UControlLabelInfo uLabelSaleType = new UControlLabelInfo();
                uLabelSaleType.Name = "SaleTypeLab";                                              //设置名字
                RetailTools.SetLabelInfoStyle(ref uLabelSaleType);                                //设置控件基本样式
                uLabelSaleType.Dock = DockStyle.Fill;                                             //设置Dock填充属性
                uLabelSaleType.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmSaleType_cboSaleType_Caption;        //设置标题
                // A known SaleTypeID is looked up to get its name, and single quotes are doubled
                // so the ID stays a valid SQL string literal. If the lookup returns null, both the
                // label value and SaleTypeName are left unchanged.
                if (!string.IsNullOrEmpty(ModelRetailVouch.SaleTypeID))
                {
                    string sql = string.Format("SELECT fchrSaleTypeName FROM SaleType st WHERE st.fchrSaleTypeID='{0}'", ModelRetailVouch.SaleTypeID.Replace("'", "''"));
                    object obj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sql);
                    if (obj != null)
                    {
                        uLabelSaleType.Value = obj.ToString();
                        SaleTypeName = obj.ToString();
                    }
                }
                else
                {
                    // Without an ID, a DRP860 back system loads the default sale type
                    // (fintModel=1, fbitDefault=1) and writes its name, code and ID into
                    // ModelRetailVouch. Building the header therefore also assigns the voucher a
                    // sale type. Only the first row is used if several rows match, and a null or
                    // empty table leaves the value unset.
                    if (SysPara.GetString("BackSystem").Equals("DRP860"))
                    {
                        string strSQL = "SELECT fchrSaleTypeID,fchrSaleTypeName,fchrSaleTypeCode FROM SaleType st WHERE st.fintModel=1 AND st.fbitDefault=1";
                        DataTable dtSaleType = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                        if (dtSaleType != null && dtSaleType.Rows.Count > 0)
                        {
                            SaleTypeName = Tools.GetStringColumnValue(dtSaleType.Rows[0]["fchrSaleTypeName"]);
                            ModelRetailVouch.SaleTypeCode = Tools.GetStringColumnValue(dtSaleType.Rows[0]["fchrSaleTypeCode"]);
                            ModelRetailVouch.SaleTypeID = Tools.GetStringColumnValue(dtSaleType.Rows[0]["fchrSaleTypeID"]);
                            uLabelSaleType.Value = SaleTypeName;
                        }
                    }
                    else
                        uLabelSaleType.Value = "";         //营业类型
                }
                uLabelSaleType.Margin = new Padding(9, 5, 0, 2);
                headInfoPanel.Controls.Add(uLabelSaleType, col, row);        //将Label添加到面板上
                uLabelSaleType.ToolTips = uLabelSaleType.Caption + uLabelSaleType.Value;
                MoveItemIndex(1, true);
            }

            //只有零售小票保存后让操作人员修改，并且预售不能修改，配货的预售单给发货单，发货单是可以直接收款的
            //欠款销售的不能修改
            //有退货的不能修改
            if (Tools.GetBoolSysPara("RetailCanEditAfterSave") && ItemData.PresellState != 3 && ItemData.PresellState != 5 && !ModelRetailVouch.HasOweCustomer && !ItemData.IsExistBackItem)
            {
                //自动折行
                if (row > 0 && col == 0)
                    AutoAddPanelHeight();

                // The modify flag is shown only when RetailCanEditAfterSave is on, PresellState is
                // neither 3 nor 5, there is no owe customer and no returned item exists. It is the
                // last field, so the position is not advanced after it.
                UControlLabelInfo uLabelModify = new UControlLabelInfo();
                uLabelModify.TabStop = false;
                //设置名字
                uLabelModify.Name = "ModifyLab";
                RetailTools.SetLabelInfoStyle(ref uLabelModify);
                uLabelModify.Dock = DockStyle.Fill;
                uLabelModify.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0316;
                // CanModify 0 shows RES_STR_INFO_0325, which is the same text an empty
                // owe-customer field shows. Any other value shows RES_STR_INFO_0324.
                uLabelModify.Value = ModelRetailVouch.CanModify == 0 ? UFIDA_Retail_RetailReceipt.RES_STR_INFO_0325 : UFIDA_Retail_RetailReceipt.RES_STR_INFO_0324;
                uLabelModify.Margin = new Padding(9, 5, 0, 2);
                headInfoPanel.Controls.Add(uLabelModify, col, row);        //将Label添加到面板上
                uLabelModify.ToolTips = uLabelModify.Caption + uLabelModify.Value;
            }
        }

        /// <summary>
        /// 初始化清零操作界面--首次进入面板时调用
        /// </summary>
        public void ReSetBillHead()
        {
            // Uses the same field order as ReSetBillHeadByPercent, with three differences. Margins
            // are 9 on both sides, and MoveItemIndex always gets false. Some steps are larger: 2
            // after the bill date, 3 after the owe-customer search, and in the presell block the
            // steps depend on whether the store label was shown.
            UControlLabelInfo uLabelReceiptNo = new UControlLabelInfo();
            uLabelReceiptNo.Name = "ReceiptNo";                                                                 //设置名字
            RetailTools.SetLabelInfoStyle(ref uLabelReceiptNo);                                                 //设置控件基本样式
            uLabelReceiptNo.Dock = DockStyle.Fill;                                                              //设置Dock填充属性
            uLabelReceiptNo.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0309;          //设置标题

            if (this.ReceiptNo.Equals(""))                                                                  //设置单据号
                uLabelReceiptNo.Value = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0323;
            else
                uLabelReceiptNo.Value = this.ReceiptNo;

            uLabelReceiptNo.Margin = new Padding(9, 2, 9, 2);
            headInfoPanel.Controls.Add(uLabelReceiptNo, col, row);           //将Label添加到面板上
            uLabelReceiptNo.ToolTips = uLabelReceiptNo.Caption + uLabelReceiptNo.Value;
            MoveItemIndex(1, false);

            UControlLabelInfo uLabelBillDate = new UControlLabelInfo();
            uLabelBillDate.Name = "BillDate";                                                                   //设置名字
            RetailTools.SetLabelInfoStyle(ref uLabelBillDate);                                                  //设置控件基本样式
            uLabelBillDate.Dock = DockStyle.Fill;                                                               //设置Dock填充属性
            uLabelBillDate.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0244;           //设置标题
            if (!string.IsNullOrEmpty(objItemData.RepairBillDate.ToString()))
            {
                string i = objItemData.RepairBillDate.ToString(SysPara.FormatDate());
                uLabelBillDate.Value = i;
            }
            else
                uLabelBillDate.Value = string.Empty;
            uLabelBillDate.Margin = new Padding(9, 2, 9, 2);
            headInfoPanel.Controls.Add(uLabelBillDate, col, row);        //将Label添加到面板上
            uLabelBillDate.ToolTips = uLabelBillDate.Caption + uLabelBillDate.Value;

            // Steps 2 here, where ReSetBillHeadByPercent steps 1 after the bill date.
            MoveItemIndex(2, false);

            if (Tools.GetBoolSysPara("IsOweSale") && !pickUpSelfDoing && IsDisplayOweCustomer())            //判断是否欠款销售
            {
                // Unlike the other layout, this one checks for a row wrap before adding the
                // owe-customer search.
                if (row > 0 && col == 0)
                    AutoAddPanelHeight();

                OweSearch = new ULabelControl();
                OweSearch.TabStop = false;
                OweSearch.Name = "OweSearch";
                RetailTools.SetLabelControlType(ref OweSearch);
                OweSearch.Dock = DockStyle.Fill;
                OweSearch.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0047;
                if (ModelRetailVouch.oweCustomer != null && !string.IsNullOrEmpty(ModelRetailVouch.oweCustomer.OCTName))
                    OweSearch.Value = ModelRetailVouch.oweCustomer.OCTName;
                else
                    OweSearch.Value = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0325;

                OweSearch.Margin = new Padding(9, 0, 9, 2);
                OweSearch.IsChangeSize = true;
                OweSearch.SelectButton.Click += new EventHandler(SelectButton_Click);
                OweSearch.ClearButton.Click += new EventHandler(ClearButton_Click);
                headInfoPanel.Controls.Add(OweSearch, col, row);
                headInfoPanel.SetColumnSpan(OweSearch, 2);
                // Steps 3 after the two-column search, where the other layout steps 2.
                MoveItemIndex(3, false);
            }

            // Recorded so the sale type step can choose its step size by the same presell rule
            // used in the block below.
            bool isPreSell = false;//是否预售
            //如果是预售单据
            if (ItemData.PresellState > 0 || pickUpSelfDoing)
            {
                isPreSell = true;

                if (row > 0 && col == 0)
                    AutoAddPanelHeight();//自动增加表头占用空间的高度

                //预交期
                UControlLabelInfo uLabelShipDate = new UControlLabelInfo();
                uLabelShipDate.Name = "ShipDateLab";                                                 //设置名字
                RetailTools.SetLabelInfoStyle(ref uLabelShipDate);                                  //设置控件基本样式
                uLabelShipDate.Dock = DockStyle.Fill;                                               //设置Dock填充属性
                uLabelShipDate.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0310;           //设置标题
                if (!string.IsNullOrEmpty(ItemData.PlanShipmentDate))
                    uLabelShipDate.Value = ItemData.PlanShipmentDate;
                else
                    uLabelShipDate.Value = ItemData.RepairBillDate.ToString(SysPara.FormatDate()) + " 23:59:59"; //设置为服务器的日期加时间
                uLabelShipDate.Margin = new Padding(9, 2, 9, 2);
                headInfoPanel.Controls.Add(uLabelShipDate, col, row);        //将Label添加到面板上
                uLabelShipDate.ToolTips = uLabelShipDate.Caption + uLabelShipDate.Value;
                MoveItemIndex(1, false);

                #region 不管是不是预售，如果配送库存来开单，就显示“进货门店”
                string s = "";
                // Same store-type override as in ReSetBillHeadByPercent: an owe customer, or a
                // store code that is missing or not "01", forces type to Self.
                PresellType type = (PresellType)Tools.GetIntSysPara("IsPreSaleMode");
                s = "SELECT fchrstoretypecode FROM storedefine WITH(NOLOCK) ";
                object str = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, s);
                if (ModelRetailVouch.HasOweCustomer || str == null || str.ToString().Trim() != "01")
                {
                    type = PresellType.Self;
                }
                if (type != 0 || (Tools.GetBoolSysPara("CenterDelivery") && !string.IsNullOrEmpty(Tools.GetStringSysPara("DeliveryWHID")) && !ModelRetailVouch.HasOweCustomer))
                {
                    // Here the wrap check also runs inside the store-label branch, before that
                    // label is added.
                    if (row > 0 && col == 0)
                        AutoAddPanelHeight();

                    //进货门店
                    UControlLabelInfo uLabelJHMD = new UControlLabelInfo();
                    uLabelJHMD.Name = "JHMDLab";                                                    //设置名字
                    RetailTools.SetLabelInfoStyle(ref uLabelJHMD);                                  //设置控件基本样式
                    uLabelJHMD.Dock = DockStyle.Fill;                                               //设置Dock填充属性
                    uLabelJHMD.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0312;           //设置标题
                    if (!string.IsNullOrEmpty(ItemData.StoreName))
                        uLabelJHMD.Value = ItemData.StoreName;
                    else
                        uLabelJHMD.Value = SysPara.GetString("StoreName");    //仓库名称
                    uLabelJHMD.Margin = new Padding(9, 2, 9, 2);
                    headInfoPanel.Controls.Add(uLabelJHMD, col, row);        //将Label添加到面板上
                    uLabelJHMD.ToolTips = uLabelJHMD.Caption + uLabelJHMD.Value;
                    // In this layout the store label steps 2.
                    MoveItemIndex(2, false);
                }
                #endregion

                if (row > 0 && col == 0)
                    AutoAddPanelHeight();//自动增加表头占用空间的高度

                //送货地址
                UControlLabelInfo uLabelDeliverAdd = new UControlLabelInfo();
                uLabelDeliverAdd.Name = "DeliverAddLab";                                    //设置名字
                RetailTools.SetLabelInfoStyle(ref uLabelDeliverAdd);                        //设置控件基本样式
                uLabelDeliverAdd.Dock = DockStyle.Fill;                                     //设置Dock填充属性
                uLabelDeliverAdd.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0313;                     //设置标题
                uLabelDeliverAdd.Value = ModelRetailVouch.DELIVERADD;
                uLabelDeliverAdd.Margin = new Padding(9, 2, 9, 2);
                headInfoPanel.Controls.Add(uLabelDeliverAdd, col, row);        //将Label添加到面板上
                uLabelDeliverAdd.ToolTips = uLabelDeliverAdd.Caption + uLabelDeliverAdd.Value;
                // The steps alternate with the store-label condition, which is re-evaluated for
                // each field and re-reads the system parameters. With the label shown, the address
                // steps 1, the contact 2 and the memo 1. Without it, the address steps 2, the
                // contact 1 and the memo 2. Counting the ship date's 1, the presell block advances
                // 1+2+1+2+1 = 7 cells with the store label and 1+2+1+2 = 6 without it.
                if (type != 0 || (Tools.GetBoolSysPara("CenterDelivery") && !string.IsNullOrEmpty(Tools.GetStringSysPara("DeliveryWHID")) && !ModelRetailVouch.HasOweCustomer))
                    MoveItemIndex(1, false);
                else
                    MoveItemIndex(2, false);

                if (row > 0 && col == 0)
                    AutoAddPanelHeight();//自动增加表头占用空间的高度


                //客户联系人
                UControlLabelInfo uLabelCusPerson = new UControlLabelInfo();
                uLabelCusPerson.Name = "CusPersonLab";                                  //设置名字
                RetailTools.SetLabelInfoStyle(ref uLabelCusPerson);                     //设置控件基本样式
                uLabelCusPerson.Dock = DockStyle.Fill;                                  //设置Dock填充属性
                uLabelCusPerson.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0314;                  //设置标题
                uLabelCusPerson.Value = ModelRetailVouch.CUSPERSON;
                uLabelCusPerson.Margin = new Padding(9, 2, 9, 2);
                headInfoPanel.Controls.Add(uLabelCusPerson, col, row);        //将Label添加到面板上
                uLabelCusPerson.ToolTips = uLabelCusPerson.Caption + uLabelCusPerson.Value;
                // Contact step: 2 when the store label condition holds and 1 otherwise, the
                // reverse of the address and memo steps.
                if (type != 0 || (Tools.GetBoolSysPara("CenterDelivery") && !string.IsNullOrEmpty(Tools.GetStringSysPara("DeliveryWHID")) && !ModelRetailVouch.HasOweCustomer))
                    MoveItemIndex(2, false);
                else
                    MoveItemIndex(1, false);

                if (row > 0 && col == 0)
                    AutoAddPanelHeight();//自动增加表头占用空间的高度

                //备注
                UControlLabelInfo uLabelMemo = new UControlLabelInfo();
                uLabelMemo.Name = "MomoLab";                                     //设置名字
                RetailTools.SetLabelInfoStyle(ref uLabelMemo);                   //设置控件基本样式
                uLabelMemo.Dock = DockStyle.Fill;                                //设置Dock填充属性
                uLabelMemo.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0315;                  //设置标题
                uLabelMemo.Value = ItemData.Memo;
                uLabelMemo.Margin = new Padding(9, 2, 9, 2);
                headInfoPanel.Controls.Add(uLabelMemo, col, row);          //将Label添加到面板上
                uLabelMemo.ToolTips = uLabelMemo.Caption + uLabelMemo.Value;
                // Memo step: 1 when the store label condition holds and 2 otherwise, the same as
                // the address step.
                if (type != 0 || (Tools.GetBoolSysPara("CenterDelivery") && !string.IsNullOrEmpty(Tools.GetStringSysPara("DeliveryWHID")) && !ModelRetailVouch.HasOweCustomer))
                    MoveItemIndex(1, false);
                else
                    MoveItemIndex(2, false);
            }

            bool inputSaleType = Tools.GetBoolSysPara("InputSaleType");        //获取是否填写营业类型参数
            if (inputSaleType)
            {
                if (row > 0 && col == 0)
                    AutoAddPanelHeight();//自动增加表头占用空间的高度

                UControlLabelInfo uLabelSaleType = new UControlLabelInfo();
                uLabelSaleType.Name = "SaleTypeLab";                                              //设置名字
                RetailTools.SetLabelInfoStyle(ref uLabelSaleType);                                //设置控件基本样式
                uLabelSaleType.Dock = DockStyle.Fill;                                             //设置Dock填充属性
                uLabelSaleType.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmSaleType_cboSaleType_Caption;        //设置标题
                if (!string.IsNullOrEmpty(ModelRetailVouch.SaleTypeID))
                {
                    // Same sale type lookup as in ReSetBillHeadByPercent, including the quote
                    // doubling and the null result leaving the value unchanged.
                    string sql = string.Format("SELECT fchrSaleTypeName FROM SaleType st WHERE st.fchrSaleTypeID='{0}'", ModelRetailVouch.SaleTypeID.Replace("'", "''"));
                    object obj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sql);
                    if (obj != null)
                    {
                        uLabelSaleType.Value = obj.ToString();
                        SaleTypeName = obj.ToString();
                    }
                }
                else
                {
                    if (SysPara.GetString("BackSystem").Equals("DRP860"))
                    {
                        string strSQL = "SELECT fchrSaleTypeID,fchrSaleTypeName,fchrSaleTypeCode FROM SaleType st WHERE st.fintModel=1 AND st.fbitDefault=1";
                        DataTable dtSaleType = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                        if (dtSaleType != null && dtSaleType.Rows.Count > 0)
                        {
                            SaleTypeName = Tools.GetStringColumnValue(dtSaleType.Rows[0]["fchrSaleTypeName"]);
                            ModelRetailVouch.SaleTypeCode = Tools.GetStringColumnValue(dtSaleType.Rows[0]["fchrSaleTypeCode"]);
                            ModelRetailVouch.SaleTypeID = Tools.GetStringColumnValue(dtSaleType.Rows[0]["fchrSaleTypeID"]);
                            uLabelSaleType.Value = SaleTypeName;
                        }
                    }
                    else
                        uLabelSaleType.Value = "";         //营业类型
                }
                uLabelSaleType.Margin = new Padding(9, 2, 9, 2);
                headInfoPanel.Controls.Add(uLabelSaleType, col, row);        //将Label添加到面板上
                uLabelSaleType.ToolTips = uLabelSaleType.Caption + uLabelSaleType.Value;
                // Outside presell the sale type steps 1. In presell it steps 2 when the
                // store-label condition holds and 1 otherwise.
                if (!isPreSell)
                    MoveItemIndex(1, false);
                else
                {
                    // This local type is read fresh from IsPreSaleMode and does not get the Self
                    // override that the presell block applied, so it can differ from the type used
                    // there.
                    PresellType type = (PresellType)Tools.GetIntSysPara("IsPreSaleMode");
                    if (type != 0 || (Tools.GetBoolSysPara("CenterDelivery") && !string.IsNullOrEmpty(Tools.GetStringSysPara("DeliveryWHID")) && !ModelRetailVouch.HasOweCustomer))
                        MoveItemIndex(2, false);
                    else
                        MoveItemIndex(1, false);
                }
            }
            //只有零售小票保存后让操作人员修改，并且预售不能修改，配货的预售单给发货单，发货单是可以直接收款的
            //欠款销售的不能修改
            if (Tools.GetBoolSysPara("RetailCanEditAfterSave") && ItemData.PresellState != 3 && ItemData.PresellState != 5 && !ModelRetailVouch.HasOweCustomer && !ItemData.IsExistBackItem)
            {
                //自动折行
                if (row > 0 && col == 0)
                    AutoAddPanelHeight();
                // Same display conditions and value rule as the modify flag in the other layout.
                // As the last field, it is not followed by a step.
                UControlLabelInfo uLabelModify = new UControlLabelInfo();
                uLabelModify.TabStop = false;
                //设置名字
                uLabelModify.Name = "ModifyLab";
                RetailTools.SetLabelInfoStyle(ref uLabelModify);
                uLabelModify.Dock = DockStyle.Fill;
                uLabelModify.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0316;
                uLabelModify.Value = ModelRetailVouch.CanModify == 0 ? UFIDA_Retail_RetailReceipt.RES_STR_INFO_0325 : UFIDA_Retail_RetailReceipt.RES_STR_INFO_0324;
                uLabelModify.Margin = new Padding(9, 2, 9, 2);
                headInfoPanel.Controls.Add(uLabelModify, col, row);        //将Label添加到面板上
                uLabelModify.ToolTips = uLabelModify.Caption + uLabelModify.Value;
            }
        }
        /// <summary>
        /// Clears the owe customer: resets the label to the empty text, sets the ID, code and name
        /// to null, and sets IsOwe to 0. It uses oweCustomer without a null check, so the customer
        /// object must already exist. It then calls CreateNewMdlDisInfo(true) on objMdlDisInfo,
        /// sets CanModify to 1 for PresellState 1 or 2, and calls ShowCursorLocation(true, false)
        /// last.
        /// </summary>
        private void ClearButton_Click(object sender, EventArgs e)
        {
            OweSearch.Value = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0325;
            ModelRetailVouch.oweCustomer.OweCustID = null;
            ModelRetailVouch.oweCustomer.OCTCode = null;
            ModelRetailVouch.oweCustomer.OCTName = null;
            ModelRetailVouch.IsOwe = 0;
            objMdlDisInfo.CreateNewMdlDisInfo(true);
            if (ItemData.PresellState == 1 || ItemData.PresellState == 2)
            {
                ModelRetailVouch.CanModify = 1;
            }
            ShowCursorLocation(true, false);
        }
        /// <summary>
        /// Hands the choice of customer to RetailBillEvents.OweCustomer, then shows the resulting
        /// name. If no named customer is set, it shows the empty text, the same rule used when the
        /// header is first built.
        /// </summary>
        private void SelectButton_Click(object sender, EventArgs e)
        {
            this.RetailBillEvents.OweCustomer();
            if (ModelRetailVouch.oweCustomer != null
                && !string.IsNullOrEmpty(ModelRetailVouch.oweCustomer.OCTName))
                OweSearch.Value = ModelRetailVouch.oweCustomer.OCTName;
            else
                OweSearch.Value = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0325;
        }
        #endregion
        #region 商品挑选板相关
        /// <summary>
        /// 设置商品挑选板宽度
        /// </summary>
        private void InitItemPercentage()
        {
            // Maps the Percentage attribute of Root/ItemPicker to a fixed GroupItemPick width in
            // pixels: 30→388, 50→518, 60→600, 80→700. Matching is on the exact string, so "40" or
            // "30 " leave the width unchanged, as does a missing node or attribute.
            XmlNode node = xmlDoc.SelectSingleNode("Root/ItemPicker");
            if (node != null && node.Attributes["Percentage"] != null)
            {
                switch (node.Attributes["Percentage"].Value)
                {
                    // Although default is listed first, a C# switch matches by value, so it only
                    // catches strings that match no case.
                    default:
                        break;
                    case "30":
                        GroupItemPick.Width = 388;
                        break;
                    case "50":
                        GroupItemPick.Width = 518;
                        break;
                    case "60":
                        GroupItemPick.Width = 600;
                        break;
                    case "80":
                        GroupItemPick.Width = 700;
                        break;
                }
            }
        }

        /// <summary>
        /// Publishes the picker direction as the ItemButtonDock system parameter, then, on touch
        /// panels, re-docks groupItemPicker depending on whether its grandparent control is named
        /// splitGrid.
        /// </summary>
        private void InitItemDock()
        {
            XmlNode node = xmlDoc.SelectSingleNode("Root/ItemPicker");
            if (node != null && node.Attributes["Direction"] != null)
            {
                // The attribute text is stored as it is; the checks below lower-case it before
                // comparing, so "Right" and "right" behave the same.
                SysPara.AddSysPara("ItemButtonDock", node.Attributes["Direction"].Value);
            }
            else
                SysPara.AddSysPara("ItemButtonDock", "Buttom");

            // A right-hand picker that is not hosted under splitGrid fills its container. Both
            // checks read groupItemPicker.Parent.Parent, so the picker must already have a parent
            // and a grandparent when this runs.
            if (Tools.GetBoolSysPara("IsTouchPanel") && Tools.GetStringSysPara("ItemButtonDock").ToLower() == "right" && !(groupItemPicker.Parent.Parent.Name == "splitGrid"))
                groupItemPicker.Dock = DockStyle.Fill;
            // A bottom picker under splitGrid also fills its container. It is hidden while Dock
            // changes and shown again afterwards, so keep these three steps together and in this
            // order.
            if (Tools.GetBoolSysPara("IsTouchPanel") && Tools.GetStringSysPara("ItemButtonDock").ToLower() == "buttom" && groupItemPicker.Parent.Parent.Name == "splitGrid")
            {
                groupItemPicker.Visible = false;
                groupItemPicker.Dock = DockStyle.Fill;
                groupItemPicker.Visible = true;
            }
        }
        #endregion
    }
}
