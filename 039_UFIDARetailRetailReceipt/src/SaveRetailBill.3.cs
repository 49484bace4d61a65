/*
 * Builds the settlement model for a retail receipt and then saves the whole receipt inside one
 * caller-supplied transaction. SetMDLSellBill copies header facts from the item data and remaps
 * the presell state according to the ReceiveMethod system parameter. SaveStandardBill then runs a
 * fixed chain of steps: voucher save, split, return-voucher script, gathering or credit check,
 * PaymentWrite, bill number, after-save procedures, VIP points, stored-value card notes, presell
 * cancel handling, gift tokens, credit relations and stored-value card operations. Each step reads
 * IDs that earlier steps left on the shared MDLSellBill, so their order matters, and the chain
 * stops at the first step that reports false.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Data.Classes;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using System.Transactions;
using UFIDA.Retail.NewComponents;
using System.Xml;
using UFIDA.Retail.GatheringReceipt;
using UFIDA.Retail.GatheringReceipt.business;
using System.Text;

namespace UFIDA.Retail.RetailReceipt
{
    public partial class SaveRetailBill
    {
        #region 方法
        /// <summary>
        /// 设置MDLSellBill对象的基本信息
        /// </summary>
        private MDLSellBill SetMDLSellBill(ItemData objDetailData)
        {
            // Builds a fresh model on every call, but it also writes the remapped presell state
            // back into objDetailData, so the caller's item data changes as a side effect.
            MDLSellBill objMDLSellBill = new MDLSellBill();
            objMDLSellBill.BillDate = objDetailData.RepairBillDate;
            objMDLSellBill.IsAllBackItem = objDetailData.IsAllBackItem;
            objMDLSellBill.IsExistBackItem = objDetailData.IsExistBackItem;
            // ReceiveMethod is read once here and drives all three remaps below; SaveStandardBill
            // reads the same parameter again on its own.
            int nReceiveMethod =Tools.GetIntSysPara("ReceiveMethod");
            //预订发货和预订退订
            if (objDetailData.PresellState > 2)
            {
                //预订发货和退订时，使用不同金额保存单据实收字段
                objMDLSellBill.FactSellMoneyTotal = objDetailData.PreselMoney;
                //预订发货和退订时，使用预订单参考开单，将预订ID和预订单号进行保存
                objMDLSellBill.fchrRetailVouchID = objDetailData.PresellBillID;
                // States above 2 are presell shipment or cancel cases, so the bill is saved
                // against the presell voucher's ID and code rather than new ones.
                objMDLSellBill.fchrCode = objDetailData.PresellCode;
            }
            else
            {
                // The amount choice uses the state as it was before the remap below, so a state 1
                // bill that becomes 2 still takes FactSellMoneyTotal.
                objMDLSellBill.FactSellMoneyTotal = objDetailData.FactSellMoneyTotal;
            }
            // Under ReceiveMethod 2, each odd state moves to the next even one: 3 becomes 4, 5
            // becomes 6 and 1 becomes 2. Each test checks a different value and no result is
            // tested again, so at most one remap applies. For example, state 5 with ReceiveMethod
            // 2 ends as 6; with ReceiveMethod 1 it stays 5.
            if (objDetailData.PresellState == 3 && nReceiveMethod == 2)
            {
                //预订销售退订，直接退货
                objDetailData.PresellState = 4;
            }
            if (objDetailData.PresellState == 5 && nReceiveMethod == 2)
            {
                objDetailData.PresellState = 6;
            }
            if (objDetailData.PresellState == 1 && nReceiveMethod == 2)
            {
                //预订销售，直接退货
                objDetailData.PresellState = 2;
            }
            // Takes the state after the remap, so later checks such as PresellBillState >= 5 and
            // != 6 see the remapped value.
            objMDLSellBill.PresellBillState = objDetailData.PresellState;
            objMDLSellBill.PlanShipmentDate = objDetailData.PlanShipmentDate;
            objMDLSellBill.IsExistGiftTokeyItem = objDetailData.IsExistGiftTokeyItem;
            objMDLSellBill.IsExistCardCordItem = objDetailData.IsExistCardCordItem;
            objMDLSellBill.NoNeedToComputeVipPoint = objDetailData.NoNeedToComputeVipPoint;
            return objMDLSellBill;
        }

        /// <summary>
        /// 保存预订退订，直接退货
        /// </summary>
        /// <param name="ITransaction">当前SqlTransaction</param>
        /// <param name="objMdlRetailVouch">零售单头模型</param>
        /// <param name="objDetailData">零售单身数据</param>
        /// <param name="objMDLSellBill">消费结算数据</param>
        /// <returns></returns>
        public bool SavePresellBillForBack(IDbTransaction ITransaction, ref ModelRetailVouch objMdlRetailVouch,
            ref ItemData objDetailData, MDLSellBill objMDLSellBill)
        {
            return false;
        }

        /// <summary>
        /// 保存标准单据
        /// </summary>
        /// <param name="ITransaction"></param>
        private bool SaveStandardBill(IDbTransaction ITransaction, ref DataTable objMainData, ref DataSet objBillData, ref ItemData objDetailData, ref MDLSellBill objMDLSellBill, ref FormPay objFormPay, ref bool IsSubsequent)
        {
            // Returns true only when every step succeeds. On the first failure it logs, or leaves
            // logging to the helper, and returns false without rolling anything back, so the
            // caller owns the commit or rollback of ITransaction.
            bool result = false;

            // Cleared once at the start, then passed by ref into every helper, so the value the
            // caller sees is whatever the last helper that touched it set.
            IsSubsequent = false;
            // Fixed at 1 and handed to both voucher save paths below.
            int nStatus=1; //添加单据
          
            bool bolIsExport = false;  
            // The value is escaped by doubling quotes before it goes into the SQL text.
            string sql="SELECT fbitExport FROM RETAILVOUCH WITH(NOLOCK) WHERE FCHRRETAILVOUCHID='" + EscapeSqlValue(objMDLSellBill.fchrRetailVouchID) + "'";
            // This read uses its own connection rather than ITransaction, and NOLOCK lets it read
            // without waiting for that transaction's locks. The flag is reused twice: it gates the
            // PaymentWrite insert and the presell shipment-back procedure.
            bolIsExport = Tools.GetBoolColumnValue(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sql));//是否外带单
          
            #region 保存零售单据主表（RetailVouch和RetailVouchDetail）信息


            DataSet dsSaved = new DataSet();
            //预订发货和退订
            if (objMDLSellBill.PresellBillState > 2)
            {
                // Presell shipment and cancel bills (state 3 and above after the remap) take this
                // path, and the presell saver works on the caller's objBillData.
                SavePresellBill objPresellBill = new SavePresellBill();
                objPresellBill.objBillData = objBillData;
                result = objPresellBill.SavePresell(ITransaction, objDetailData, objMDLSellBill, nStatus, ref IsSubsequent);
                if (!result)
                {
                    Logger.WriteLine("预订发货和退订的单据保存处理 error");
                }
                else if (objMDLSellBill.fchrCode.IndexOf("_") != -1)
                {
                    // Runs only when the presell code contains an underscore. It copies the
                    // department and shift from the first row of objMainData onto the saved
                    // voucher, writing an empty value as SQL NULL and any other value quoted; for
                    // example, an empty department and shift "S1" give
                    // fchrDepartmentID=NULL,fchrSquadID='S1'. objMainData must therefore have at
                    // least one row.
                    string sqlUpdateRetailVouch = string.Format("UPDATE RetailVouch SET fchrDepartmentID={0},fchrSquadID={1} WHERE fchrRetailVouchID='{2}'"
                        ,string.IsNullOrEmpty(objMainData.Rows[0]["fchrDepartmentID"].ToString()) ? "NULL" : "'"+EscapeSqlValue(objMainData.Rows[0]["fchrDepartmentID"].ToString())+"'",
                        string.IsNullOrEmpty(objMainData.Rows[0]["fchrSquadID"].ToString()) ? "NULL" : "'"+EscapeSqlValue(objMainData.Rows[0]["fchrSquadID"].ToString())+"'"
                        ,EscapeSqlValue(objMDLSellBill.fchrRetailVouchID));
                    int r=SqlAccess.ExecuteNonQuery(ITransaction, CommandType.Text, sqlUpdateRetailVouch);
                    // Exactly one row must change. Zero rows, meaning no voucher has that ID, or
                    // several rows both count as failure.
                    if (r != 1)
                    {
                        result = false;
                        Logger.WriteLine("预订发货和退订的单据保存处理 error,修改班次和部门ID失败");
                    }
                }

            }
            else
            {
                // States 0 to 2 are saved through the ordinary retail receipt path.
                result = SaveRetailReceiptData(ITransaction, objMainData, objDetailData, objMDLSellBill, nStatus, ref IsSubsequent);
                if (!result)
                {
                    Logger.WriteLine("非预订发货和退订的单据保存处理 error");
                }
            }
            //保存失败的情况下返回
            if (!result)
            {
                // No later step runs when the voucher itself could not be saved.
                return result;
            }

            #endregion

            //同时有正常和退货商品,需对此笔单据进行拆分,拆分为两笔单据,从CRMS获取过来
            if (objMDLSellBill.IsExistBackItem)
            {
                // A bill that mixes sold and returned items is split into two vouchers. Later
                // steps handle the second one through fchrBreakRetailVouchID and
                // fchrBreakGatheringVouchID; they compare these with string.Empty, so the fields
                // are expected to be non-null.
                result = SplitRetailVouchBill(ITransaction, objMDLSellBill, ref IsSubsequent);
                if (!result)
                {
                    Logger.WriteLine("拆分单据 error");
                }
                if (!result)
                {
                    return result;
                }
              
            }

            //修改服装拆分单信息
            if (objDetailData != null && objDetailData.Rows.Count > 0)
            {
                // Finds the first row that carries a non-empty fchrCoRetailDetailID and runs the
                // return-voucher after-save script once; the break stops any further runs.
                for (int i = 0; i < objDetailData.Rows.Count; i++)
                {
                    if (objDetailData.Rows[i]["fchrCoRetailDetailID"] != DBNull.Value
                        && objDetailData.Rows[i]["fchrCoRetailDetailID"].ToString().Length > 0)
                    {//退货商品
                        XmlDocument xmlDocSave = new XmlDocument();
                        // The script text comes from the Content attribute of AfterSave/Execute in
                        // Save_RetailReturnVouch.xml under the DataPath folder, so a missing file
                        // or node fails here rather than in SQL.
                        string strFilePath = SysPara.GetSysPara("DataPath") + @"\XML\DataSource\Save_RetailReturnVouch.xml";
                        xmlDocSave = Tools.LoadXml(strFilePath,true);
                        XmlNode nodeMdl = xmlDocSave.DocumentElement.SelectSingleNode("AfterSave/Execute");
                        // Prepends a declaration of @PrimaryKey set to the split voucher ID so the
                        // script can refer to it. The affected-row count is ignored, and only an
                        // exception stops the save.
                        string strExecute = string.Format("Set nocount off \n Declare @PrimaryKey as uniqueidentifier \n set @PrimaryKey='{0}' "
                        , EscapeSqlValue(objMDLSellBill.fchrBreakRetailVouchID));
                        strExecute = strExecute + nodeMdl.Attributes["Content"].Value;
                        SqlAccess.ExecuteNonQuery(ITransaction, CommandType.Text, strExecute);
                        break;
                    }
                }
            }
            // Uses the state after the remap. A presell bill whose shipping store is set and
            // differs from this store's StoreId is flagged as another store's bill for the steps
            // below.
            if (objDetailData.PresellState != 0 && !String.IsNullOrEmpty(objDetailData.ShipementStoreDefineID) && objDetailData.ShipementStoreDefineID != Tools.GetStringSysPara("StoreId"))
            {
                objMDLSellBill.IsOtherStore = true;
            }

            #region 生成单据并保存单据并返回单据号

            // One operator instance serves stock adjustment, the gathering voucher save and the
            // gift token save.
            GatherOperator objGatherOperator = new GatherOperator();

            #region 生成单据
            //其余（标准）情况下的出库处理
            //保存收款单
            if (objMDLSellBill.PresellBillState >= 3 && objFormPay != null && objFormPay.oweCustomer != null && !string.IsNullOrEmpty(objFormPay.oweCustomer.OweCustID) && objMDLSellBill.GatheringMoney == 0)//组合上面赊销了，就不保存收款单
            {
                #region 赊贷处理
                //全额赊销的也要调整库存的出库数量！当日库存+赊销零售单上所有商品明细的商品出库数量
                if (objMDLSellBill.IsAllOweSale)
                {
                    // Taken when a presell shipment or cancel (state 3 or more) has an owe
                    // customer with an ID and GatheringMoney is 0, so no gathering voucher is
                    // saved here. Stock is adjusted in this branch only for a fully credit-based
                    // sale.
                    result = objGatherOperator.AdjustStock(ITransaction, objMDLSellBill, ref IsSubsequent);
                    if (!result)
                    {
                        Logger.WriteLine("全额赊销下调整库存错误！");
                        return result;
                    }
                }
               
                // Produces, for example, procGatheringRGVouchCheck @fchrRetailVouchID='R1',
                // @fchrGatheringVouchID=NULL, @GatheringMoney=0, @fintPresellState=5. The
                // procedure's outcome is not checked, so result keeps the true value it had from
                // the earlier steps.
                StringBuilder strSql = new StringBuilder();
                strSql.AppendFormat("procGatheringRGVouchCheck @fchrRetailVouchID='{0}',", EscapeSqlValue(objMDLSellBill.fchrRetailVouchID));
                strSql.AppendFormat(" @fchrGatheringVouchID={0},", String.IsNullOrEmpty(objMDLSellBill.fchrGatheringVouchID) ? "NULL" : "'" + EscapeSqlValue(objMDLSellBill.fchrGatheringVouchID) + "'");
                strSql.AppendFormat(" @GatheringMoney={0},", objMDLSellBill.GatheringMoney);
                strSql.AppendFormat(" @fintPresellState={0}", objMDLSellBill.PresellBillState.ToString());

                SqlAccess.ExecuteNonQuery(ITransaction, CommandType.Text, strSql.ToString());
                #endregion

            }
            else
            {
                if (objFormPay != null)
                {
                    // The owe customer is copied onto the model before the gathering voucher save,
                    // which receives the model by ref. The gathering voucher IDs read in later
                    // steps come from that model.
                    objMDLSellBill.OweCustomer = objFormPay.oweCustomer;
                }
                result = objGatherOperator.SaveGatheringVouch(ITransaction, objBillData, ref objMDLSellBill, ref IsSubsequent);
                if (!result)
                {
                    Logger.WriteLine("保存收款单 error");
                }
                else if (Tools.GetIntSysPara("ReceiveMethod") == 2)
                {
                    #region 写付款核销单
                    // Under ReceiveMethod 2, a PaymentWrite row is written unless the voucher is
                    // an export voucher whose presell state is 5 or higher.
                    if (!bolIsExport || (objMDLSellBill.PresellBillState < 5))
                    {
                        // The values follow the eight listed columns in order. A typical result is
                        // VALUES(NEWID(),NULL,'G1','R1',100,GETDATE(),0,0).
                        string sqlInsert = @"INSERT INTO PaymentWrite(fchrPaymentWriteID, fchrAccountID, fchrGatheringVouchID, 
                                            fchrRetailVouchID, flotAmount, fdtmWriteOff, ftinMode, ftinGathMode) 
                                            VALUES(NEWID()";
                        // An empty AccountId setting becomes NULL; any other value is quoted and
                        // escaped.
                        if (String.IsNullOrEmpty(SysPara.GetString("AccountId", null)))
                        {
                            sqlInsert += ",NULL";
                        }
                        else
                        {
                            sqlInsert += ",'" + EscapeSqlValue(Convert.ToString(SysPara.GetSysPara("AccountId"))) + "'";
                        }

                        // Appends the main gathering and retail pair when a main gathering voucher
                        // exists, and the split pair in the block below when a split gathering
                        // voucher exists.
                        if (!objMDLSellBill.fchrGatheringVouchID.Equals(string.Empty))
                        {
                            sqlInsert += ",'" + EscapeSqlValue(objMDLSellBill.fchrGatheringVouchID) + "'";
                            sqlInsert += ",'" + EscapeSqlValue(objMDLSellBill.fchrRetailVouchID) + "'";
                        }

                        if (!objMDLSellBill.fchrBreakGatheringVouchID.Equals(string.Empty))
                        {
                            sqlInsert += ",'" + EscapeSqlValue(objMDLSellBill.fchrBreakGatheringVouchID) + "'";
                            sqlInsert += ",'" + EscapeSqlValue(objMDLSellBill.fchrBreakRetailVouchID) + "'";
                        }

                        sqlInsert += "," + objMDLSellBill.GatheringMoney;
                        sqlInsert += ",GETDATE()";

                        // ftinMode is 1 when the payment names an owe customer with an ID and 0
                        // otherwise. ftinGathMode below is 1 only when every item is returned.
                        if (objFormPay != null && objFormPay.oweCustomer != null && !String.IsNullOrEmpty(objFormPay.oweCustomer.OweCustID))
                        {
                            sqlInsert += ",1";
                        }
                        else
                        {
                            sqlInsert += ",0";
                        }

                        if (objMDLSellBill.IsAllBackItem)
                        {
                            sqlInsert += ",1";
                        }
                        else
                        {
                            sqlInsert += ",0";
                        }
                        sqlInsert += ")";

                        // Unlike the other SQL in this method, a failed insert is caught, logged
                        // with the exception and turned into false instead of propagating to the
                        // caller.
                        try
                        {
                            SqlAccess.ExecuteNonQuery(ITransaction, CommandType.Text, sqlInsert);
                            result = true;
                        }
                        catch (Exception ex)
                        {
                            Logger.WriteLine("写PaymentWrite error" + ex.ToString());
                            result = false;
                        }
                    }
                    #endregion
                }
                //保存失败的情况下返回
                if (!result)
                {
                    return result;
                }
            }

            #endregion

            #region 对单据进行审核并返回单据号(暂时去掉预订)

            // Runs only after the voucher and the gathering data are saved. A failure is logged
            // and ends the save before any after-save procedure runs.
            result = ReciptNo(ITransaction, objMDLSellBill, ref IsSubsequent);
            if (!result)
            {
                Logger.WriteLine("单据号处理 error");
            }

            //保存失败的情况下返回
            if (!result)
            {
                return result;
            }
            #endregion

            #region 调用存储过程对储值卡及会员积分进行回写处理
            // sFilter is shared by ref between both AfterSaveExec calls, so the second call
            // receives whatever the first one left in it.
            string sFilter = string.Empty;
            if (!objMDLSellBill.fchrRetailVouchID.Equals(string.Empty))
            {
                // Runs the after-save procedures for the main voucher and then for the split
                // voucher; an empty ID skips its call. A bill that was not split therefore gets
                // one call.
                result = AfterSaveExec(ITransaction, ref sFilter, objMDLSellBill.fchrRetailVouchID, ref IsSubsequent);
                if (!result)
                {
                    Logger.WriteLine("AfterSaveExec error");
                }
                //保存失败的情况下返回
                if (!result)
                {
                    return result;
                }
            }
            if (!objMDLSellBill.fchrBreakRetailVouchID.Equals(string.Empty))
            {
                result = AfterSaveExec(ITransaction, ref sFilter, objMDLSellBill.fchrBreakRetailVouchID, ref IsSubsequent);
                if (!result)
                {
                    Logger.WriteLine(" 2 AfterSaveExec error");
                }
                //保存失败的情况下返回
                if (!result)
                {
                    return result;
                }
            }

            //保存失败的情况下返回
            if (!result)
            {
                return result;
            }

            #region 写回会员积分
            // Points are written once for the whole model, after both vouchers have had their
            // after-save procedures.
            result = VIPPoint(ITransaction, objMDLSellBill, ref IsSubsequent);
            if (!result)
            {
                Logger.WriteLine(" VIPPoint error");
            }

            //退出
            if (!result)
            {
                return result;
            }
            #endregion

            #endregion

            #region 处理储值卡临时表，并插入消费单
            // The flag starts true and turns false for an ordinary paid sale with a stored-value
            // card form: the pay string is not the return marker, FactSellMoneyTotal is above 0,
            // and the state is not 5 or 6. For example, a 50.00 sale gives false, while a full
            // return marked "退" stays true. The stored-value card step at the end reads this flag
            // again.
            bool m_blnIsSaveData = true;
            if (objFormPay != null && objFormPay.ObjSavingCardForm != null)
            {
                if (objFormPay.PayString != "退" && objMDLSellBill.FactSellMoneyTotal > 0 && objMDLSellBill.PresellBillState != 5 && objMDLSellBill.PresellBillState != 6)//全额退货并且没有输入金额由字符串退标示的
                {
                    m_blnIsSaveData = false;
                }
                // Despite its name, this variable collects gathering voucher IDs, with the split
                // voucher's ID first. For example, split "GB" and main "GM" give "GB,GM", and only
                // a main ID gives "GM".
                string fchrRetailVouchID = "";
                if (!objMDLSellBill.fchrBreakGatheringVouchID.Equals(string.Empty))
                {
                    fchrRetailVouchID = objMDLSellBill.fchrBreakGatheringVouchID;
                }
                if (!objMDLSellBill.fchrGatheringVouchID.Equals(string.Empty))
                {
                    if (fchrRetailVouchID.Equals(string.Empty))
                    {
                        fchrRetailVouchID = objMDLSellBill.fchrGatheringVouchID;
                    }
                    else
                    {
                        fchrRetailVouchID = fchrRetailVouchID + "," + objMDLSellBill.fchrGatheringVouchID;
                    }
                }
                BusinesOperate objBusinesOperate = new BusinesOperate();
                // Skipped entirely when there is no stored-value card form, in which case result
                // stays true from the earlier steps.
                result = objBusinesOperate.InsertSavingCardConsumeNote(ITransaction, fchrRetailVouchID, objFormPay.ObjSavingCardForm, m_blnIsSaveData, ref IsSubsequent);
                //退出
                if (!result)
                {
                    Logger.WriteLine(" InsertSavingCardConsumeNote error");
                }
            }
            //退出
            if (!result)
            {
                return result;
            }
            #endregion

            #endregion

            #region 预订退订后处理
            // Applies to presell cancel states (5 or 6 after the remap) under ReceiveMethod 2 or a
            // full credit sale, and only when the export flag read at the start was set.
            if (objMDLSellBill.PresellBillState >= 5)
            {
                if (Tools.GetIntSysPara("ReceiveMethod") == 2 || objMDLSellBill.IsAllOweSale)
                {
                    if (bolIsExport)
                    {
                        StringBuilder strShipmentBack = new StringBuilder();
                        // Department, selected salesperson and shift come from system parameters
                        // read by their Chinese keys. Each one becomes SQL NULL when empty and a
                        // quoted, escaped literal otherwise.
                        string departmentID = Tools.GetStringSysPara("部门ID");
                        string employeeID = Tools.GetStringSysPara("选择的营业员ID");
                        string squadID = Tools.GetStringSysPara("班次ID");
                        if (string.IsNullOrEmpty(departmentID))
                        {
                            departmentID = "NULL";
                        }
                        else
                        {
                            departmentID = "'" + EscapeSqlValue(departmentID) + "'";
                        }
                        if (string.IsNullOrEmpty(employeeID))
                        {
                            employeeID = "NULL";
                        }
                        else
                        {
                            employeeID = "'" + EscapeSqlValue(employeeID) + "'";
                        }
                        if (string.IsNullOrEmpty(squadID))
                        {
                            squadID = "NULL";
                        }
                        else
                        {
                            squadID = "'" + EscapeSqlValue(squadID) + "'";
                        }
                        // The operator name from the 操作员名称 parameter is passed as the maker, and
                        // the main gathering voucher ID is passed as @THGatheringVouchID, or NULL
                        // when there is none.
                        strShipmentBack.AppendFormat("Exec dbo.procShipmentBackAfterSaveGVouch @fchrRetailVouchID='{0}',@fchrDepartmentID={1},@fchrEmployeeID={2},@fchrSquadID={3},@FCHRMAKER='{4}',@THGatheringVouchID={5};",
                            EscapeSqlValue(objMDLSellBill.fchrRetailVouchID), departmentID, employeeID, squadID, EscapeSqlValue(Tools.GetStringSysPara("操作员名称")),
                            string.IsNullOrEmpty(objMDLSellBill.fchrGatheringVouchID) ? "NULL" : "'" + EscapeSqlValue(objMDLSellBill.fchrGatheringVouchID) + "'");
                        DataSet dsShipmentBack = SqlAccess.ExecuteDataset(ITransaction, CommandType.Text, strShipmentBack.ToString());
                        if (dsShipmentBack != null && dsShipmentBack.Tables.Count > 0)
                        {
                            DataTable dtShipmentBack = dsShipmentBack.Tables[0];
                            // Only a result with exactly one row marks the bill as a virtual
                            // presell return and records that voucher's ID and code; zero or
                            // several rows leave the model unchanged and do not fail the save.
                            if (dtShipmentBack != null && dtShipmentBack.Rows.Count == 1)
                            {
                                objMDLSellBill.IsVirtualPresellBack = true;
                                if (objMDLSellBill.virtualPresellBackData == null)
                                {
                                    objMDLSellBill.virtualPresellBackData = new Discount.VirtualPresellBackData();
                                }
                                objMDLSellBill.virtualPresellBackData.RetailVouchID = Tools.GetStringColumnValue(dtShipmentBack.Rows[0]["零售单ID"]);
                                objMDLSellBill.virtualPresellBackData.RetailVouchCode = Tools.GetStringColumnValue(dtShipmentBack.Rows[0]["零售单号"]);
                            }
                        }
                    }
                }
            }
            #endregion

            #region 保存礼券
            // Gift tokens are saved against the main gathering voucher only, using the Detail
            // table of the caller's bill data.
            if (!string.IsNullOrEmpty(objMDLSellBill.fchrGatheringVouchID))
            {
                result = objGatherOperator.GiftTokenSave(ITransaction, objMDLSellBill.fchrGatheringVouchID, objBillData.Tables["Detail"], objMDLSellBill, ref IsSubsequent);
                if (!result)
                {
                    return result;
                }
            }
            #endregion

            #region 更新赊贷数据
            // Credit relations are updated only when both owe-sale and credit-management
            // parameters are on. Returning true early skips nothing, because the stored-value card
            // update below also requires ReceiveMethod 2.
            if (Tools.GetBoolSysPara("IsOweSale") && Tools.GetBoolSysPara("IsCreditManage"))
            {
                if (Tools.GetIntSysPara("ReceiveMethod") != 2 && !(objMDLSellBill.IsAllOweSale))
                {
                    //非批发方式，没有部分赊销或者全额赊销
                    return true;
                }

                // Requires an owe customer with an ID, and either that customer's credit control
                // or a store credit limit setting.
                if (objFormPay != null && objFormPay.oweCustomer != null && !string.IsNullOrEmpty(objFormPay.oweCustomer.OweCustID))
                {
                    //全额现金不能在这里得到赊贷关系，在前面已经对objFormPay中的赊贷关系设置了，这里的赊贷关系是解决赊贷审核后发货时的全额现金问题
                    if (objFormPay.oweCustomer.IsControl || !String.IsNullOrEmpty(Tools.GetStringSysPara("StoreCreditValue")))
                    {
                        //赊贷控制或者门店赊贷额度控制
                        string strCode = "";
                        // Picks the voucher whose credit relation is updated. The main voucher
                        // comes first, and its gathering ID is used only when the bill is not a
                        // virtual presell return. A split voucher, when present, replaces both
                        // values; for example, R1/G1 with split RB/GB gives RB and GB.
                        string gatheringId = "";
                        if (!objMDLSellBill.fchrRetailVouchID.Equals(string.Empty))
                        {
                            if (!objMDLSellBill.IsVirtualPresellBack)
                            {
                                gatheringId = objMDLSellBill.fchrGatheringVouchID;//退货时作废，不进转入赊贷余额的操作，只是收欠款单
                            }
                            strCode = objMDLSellBill.fchrRetailVouchID;
                        }

                        if (!objMDLSellBill.fchrBreakRetailVouchID.Equals(string.Empty))
                        {
                            gatheringId = objMDLSellBill.fchrBreakGatheringVouchID;
                            strCode = objMDLSellBill.fchrBreakRetailVouchID;
                        }
                        // The batch yields 2 tables for a voucher alone, 6 when a gathering
                        // voucher is added, and 7 when both IDs allow the PaymentWrite query. The
                        // renaming below follows that count.
                        string strSql = "";
                        if (!String.IsNullOrEmpty(strCode))
                        {
                            // objMDLSellBill.IsAllBackItem;说明是全退货,则作废，已作废单据不进入赊贷关系，而是更换原单的赊贷关系
                            strSql = string.Format("SELECT * FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';SELECT * FROM RetailVouchDetail WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';", EscapeSqlValue(strCode));
                        }

                        if (!String.IsNullOrEmpty(gatheringId))
                        {
                            strSql += string.Format("SELECT * FROM GatheringVouch WITH(NOLOCK) WHERE fchrGatheringVouchID='{0}';SELECT * FROM GatheringVouchDetail WITH(NOLOCK) WHERE fchrGatheringVouchID='{0}';SELECT * FROM GatheringVouchGiftToken WITH(NOLOCK) WHERE fchrGatheringVouchID = '{0}';SELECT * FROM GatheringVouchGiftTokenDetail WITH(NOLOCK) WHERE fchrGatheringVouchGiftTokenID IN (SELECT fchrGatheringVouchGiftTokenID FROM GatheringVouchGiftToken WITH(NOLOCK) WHERE fchrGatheringVouchID = '{0}');", EscapeSqlValue(gatheringId));//赊贷核销表
                        }

                        if (!String.IsNullOrEmpty(gatheringId) && !String.IsNullOrEmpty(strCode))
                        {
                            strSql += string.Format("SELECT * FROM PaymentWrite WITH(NOLOCK) WHERE fchrRetailVouchID='{0}' AND fchrGatheringVouchID='{1}';", EscapeSqlValue(strCode), EscapeSqlValue(gatheringId));
                        }

                        if (!string.IsNullOrEmpty(strSql))
                        {
                            DataSet objDs = new DataSet();
                            // Reads through SysPara.ConnectionString with NOLOCK, not through
                            // ITransaction, so the rows just written by this save are read without
                            // waiting for its locks.
                            SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text, strSql, objDs, new string[] { "RetailVouch", "RetailVouchDetail", "GatheringVouch", "GatheringVouchDetail" });
                            if (objDs != null && objDs.Tables.Count >= 2)
                            {
                                objDs.Tables[0].TableName = "RetailVouch";
                                objDs.Tables[1].TableName = "RetailVouchDetail";

                                if (objDs.Tables.Count >= 4)
                                {
                                    objDs.Tables[2].TableName = "GatheringVouch";
                                    objDs.Tables[3].TableName = "GatheringVouchDetail";
                                }
                                if (objDs.Tables.Count >= 6)
                                {
                                    objDs.Tables[4].TableName = "GatheringVouchGiftToken";
                                    objDs.Tables[5].TableName = "GatheringVouchGiftTokenDetail";
                                }

                                //核销表仅供单据退订使用，不存在退货多笔的情况
                                if (objDs.Tables.Count >= 7)
                                {
                                    objDs.Tables[6].TableName = "PaymentWrite";
                                }
                            }
                           
                            if (objFormPay != null)
                            {
                                // Updates the owe relations in Deposit mode with the payment's
                                // total real money, and a false result ends the save.
                                result = BusinessHelper.UpdateOweRelations(ITransaction, objFormPay.oweCustomer, objDs, OweRelationMode.Deposit, Convert.ToDecimal(objFormPay.TotalRealMoney));
                                //退出
                                if (!result)
                                {
                                    return result;
                                }
                            }
                        }

                        //虚拟预订发货作废，先处理虚拟预订发货作废赊贷关系
                        if (objMDLSellBill.virtualPresellBackData != null && !String.IsNullOrEmpty(objMDLSellBill.virtualPresellBackData.RetailVouchID))
                        {
                            // A second pass for the voucher returned by the shipment-back
                            // procedure, paired with the main gathering voucher. One save can
                            // therefore update owe relations twice: first for the saved bill, then
                            // for this virtual voucher.
                            strSql = string.Format("SELECT * FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';SELECT * FROM RetailVouchDetail WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';", EscapeSqlValue(objMDLSellBill.virtualPresellBackData.RetailVouchID));
                            if (!String.IsNullOrEmpty(objMDLSellBill.fchrGatheringVouchID))
                            {
                                strSql += string.Format("SELECT * FROM GatheringVouch WITH(NOLOCK) WHERE fchrGatheringVouchID='{0}';SELECT * FROM GatheringVouchDetail WITH(NOLOCK) WHERE fchrGatheringVouchID='{0}';SELECT * FROM GatheringVouchGiftToken WITH(NOLOCK) WHERE fchrGatheringVouchID = '{0}';SELECT * FROM GatheringVouchGiftTokenDetail WITH(NOLOCK) WHERE fchrGatheringVouchGiftTokenID IN (SELECT fchrGatheringVouchGiftTokenID FROM GatheringVouchGiftToken WITH(NOLOCK) WHERE fchrGatheringVouchID = '{0}');", EscapeSqlValue(objMDLSellBill.fchrGatheringVouchID));//赊贷核销表
                            }

                            if (!String.IsNullOrEmpty(objMDLSellBill.fchrGatheringVouchID) && !String.IsNullOrEmpty(objMDLSellBill.virtualPresellBackData.RetailVouchID))
                            {
                                strSql += string.Format("SELECT * FROM PaymentWrite WITH(NOLOCK) WHERE fchrRetailVouchID='{0}' AND fchrGatheringVouchID='{1}';", EscapeSqlValue(objMDLSellBill.virtualPresellBackData.RetailVouchID), EscapeSqlValue(objMDLSellBill.fchrGatheringVouchID));
                            }

                            DataSet dsV = new DataSet();
                            SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text, strSql, dsV, new string[] { "RetailVouch", "RetailVouchDetail" });
                            if (dsV != null && dsV.Tables.Count >= 2)
                            {
                                dsV.Tables[0].TableName = "RetailVouch";
                                dsV.Tables[1].TableName = "RetailVouchDetail";

                                if (dsV.Tables.Count >= 4)
                                {
                                    dsV.Tables[2].TableName = "GatheringVouch";
                                    dsV.Tables[3].TableName = "GatheringVouchDetail";
                                }
                                if (dsV.Tables.Count >= 6)
                                {
                                    dsV.Tables[4].TableName = "GatheringVouchGiftToken";
                                    dsV.Tables[5].TableName = "GatheringVouchGiftTokenDetail";
                                }
                                if (dsV.Tables.Count >= 7)
                                {
                                    dsV.Tables[6].TableName = "PaymentWrite";
                                }
                            }
                          
                            if (objFormPay != null)
                            {
                                result = BusinessHelper.UpdateOweRelations(ITransaction, objFormPay.oweCustomer, dsV, OweRelationMode.Deposit, Convert.ToDecimal(objFormPay.TotalRealMoney));
                                //退出
                                if (!result)
                                {
                                    return result;
                                }
                            }
                        }
                    }
                }
            }
            #endregion

            #region 更新储值卡数据
            // Stored-value card operations run only under ReceiveMethod 2; otherwise the result so
            // far is returned.
            if (Tools.GetIntSysPara("ReceiveMethod") != 2)
            {
                return result;
            }
            if (objFormPay != null)
            {
                string messge = string.Empty;
                SavingCardOperator operate = new SavingCardOperator();
                // The operation type follows the flag set earlier: false creates an unsold retail
                // voucher and true creates a sold one. It uses the gathering IDs held on
                // objFormPay, not on the model, and discards the returned message.
                if (objFormPay.ObjSavingCardForm.Count > 0)
                {
                    if (!m_blnIsSaveData)
                    {
                        result = operate.ConsumeOperator(SavingCardOperator.OperateType.CREATE_UNSOLD_RETAILVOUCH, objFormPay.ObjSavingCardForm, objFormPay.GatheringVouchID, objFormPay.GatheringDetailID, ref messge);
                    }
                    else
                    {
                        result = operate.ConsumeOperator(SavingCardOperator.OperateType.CREATE_SOLD_RETAILVOUCH, objFormPay.ObjSavingCardForm, objFormPay.GatheringVouchID, objFormPay.GatheringDetailID, ref messge);
                    }
                }
            }
            //退出
            if (!result)
            {
                return result;
            }
            #endregion
            return result;
        }
		#region VIP有效期按卡余额续期
        /// <summary>
        /// Changes only the in-memory DataSet, so the caller must persist it. It acts only when the
        /// state is exactly 1 and ReceiveMethod is not 2, which matches SetMDLSellBill's remap of 1
        /// to 2 under ReceiveMethod 2. Every RetailVouch row for this voucher with a presell state
        /// above 0 gets ftinSource set to 1, and a row whose fintPresellState is NULL counts as 0
        /// and is skipped.
        /// </summary>
        private bool UpdateRetailVouchForPresell(DataSet ds, MDLSellBill objMDLSellBill, ref bool IsSubsequent)
        {
            bool Result = true;

            int nReceiveMethod = Tools.GetIntSysPara("ReceiveMethod");

            if (objMDLSellBill.PresellBillState != 1)
            {
                return Result;
            }

            if (nReceiveMethod == 2)
            {
                return Result;
            }

            StringBuilder nBuilder = new StringBuilder();

            try
            {
                // This is a DataTable filter expression, not SQL sent to the server; it uses the
                // same doubled-quote escaping and supports IsNull.
                string sqlFilter = string.Format("fchrRetailVouchID='{0}' And IsNull(fintPresellState,0)>0",EscapeSqlValue(objMDLSellBill.fchrRetailVouchID));
                DataRow[] rows = ds.Tables["RetailVouch"].Select(sqlFilter);
                // Select returns an empty array when nothing matches, so the loop then does
                // nothing and the result stays true.
                if (rows != null)
                {
                    foreach (DataRow row in rows)
                    {
                        row["ftinSource"] = 1; //非发货情况下，则直接认为预订发货成功，以控制VIP有效期材料余额续期
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception, such as a missing RetailVouch table or ftinSource column, gives
                // false, sets IsSubsequent to true and logs the message, plus the error number
                // when the exception is a SqlException.
                Result = false;
                IsSubsequent = true;
                string sMsg = ex.Message;
                if (ex is System.Data.SqlClient.SqlException)
                {
                    int nErrCode = (ex as System.Data.SqlClient.SqlException).ErrorCode;
                    sMsg += ("\n" + "错误号码：" + nErrCode);
                }
                Logger.WriteLine(sMsg);
            }

            return Result;
        }
		#endregion

        /// <summary>
        /// 转义SQL字符串中的单引号
        /// </summary>
        private static string EscapeSqlValue(string value)
        {
            // Doubles every single quote so the value can sit inside a quoted literal, for example
            // O'Brien becomes O''Brien, and returns null for null. It is used both for SQL text
            // and for the DataTable filter above.
            return value == null ? null : value.Replace("'", "''");
        }
        #endregion
    }
}
