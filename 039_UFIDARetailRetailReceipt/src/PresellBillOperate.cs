/*
 * Drives the retail screen's presale actions: creating a presale bill, loading one for shipment,
 * and loading one for cancellation. Each public entry first calls PresellDistinguish, which blocks
 * the action while the current receipt is already in a presale state, is not in sale state, has
 * lines, has a promotion-combo discount active or is paid by VIP points. Shipment and cancellation
 * then open a selection dialog filtered by store and presale state, and load the chosen bill's
 * lines through DealSuspendBillOperate. They stamp PresellState and PresellBillID on the shared
 * ItemData, and finally call RetailVouchInfo to set the amount still due and the owe-customer
 * data. The FormRetail setter must be called before any of this, since every method reads
 * objFormRetail.
 */
using System;
using System.Data;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt {
  /// <summary>
  /// Holds no state besides the parent form, so one instance can serve repeated actions as long as
  /// the form reference stays valid.
  /// </summary>
  public class PresellBillOperate {
    private FormRetail objFormRetail;

    /// <summary>
    /// 父窗体
    /// </summary>
    public FormRetail FormRetail {
      set { this.objFormRetail = value; }
    }

    /// <summary>
    /// Doubles single quotes so a value can sit inside a SQL string literal, e.g. a'b becomes a''b;
    /// null becomes an empty string.
    /// </summary>
    private static string SqlText(string value) {
      return value == null ? "" : value.Replace("'", "''");
    }

    /// <summary>
    /// 预订
    /// </summary>
    private void Presell() {
      // Shipment and PresellBack repeat this check themselves, but AddPresellBill does not, so it
      // relies on this call.
      if (!PresellDistinguish(PresellOption.Presell)) {
        return;
      }
      frmPresellCommand commandForm = new frmPresellCommand();
      if (DialogResult.OK == commandForm.ShowDialog(objFormRetail)) {
        int presellCommand = commandForm.PresellCommand;
        switch (presellCommand) {
          case 3://生成预订单
            AddPresellBill();
            break;
          case 4://生成发货单
            Shipment();
            break;
          //生成退订单
          case 5:
            PresellBack();
            break;
          default:
            break;
        }
      }

    }
    /// <summary>
    /// 添加预订
    /// </summary>
    private void AddPresellBill() {
      // The state is set to 1 before the settings dialog so the dialog and ItemData see a presale
      // in progress; a cancel resets it to 0 below.
      if (Tools.GetBoolSysPara("RetailCanEditAfterSave")) {
        objFormRetail.ModelRetailVouch.CanModify = 1;
      }
      objFormRetail.ItemData.PresellState = 1;

      FormUHSetting frm = new FormUHSetting();
      frm.formRetail = objFormRetail;
      frm.isOnlyPos = objFormRetail.ModelDisInfo.IsSaving;
      frm.itemData = objFormRetail.ItemData;
      frm.PresellState = objFormRetail.ItemData.PresellState;
      DataRow m_row = objFormRetail.ItemData.Rows[objFormRetail.RowIndex];
      frm.ParentRow = m_row;
      if (frm.InitForm()) {
        if (DialogResult.Cancel == frm.ShowDialog(objFormRetail)) {
          objFormRetail.ItemData.PresellState = 0;
          return;
        }
        // With ProfitTo 0 the presale store is compared, with ProfitTo 1 the shipment store; when
        // the relevant store is set and differs from this store, the chosen salesperson is cleared
        // from both the system parameter and ItemData.
        if ((objFormRetail.ModelRetailVouch.ProfitTo == 0 && !string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.PreSellStoreID)
          && objFormRetail.ModelRetailVouch.PreSellStoreID != Tools.GetStringSysPara("StoreId"))
          || (objFormRetail.ModelRetailVouch.ProfitTo == 1 && !string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.ShipmentStoreID)
          && objFormRetail.ModelRetailVouch.ShipmentStoreID != Tools.GetStringSysPara("StoreId"))) {
          SysPara.AddSysPara("选择的营业员ID", "");
          objFormRetail.ItemData.EmployeeID = "";
          objFormRetail.ItemData.EmployeeCode = "";
          objFormRetail.ItemData.EmployeeName = "";
        }
      }
    }
    /// <summary>
    /// 退订
    /// </summary>
    public void PresellBack() {
      if (!PresellDistinguish(PresellOption.PresellBack)) {
        return;
      }
      XmlDocument tXmlDoc = new XmlDocument();
      // The selection dialog is driven by this XML: the template ID picks the reference list and
      // ParentCondition is appended as a SQL filter.
      tXmlDoc.LoadXml("<Data TemplateID='Ref_PresellBillForBack'  PageSize='20'  PageNumber='1' KeyValue=''></Data>");
      tXmlDoc.DocumentElement.SetAttribute("KeyValue", "");
      tXmlDoc.DocumentElement.SetAttribute("MustShowForm", "1");
      string strPresellCondition = string.Format(" AND (fchrPreSellStoreID IS NULL OR fchrPreSellStoreID='{0}') ", SqlText(Tools.GetStringSysPara("StoreId")));
      string strShipmentCondition = string.Format(" AND (fchrShipmentStoreID IS NULL OR fchrShipmentStoreID='{0}') ", SqlText(Tools.GetStringSysPara("StoreId")));

      // Without this parameter only bills in presell state 2 that were never exported and belong
      // to this store (or no store) are listed. With it, exported bills are listed too, provided
      // their shipment store is this store or empty and the bill is not centre-delivered.
      if (SysPara.GetBoolean("PreSaleCanRefundAfterUpload")) {
        tXmlDoc.DocumentElement.SetAttribute("ParentCondition", " ( fintPresellState='2'"
            +strPresellCondition+" And (IsNull(fbitExport,0)=0 OR (" + "fbitExport=1 "+ strShipmentCondition 
            +" AND ISNULL(ftinCenterDelivery,0) = 0 )))");
      }
      else {
        tXmlDoc.DocumentElement.SetAttribute("ParentCondition", " ( fintPresellState='2' And IsNull(fbitExport,0)=0 "
            + strPresellCondition + ")");
      }
      frmSelect select = new frmSelect(tXmlDoc);
      if (select.DialogResult != DialogResult.OK) {
        return;
      }
      if (select.RowCount < 1) {
        return;
      }
      string fchrRetailVouchID = select.RefID;
      objFormRetail.ReceiptNo = select.RefNo;
      string strSelect = "SELECT FBITEXPORT FROM RETAILVOUCH WITH(NOLOCK) WHERE FCHRRETAILVOUCHID='" + SqlText(fchrRetailVouchID) + "'";
      object object_Exported = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSelect);
      // A bit column comes back as a Boolean whose ToString is "True", hence the case-insensitive
      // compare; only exported bills ask for a cancellation reason, which is stored as a system
      // parameter.
      if (object_Exported.ToString().Equals("true", StringComparison.CurrentCultureIgnoreCase))  //退订是线上的单据就要提示
      {
        FormInputRef frmInputRef = new FormInputRef();

        frmInputRef.RetailVouchID = fchrRetailVouchID;

        frmInputRef.ShowDialog();

        SysPara.AddSysPara("退订原因ID", frmInputRef.RefID);
      }

     strSelect = "SELECT fdtmDate FROM RETAILVOUCH WITH(NOLOCK) WHERE FCHRRETAILVOUCHID='" + SqlText(fchrRetailVouchID) + "'";
      object objDate = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSelect);
      Logger.WriteLine("PreSellDate=" + objDate.ToString());

      // If the bill's date is later than ItemData.RepairBillDate, the cancellation stops with a
      // message; conversion errors are only logged and the cancellation goes on.
      if (objDate != null && !objDate.Equals(""))
      {
          Logger.WriteLine("PreSellDate to Date=" + Convert.ToDateTime(objDate).ToString());

          try
          {
              if (!objFormRetail.ItemData.RepairBillDate.Equals(""))
              {
                  if (Convert.ToDateTime(objDate) > objFormRetail.ItemData.RepairBillDate)
                  {
                      RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0295);
                      return;
                  }
              }
          }
          catch (Exception ex)
          {
              Logger.WriteLine("时间格式转换出错！ " + ex.ToString());
          }
      }

      DealSuspendBillOperate dealSuspendBill = new DealSuspendBillOperate();
      dealSuspendBill.FormRetail = objFormRetail;
      // The result of loading the lines is not checked here, unlike in Shipment; state 5 and the
      // bill ID are set afterwards regardless.
      dealSuspendBill.ShipmentDetailReceipt(fchrRetailVouchID, PresellOption.PresellBack);
      objFormRetail.myGridView.SelectLastRow();
      objFormRetail.ItemData.PresellState = 5;
      objFormRetail.ItemData.PresellBillID = fchrRetailVouchID;
      // Marks every row except the last, and only when the column exists.
      for (int i = 0; i < objFormRetail.ItemData.Rows.Count - 1; i++) {
        if (objFormRetail.ItemData.Columns.Contains("fbitReadDigitalScale")) {
          objFormRetail.ItemData.Rows[i]["fbitReadDigitalScale"] = "1";
        }
      }
      // Passing true makes the amount due the negated gathered amount.
      RetailVouchInfo(fchrRetailVouchID, true);
      select.Dispose();

    }

    /// <summary>
    /// Lists bills in presell state 2 that are not centre-delivered and whose shipment store is
    /// this store or empty, loads the chosen one's lines, and sets state 3 and the amount still to
    /// collect.
    /// </summary>
    public void Shipment() {
      if (!PresellDistinguish(PresellOption.Shipment)) {
        return;
      }
      XmlDocument tXmlDoc = new XmlDocument();
      tXmlDoc.LoadXml("<Data TemplateID='Ref_PresellBill'  PageSize='20'  PageNumber='1' KeyValue=''></Data>");
      tXmlDoc.DocumentElement.SetAttribute("KeyValue", "");
      tXmlDoc.DocumentElement.SetAttribute("MustShowForm", "1");
      // The trailing ")" here closes the "(" opened at the start of ParentCondition below, so both
      // strings must change together.
      string strShipmentCondition = string.Format(" AND (fchrShipmentStoreID IS NULL OR fchrShipmentStoreID='{0}'))", SqlText(Tools.GetStringSysPara("StoreId")));
      tXmlDoc.DocumentElement.SetAttribute("ParentCondition", " (ISNULL(ftinCenterDelivery,0) =0 AND fintPresellState='2'"
            + strShipmentCondition);

      frmSelect select = new frmSelect(tXmlDoc);
      if (select.DialogResult != DialogResult.OK) {
        return;
      }
      if (select.RowCount < 1) {
        return;
      }
      string fchrRetailVouchID = select.RefID;
      objFormRetail.ReceiptNo = select.RefNo;
      DealSuspendBillOperate dealSuspendBill = new DealSuspendBillOperate();
      dealSuspendBill.FormRetail = objFormRetail;
      // Stops before any state is changed if loading the bill's lines fails.
      if (!dealSuspendBill.ShipmentDetailReceipt(fchrRetailVouchID, PresellOption.Shipment)) {
        return;
      }
      objFormRetail.myGridView.SelectLastRow();
      objFormRetail.ItemData.PresellState = 3;
      objFormRetail.ItemData.PresellBillID = fchrRetailVouchID;
      for (int i = 0; i < objFormRetail.ItemData.Rows.Count - 1; i++) {
        if (objFormRetail.ItemData.Columns.Contains("fbitReadDigitalScale")) {
          objFormRetail.ItemData.Rows[i]["fbitReadDigitalScale"] = "1";
        }
      }
      RetailVouchInfo(fchrRetailVouchID, false);
      // Wraps ItemData in a new DataSet when it has none, so later code can reach it through
      // ItemDataDS.
      if (objFormRetail.ItemData.DataSet == null) {
        objFormRetail.ItemDataDS = new DataSet();
        objFormRetail.ItemDataDS.Tables.Add(objFormRetail.ItemData);
      }
      select.Dispose();
    }

    /// <summary>
    /// 判断是否进行预定
    /// </summary>
    /// <param name="presellOption"><see cref="PresellOption"/></param>
    /// <returns>true：继续操作，false:停止操作</returns>
    private bool PresellDistinguish(PresellOption presellOption) {
      // Checks run in order, and the first failure shows its message and returns false. The
      // message code depends on the option: for example, a non-sale state gives YD0007 for a
      // presale, YD0050 for a shipment and YD0051 for a cancellation.
      ItemData objItemData = objFormRetail.ItemData;
      // Any of states 1 to 6 blocks a new action. Answering Yes clears the state, memo and planned
      // shipment date and starts a new bill, but false is still returned, so the user must trigger
      // the action again.
      switch (objItemData.PresellState) {
        case 1:
        case 2:
          if (ItemData.MessageBox("预订", "YD0002") == DialogResult.Yes) {
            objItemData.PresellState = 0;
            objItemData.Memo = "";
            objItemData.PlanShipmentDate = "";
            objFormRetail.CreateNewBill();
          }
          return false;
        case 3:
        case 4:
          if (ItemData.MessageBox("预订", "YD0010") == DialogResult.Yes) {
            objItemData.PresellState = 0;
            objItemData.Memo = "";
            objItemData.PlanShipmentDate = "";
            objFormRetail.CreateNewBill();
          }
          return false;
        case 5:
        case 6:
          if (ItemData.MessageBox("预订", "YD0009") == DialogResult.Yes) {
            objItemData.PresellState = 0;
            objItemData.Memo = "";
            objItemData.PlanShipmentDate = "";
            objFormRetail.CreateNewBill();
          }
          return false;
      }

      if (!ItemData.IsSaleState) {
        string strMessage = "YD0007";
        if (presellOption == PresellOption.Shipment) {
          strMessage = "YD0050";
        }
        else if (presellOption == PresellOption.PresellBack) {
          strMessage = "YD0051";
        }
        ItemData.MessageBox("预订", strMessage);
        return false;
      }
      // A presale, shipment or cancellation must start from an empty receipt.
      if (objItemData.Count > 0) {
        string strMessage = "YD0008";
        if (presellOption == PresellOption.Shipment) {
          strMessage = "YD0052";
        }
        else if (presellOption == PresellOption.PresellBack) {
          strMessage = "YD0053";
        }
        ItemData.MessageBox("预订", strMessage);
        return false;
      }

      bool ssTmp = Tools.GetBoolColumnValue(objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("促销组合", "折扣状态"));
      if (ssTmp) {
        ItemData.MessageBox("预订", "YD0035");
        return false;
      }


      if (objFormRetail.IsSaleByVipPoint) {
        ItemData.MessageBox("积分抵款", "JFDK0009");
        return false;
      }
      return true;
    }

    public void PresellBill() {
      if (!PresellDistinguish(PresellOption.Presell)) {
        return;
      }
      AddPresellBill();
    }

    /// <summary>
    /// Both queries run in one batch, giving two result tables: table 0 has the gathered amount and
    /// owe-customer ID, and table 1 has the code, dates and total. For a shipment the amount due is
    /// total minus gathered, e.g. 500 - 200 = 300. For a cancellation it is the negated gathered
    /// amount, e.g. -200. Any exception is logged and swallowed, leaving whatever fields were
    /// already set.
    /// </summary>
    private void RetailVouchInfo(string fchrRetailVouchID, bool isBackOrder) {
      StringBuilder strBuilderSql = new StringBuilder();
      strBuilderSql.Append(string.Format(" select flotgatheringmoney as flotMoney,fchrOweCustID from retailvouch WITH(NOLOCK)  Where fchrRetailVouchID='{0}' ", SqlText(fchrRetailVouchID)));
      strBuilderSql.AppendFormat(" select fchrCode,fdtmShipmentDate,fdtmPlanShipmentDate,flotMoneySum from RetailVouch WITH(NOLOCK)  Where fchrRetailVouchID='{0}';", SqlText(fchrRetailVouchID));
      try {
        DataSet objDataSet = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strBuilderSql.ToString());
        double flotMoney = 0;
        double flotMoneySum = 0;
        string strCode = "";
        string fdtmPlanShipmentDate = "";
        if (objDataSet.Tables[0].Rows.Count > 0) {
          flotMoney = Tools.GetDblColumnValue(objDataSet.Tables[0].Rows[0]["flotMoney"]);
        }
        if (objDataSet.Tables[1].Rows.Count > 0) {
          flotMoneySum = Tools.GetDblColumnValue(objDataSet.Tables[1].Rows[0]["flotMoneySum"]);
          fdtmPlanShipmentDate = Tools.GetStringColumnValue(objDataSet.Tables[1].Rows[0]["fdtmPlanShipmentDate"]);
          strCode = Tools.GetStringColumnValue(objDataSet.Tables[1].Rows[0]["fchrCode"]);
        }
        if (isBackOrder) {
          objFormRetail.ItemData.PreselMoney = -1d * flotMoney;
        }
        else {
          objFormRetail.ItemData.PreselMoney = flotMoneySum - flotMoney;
        }

        objFormRetail.ItemData.PresellBillID = fchrRetailVouchID;
        objFormRetail.ItemData.PlanShipmentDate = fdtmPlanShipmentDate;

        objFormRetail.ItemData.PresellCode = strCode;

        string strOweCustID = objDataSet.Tables[0].Rows[0]["fchrOweCustID"].ToString();
        if (!string.IsNullOrEmpty(strOweCustID)) {
          string strSql = "SELECT fchrOCTID,fchrOweCust,fchrOweCustName,fchrOweCustID,fbitControl FROM OweCustomer WITH(NOLOCK) WHERE fchrOweCustID='" + SqlText(strOweCustID) + "'";
          DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
          if (dt != null && dt.Rows.Count > 0) {
            // An existing OweCustomer object is kept and only its fields are overwritten; a new
            // one is created and IsOwe set only when the receipt had none.
            if (!objFormRetail.ModelRetailVouch.HasOweCustomer) {//如果原来的单据是非欠款
              objFormRetail.ModelRetailVouch.oweCustomer = new OweCustomer();
              objFormRetail.ModelRetailVouch.oweCustomer.OweCustID = strOweCustID;
              objFormRetail.ModelRetailVouch.IsOwe = 1;
            }
            objFormRetail.ModelRetailVouch.oweCustomer.OCTID = dt.Rows[0]["fchrOCTID"].ToString();
            objFormRetail.ModelRetailVouch.oweCustomer.OCTCode = dt.Rows[0]["fchrOweCust"].ToString();
            objFormRetail.ModelRetailVouch.oweCustomer.OCTName = dt.Rows[0]["fchrOweCustName"].ToString();
            objFormRetail.ModelRetailVouch.oweCustomer.IsControl = Tools.GetBoolColumnValue(dt.Rows[0]["fbitControl"]);
          }
        }
        else {
          // Without an owe-customer ID on the bill, any previous owe-customer data on the receipt
          // is replaced by an empty object.
          objFormRetail.ModelRetailVouch.oweCustomer = new OweCustomer();
        }
      }
      catch (Exception err) {
        Logger.WriteLine(err.ToString());
      }
    }
  }
}
