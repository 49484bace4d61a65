/*
 * Validates a receipt's detail rows against their attached stored card, gift token and serial
 * numbers, then saves the voucher inside one SQL transaction. When the receive/send type treats
 * gift tokens as sales, the gift token and stored card data are saved in the same transaction, and
 * online serial-number steps run before the commit. If any step fails, the transaction is rolled
 * back and the online serial changes are undone. ExecuteParameterizedDataTable serves the lookups
 * on its own short-lived connections, outside the transaction. SyncSerialNoData runs before the
 * main save and copies stored card numbers into the serial table for detail rows that are both
 * stored-card and serial-controlled.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using System.Xml.Serialization;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business;
using UFIDA.Retail.Report;
using UFIDA.Retail.DataExchange.Front;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.BarcodeInput;
using ExDateTimeControl = UFIDA.Retail.Components.ExDatePicker;




namespace UFIDA.Retail.InputData
{
    public partial class ExteriorFunctionForReceipt
    {
        #region 保存。
        /// <summary>
        /// 保存前，先检查数据录入是否合法，检查完后，调用原函数保存。
        /// 由于检查过程中会处理连接，会打开数据库连接，所以此方法在当前事务开启前调用。
        /// </summary>
        /// <param name="sender">呼叫者。</param>
        /// <param name="args">自定义参数。</param>
        /// <returns>是否保存正确。</returns>
        public bool SaveReceipt(object sender, ExternalMethodCallArgs args)
        {
            // Holds the first validation or save error; later steps also read it to decide whether
            // to continue, and it is shown or logged at the end.
            string errMsg = string.Empty;

            if (!string.IsNullOrEmpty(errMsg))
            {
                RetailMessageBox.ShowError(errMsg);
                return false;
            }


            // handleEvent supplies the source form used for control lookups, and performs the main
            // save, printing and clearing.
            HandleEvent handleEvent = args.HandleEvent;
            Control c = sender as Control;

            // Controls are looked up by name on the source form; refType supplies the receive/send
            // type whose flag decides the whole save path.
            RefControl refType = HandleEvent.FindControl("fchrRSTypeID", handleEvent.SourceForm) as RefControl; //收发类别参照控件
            ExUltraGrid grid = HandleEventHelper.FindControl("NAME382", handleEvent.SourceForm) as ExUltraGrid;
            ExDateTimeControl dt = HandleEvent.FindControl("fdtmDate", handleEvent.SourceForm) as ExDateTimeControl;
            Control vipCardType = HandleEvent.FindControl("fchrVIPCardClassID", args.HandleEvent.SourceForm);
            // The grid's DataSource must be a DataSet; detail rows and the three attached number
            // tables come from it, and any number table may be absent, which the checks below
            // treat as missing numbers.
            DataSet ds = (DataSet)grid.DataSource;
            DataTable detailTable = ds.Tables["DTDetail"];
            DataTable dtGiftToKenNO = ds.Tables["DTGiftToKenNO"];
            DataTable dtSavingCardNO = ds.Tables["DTSavingCardNO"];
            DataTable dtSerialNo = ds.Tables["DTSerialNo"];
            string serialNoDetailIDs = string.Empty; //序列号用到的明细ID集
            string strGiftToken = string.Empty;
            string strStoreCard = string.Empty;
            string vouchID = string.Empty;
            string vouchCode = string.Empty;
            // isNeedHandleGT selects between the gift token/stored card path and a plain voucher
            // save followed by an immediate commit.
            bool isNeedHandleGT = false;
            bool needPrint = false;

            // A null RefID is sent as an empty string; if no type row is found, isNeedHandleGT
            // stays false.
            string sql = "select fbitGiftTokenAsSale from ReceiveSendType where fchrRSTypeID=@RSTypeID";
            DataTable dtFlag = ExecuteParameterizedDataTable(sql, new SqlParameter("@RSTypeID", (object)refType.RefID ?? string.Empty));
            if (dtFlag != null && dtFlag.Rows.Count > 0)
            {
                isNeedHandleGT = Tools.GetBoolColumnValue(dtFlag.Rows[0]["fbitGiftTokenAsSale"]);
            }

            DataSet dsTemp = new DataSet();

            // The SaveEdit attribute on the config node marks editing an existing voucher; without
            // it the save is treated as new.
            bool isOnLineEdit = false;
            XmlElement node = (XmlElement)args.ConfigNode;
            if (node.HasAttribute("SaveEdit"))
            {
                isOnLineEdit = Tools.GetBoolAttribute(node, "SaveEdit");
            }

            //对明细数据进行录入检查
            for (int i = 0; i < detailTable.Rows.Count; i++)
            {
                // Deleted and detached rows are skipped because reading the current values of a
                // deleted row throws.
                if (detailTable.Rows[i].RowState != DataRowState.Deleted && detailTable.Rows[i].RowState != DataRowState.Detached)
                {
                    HandleEvent handleEventTemp = new HandleEvent();
                    DataRow dr = detailTable.Rows[i];
                    //判断
                    bool isserialno = Tools.GetBoolColumnValue(dr["fbitserialno"]);
                    bool isStoredCard = Tools.GetBoolColumnValue(dr["fbitIsStoredCard"]); //判断是否储值卡
                    bool isGiftToKen = Tools.GetBoolColumnValue(dr["fbitIsGiftToken"]); //判断是否礼券
                    // fintBackRule is read through GetBoolColumnValue, so only its true/false
                    // reading takes part in the gift token case below.
                    bool FintBackRule = Tools.GetBoolColumnValue(dr["fintBackRule"]);//判断退货规则
                    // The quantity must equal the count of attached numbers exactly, e.g. quantity
                    // 3 needs 3 number rows; a fractional quantity such as 2.5 can never match a
                    // row count.
                    double quantity = Tools.GetDblColumnValue(dr["flotQuantity"]);//数量

                    //判断是否需挂接礼券
                    if (isNeedHandleGT)
                    {
                        if (isStoredCard)//储值卡情况
                        {
                            // Each break stops the loop at the first failing row, and errMsg
                            // reports it with a 1-based row number.
                            if (dtSavingCardNO == null)
                            {
                                errMsg = string.Format("第【{0}】行数据没有输入储值卡号！", i + 1);
                                break;
                            }
                            // Attached numbers are matched to the detail row by
                            // fchrReceiptDetailID equal to the row's fchrInOutVouchDetailID, using
                            // a DataTable.Select filter.
                            DataRow[] drSCNoInfo = dtSavingCardNO.Select(string.Format("fchrReceiptDetailID='{0}'", dr["fchrInOutVouchDetailID"]));
                            if (drSCNoInfo == null || drSCNoInfo.Length == 0)
                            {
                                errMsg = string.Format("第【{0}】行数据没有输入储值卡号！", i + 1);
                                break;
                            }
                            if (drSCNoInfo.Length != quantity)
                            {
                                errMsg = string.Format("第【{0}】行输入的数量与储值卡号数量不一致！\n\n输入的数量为：{1},储值卡号数量为：{2}", i + 1, quantity.ToString(), drSCNoInfo.Length.ToString());
                                break;
                            }
                            //使用储值卡必须要联机
                            if (!BusinessHelper.IsConnecttion())
                            {
                                RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                                return false;
                            }
                        }
                        else if (isGiftToKen && !isserialno && FintBackRule != false) //礼券
                        {
                            if (dtGiftToKenNO == null)
                            {
                                errMsg = string.Format("第【{0}】行数据没有输入礼券号！", i + 1);
                                break;
                            }
                            DataRow[] drGTInfo = dtGiftToKenNO.Select(string.Format("fchrReceiptDetailID='{0}'", dr["fchrInOutVouchDetailID"]));
                            if (drGTInfo == null || drGTInfo.Length == 0)
                            {
                                errMsg = string.Format("第【{0}】行数据没有输入礼券号！", i + 1);
                                break;
                            }
                            if (drGTInfo.Length != quantity)
                            {
                                errMsg = string.Format("第【{0}】行输入的数量与礼券号数量不一致！\n\n输入的数量为：{1},礼券号数量为：{2}", i + 1, quantity.ToString(), drGTInfo.Length.ToString());
                                break;
                            }
                            //使用礼券必须要联机
                            if (!BusinessHelper.IsConnecttion())
                            {
                                RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                                return false;
                            }
                        }
                        else if (isGiftToKen)//序列号
                        {
                            //使用序列号必须要联机
                            if (isserialno)
                            {
                                if (dtSerialNo == null)
                                {
                                    errMsg = string.Format("第【{0}】行数据没有输入序列号！", i + 1);
                                    break;
                                }
                                DataRow[] drSNInfo = dtSerialNo.Select(string.Format("fchrReceiptDetailID='{0}'", dr["fchrInOutVouchDetailID"]));
                                if (drSNInfo == null || drSNInfo.Length == 0)
                                {
                                    errMsg = string.Format("第【{0}】行数据没有输入序列号！", i + 1);
                                    break;
                                }
                                if (drSNInfo.Length != quantity)
                                {
                                    errMsg = string.Format("第【{0}】行输入的数量与序列号数量不一致！\n\n输入的数量为：{1},序列号数量为：{2}", i + 1, quantity.ToString(), drSNInfo.Length.ToString());
                                    break;
                                }
                                if (!BusinessHelper.IsConnecttion())
                                {
                                    RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                                    return false;
                                }
                            }

                        }
                    }
                    else
                    {
                        // Without the gift-as-sale flag, only serial-controlled rows are checked,
                        // and no server connection is required.
                        if (isserialno)
                        {
                            if (dtSerialNo == null)
                            {
                                errMsg = string.Format("第【{0}】行数据没有输入序列号！", i + 1);
                                break;
                            }
                            DataRow[] drSNInfo = dtSerialNo.Select(string.Format("fchrReceiptDetailID='{0}'", dr["fchrInOutVouchDetailID"]));
                            if (drSNInfo == null || drSNInfo.Length == 0)
                            {
                                errMsg = string.Format("第【{0}】行数据没有输入序列号！", i + 1);
                                break;
                            }
                            if (drSNInfo.Length != quantity)
                            {
                                errMsg = string.Format("第【{0}】行输入的数量与序列号数量不一致！\n\n输入的数量为：{1},序列号数量为：{2}", i + 1, quantity.ToString(), drSNInfo.Length.ToString());
                                break;
                            }
                        }
                    }
                }
            }

            // Any validation error stops the save before a connection or transaction is opened.
            if (!string.IsNullOrEmpty(errMsg))
            {
                RetailMessageBox.ShowWarning(errMsg);
                return false;
            }

            //2.开启事务,在这里对明细对象需要保存礼券、储值卡作相应调整
            SqlConnection conn = new SqlConnection(SysPara.ConnectionString);
            if (conn.State != ConnectionState.Open)
                SqlAccess.Open(conn);

            // The transaction is shared by the main save, the gift token and stored card saves,
            // and the failed-record delete, and is committed or rolled back once.
            IDbTransaction trans = SqlAccess.BeginTransaction(conn);

            try
            {
                //序列号应该放在保存单据之前，不然有一定的概率，储值卡先保存了，而序列设置失败
                DataRow[] filterdr = detailTable.Select("fbitIsStoredCard=1 AND fbitSerialNo=1"); //储值卡物品，而且是序列号来控制
                string strDetailIDs = ""; //此控件用来获取储值卡的明细，用以清除DTSerialNo中不是储值卡的
                if (filterdr.Length > 0)
                {
                    foreach (DataRow dr in filterdr)
                    {
                        // Builds a quoted, comma-separated list, e.g. IDs A and B give 'A','B',
                        // for the IN filter in SyncSerialNoData.
                        if (strDetailIDs.Length == 0)
                        {
                            strDetailIDs = "'" + Tools.GetStringColumnValue(dr["fchrInOutVouchDetailID"]) + "'";
                        }
                        else
                        {
                            strDetailIDs = strDetailIDs + ",'" + Tools.GetStringColumnValue(dr["fchrInOutVouchDetailID"]) + "'";
                        }
                    }
                    // Runs before the main save so that the serial table saved with the voucher
                    // already holds the card numbers.
                    SyncSerialNoData(ds, strDetailIDs);
                }


                //3.根据相关条件，删除或更新退货单所对应的销售单的储值卡相关数据
                if (isOnLineEdit)
                {
                    //获取当前的窗体
                    Control c1 = sender as Control;
                    Form EditForm = c1.FindForm();

                    //获取退货单相关的信息
                    ExLabel lbVouchID = HandleEvent.FindControl("fchrInOutVouchID", EditForm) as ExLabel;
                    ExLabel lbVouchCode = HandleEvent.FindControl("fchrCode", EditForm) as ExLabel;

                    // The UNION ALL combines serial rows (fbitSN 1) with gift token rows (fbitSN
                    // 0); fchrGTNO is aliased to fchrSN so both halves share one column set.
                    string strSql = @"SELECT dbo.Item.fchrItemID, fchrSN, 'unsaled' AS fchrType,1 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, @VouchCode as fchrReceiptNO ,fchrReceiptID
                                                        FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                        INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                        INNER JOIN dbo.InOutSerialNO WITH(NOLOCK) ON dbo.InOutSerialNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                        WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = @VouchID
                                                        union all
                                                        SELECT dbo.Item.fchrItemID, fchrGTNO as fchrSN, 'unsaled' AS fchrType,0 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, @VouchCode as fchrReceiptNO ,fchrReceiptID
                                                        FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                        INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                        INNER JOIN dbo.ReceiptGiftTokenNO WITH(NOLOCK) ON dbo.ReceiptGiftTokenNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                        WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = @VouchID";

                    // This query runs on its own connection, outside the transaction, before the
                    // main save writes anything.
                    DataTable dtPointSN = ExecuteParameterizedDataTable(strSql,
                        new SqlParameter("@VouchID", (object)lbVouchID.ControlValue ?? string.Empty),
                        new SqlParameter("@VouchCode", (object)lbVouchCode.ControlValue ?? string.Empty));
                    SysPara.AddSysPara("VIPPointSN", dtPointSN);

                }
                //4.处理内卖保存的情况，应该加在礼券、储值卡保存前。之前没有加入事务进行处理
                vouchID = handleEvent.SaveMainWithTransaction((XmlElement)args.ConfigNode, c, trans);//保存仓存单据

                if (string.IsNullOrEmpty(vouchID))
                {
                    return false;
                }

                // The voucher ID and code are read from the Value attributes of the
                // Data/fchrInOutVouchID and Data/fchrCode nodes; a missing node throws, and the
                // catch below rolls back.
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(vouchID);
                vouchID = doc.SelectSingleNode("Data/fchrInOutVouchID").Attributes["Value"].Value;
                vouchCode = doc.SelectSingleNode("Data/fchrCode").Attributes["Value"].Value;

                //如果不处理储值卡、礼券
                if (isNeedHandleGT == false)
                {
                    trans.Commit();
                    RetailMessageBox.ShowInformation("单据保存成功！\n\n单据号:" + vouchCode);
                    //打印
                    try
                    {
                        // A missing or non-boolean NeedPrint attribute throws here and is treated
                        // as no printing.
                        needPrint = Convert.ToBoolean(args.ConfigNode.Attributes["NeedPrint"].Value);
                    }
                    catch
                    {
                        needPrint = false;
                    }

                    if (needPrint)
                    {
                        handleEvent.Print(node, c);
                        handleEvent.ClearClick(node, c);
                    }
                    handleEvent.ClearClick(node, c);
                    return true;
                }

                //5.处理相应的储值卡、礼券相关数据
                bool isRollBackSN = true;

                // Reads the store's department and warehouse from the first storedefine row; for
                // department D1 and warehouse W1 the fragment becomes
                // ",fchrDepartmentID='D1',fchrWarehouseID='W1'".
                string getDefaultDepartment = string.Format(@"SELECT fchrDepartmentID ,fchrWarehouseID FROM storedefine");
                DataTable dtDepartment = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, getDefaultDepartment);
                string strDepartment = string.Empty;
                string strWarehouse = string.Empty;
                if (dtDepartment != null && dtDepartment.Rows.Count > 0)
                {
                    strDepartment = dtDepartment.Rows[0]["fchrDepartmentID"].ToString();
                    strWarehouse = dtDepartment.Rows[0]["fchrWarehouseID"].ToString();
                }
                string strDeparmentAndWarehouse = string.Empty;
                if (!string.IsNullOrEmpty(strDepartment))
                {
                    strDeparmentAndWarehouse += string.Format(",fchrDepartmentID='{0}'", strDepartment);
                }
                if (!string.IsNullOrEmpty(strWarehouse))
                {
                    strDeparmentAndWarehouse += string.Format(",fchrWarehouseID='{0}'", strWarehouse);
                }

                //序列号的

                string strSql1 = string.Empty;
                // The three results start true, so a step that is not run counts as a success in
                // the commit test below.
                bool result2 = true;
                bool result3 = true;
                bool result4 = true;

                //gift or stored card
                bool serialNoValid = false;
                bool isValidGT = false;
                bool isValidSC = false;

                DataTable dtSerialDetail = null;




                if (isNeedHandleGT)
                {
                    string strSerialOrGTIDs = string.Empty;
                    dtSerialDetail = new DataTable();

                    // New voucher: gift tokens are saved first, then the saved tokens are read
                    // back as 'saled' rows for the online serial step.
                    if (!isOnLineEdit)//新增
                    {
                        //先进行礼券处理
                        result2 = SaveGiftToKenInfo(trans, ds, vouchID, ref errMsg);
                        isValidGT = result2;


                        //获取礼券对应的明细，处理序列号
                        strSerialOrGTIDs = @"  SELECT dbo.Item.fchrItemID, fchrGTNO as fchrSN, '0' AS flotRate,'saled' AS fchrType,0 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, @VouchCode as fchrReceiptNO
                                                        FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                        INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                        INNER JOIN dbo.ReceiptGiftTokenNO WITH(NOLOCK) ON dbo.ReceiptGiftTokenNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                        WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = @VouchID";

                        dtSerialDetail = ExecuteParameterizedDataTable(strSerialOrGTIDs,
                            new SqlParameter("@VouchID", vouchID),
                            new SqlParameter("@VouchCode", vouchCode));

                        int index = 0;
                        // AddSerialNo reports through result3, serialNoValid and errMsg.
                        result3 = AddSerialNo(dtSerialDetail, ref serialNoValid, ref errMsg, ref index);

                        // The stored card steps run only if errMsg is still empty, whatever
                        // result3 is.
                        if (errMsg == "")//若发生错误，则直接中断循环
                        {
                            bool isValidSCTemp = true;

                            //增加储值卡事务处理
                            //储值卡，本张单据的只能使用一次
                            result4 = SaveStoredCardInfo(trans, ds, vouchID, ref errMsg);
                            if (result4)
                            {
                                result4 = CheckAndSaveSavingCardInfo(ds, isValidSCTemp, ref isValidSC, ref errMsg); ;
                                isValidSC = result4;
                            }
                        }
                    }
                    else //编辑
                    {
                        //先进行礼券处理
                        result2 = EditGiftToKenInfo(trans, ds, vouchID, vouchCode, ref errMsg);
                        isValidGT = result2;

                        //获取礼券对应的明细，处理序列号

                        strSerialOrGTIDs = @"SELECT dbo.Item.fchrItemID, fchrSN, 'saled' AS fchrType,1 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, @VouchCode as fchrReceiptNO ,fchrReceiptID
                                                        FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                        INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                        INNER JOIN dbo.InOutSerialNO WITH(NOLOCK) ON dbo.InOutSerialNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                        WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = @VouchID
                                                        union all
                                                        SELECT dbo.Item.fchrItemID, fchrGTNO as fchrSN, 'saled' AS fchrType,0 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, @VouchCode as fchrReceiptNO ,fchrReceiptID
                                                        FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                        INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                        INNER JOIN dbo.ReceiptGiftTokenNO WITH(NOLOCK) ON dbo.ReceiptGiftTokenNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                        WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = @VouchID";

                        dtSerialDetail = ExecuteParameterizedDataTable(strSerialOrGTIDs,
                            new SqlParameter("@VouchID", vouchID),
                            new SqlParameter("@VouchCode", vouchCode));

                        if (isValidGT)
                        {
                            result3 = EditSerialNo(dtSerialDetail, ref errMsg);
                        }

                        //在编辑时，如果报错，直接中断循环

                        if (errMsg == "")
                        {
                            bool isValidSCTemp = true;

                            //增加储值卡事务处理
                            //储值卡，本张单据的只能使用一次
                            result4 = EditStoredCardInfo(trans, ds, vouchID, ref errMsg);
                            if (result4)
                            {
                                result4 = EditSavingCardInfo(ds, isValidSCTemp, ref isValidSC, ref errMsg);
                                isValidSC = result4;
                            }
                        }
                    }
                }

                // The commit requires every result to be true; any false result leads to the
                // rollback branch.
                if (result3 && result4 != false && result2 != false)
                {
                    if (isValidSC)//增加储值卡事务处理
                    {
                        string failedLog_mainID = "";
                        // The failed-record key is the voucher ID when strStoreCard is empty, and
                        // strStoreCard otherwise.
                        if (string.IsNullOrEmpty(strStoreCard))
                        {
                            failedLog_mainID = vouchID;
                        }
                        else
                        {
                            failedLog_mainID = strStoreCard;
                        }

                        string strSql_DeleteFailedLog = "";

                        strSql_DeleteFailedLog = "DELETE FROM OnLineFailedRecord WHERE fchrMainID = @MainID";
                        // The delete runs inside the transaction, so it is undone if the commit is
                        // not reached.
                        IDbCommand deleteCommand = trans.Connection.CreateCommand();
                        deleteCommand.Transaction = trans;
                        deleteCommand.CommandType = CommandType.Text;
                        deleteCommand.CommandText = strSql_DeleteFailedLog;
                        IDbDataParameter mainIDParameter = deleteCommand.CreateParameter();
                        mainIDParameter.ParameterName = "@MainID";
                        mainIDParameter.Value = failedLog_mainID;
                        deleteCommand.Parameters.Add(mainIDParameter);
                        deleteCommand.ExecuteNonQuery();
                    }

                    trans.Commit();

                    //提坐在事务提交之前，是有造成保存卡敲卡死的可能性
                    if (ds.Tables.Contains("DTSavingCardNO"))
                    {
                        ds.Tables.Remove("DTSavingCardNO");
                    }
                    if (ds.Tables.Contains("DTGiftToKenNO"))
                    {
                        ds.Tables.Remove("DTGiftToKenNO");
                    }
                    // errMsg can still hold text when every result is true; in that case it is
                    // only logged.
                    if (!string.IsNullOrEmpty(errMsg))
                    {
                        Logger.WriteLine(errMsg);
                    }
                }
                else
                {
                    //回滚
                    bool resultCancel = false;
                    string strMsg = "";
                    DataTable dtCancelSaled = new DataTable();
                    DataTable dtCancelUnsaled = new DataTable();
                    DataTable dtCancelResult = new DataTable();
                    if (isRollBackSN)
                    {
                        dtCancelSaled = RollbackSN(vouchID, vouchCode, isValidGT, "saled", ref strMsg);
                    }

                    trans.Rollback();

                    if (isRollBackSN)
                    {
                        dtCancelUnsaled = RollbackSN(vouchID, vouchCode, isValidGT, "unsaled", ref strMsg);
                    }

                    // If either pass returns null, the failure is only logged and no online cancel
                    // is attempted.
                    if (dtCancelSaled == null || dtCancelUnsaled == null)
                    {
                        Logger.WriteLine("在线回滚礼券号码出错：" + strMsg);
                    }
                    else
                    {
                        //以详细ID、序列号或礼券号为主键，将销售与退货的回滚信息合并
                        dtCancelResult = MergeDataTable(dtCancelSaled, dtCancelUnsaled, "fchrReceiptDetailID", "fchrSN");

                        if (dtCancelResult != null && dtCancelResult.Rows.Count > 0)
                        {
                            // A failed online cancel is only logged; the user still sees the save
                            // failure below.
                            resultCancel = CancelSerialNo(dtCancelResult, ref strMsg);
                            if (!resultCancel && !string.IsNullOrEmpty(strMsg))
                            {
                                Logger.WriteLine("在线回滚礼券号码出错：" + strMsg);
                            }
                        }
                    }
                    if (!string.IsNullOrEmpty(errMsg))
                    {
                        Logger.WriteLine(errMsg);
                    }
                    // The warning includes errMsg, which may be empty if a step returned false
                    // without setting it.
                    RetailMessageBox.ShowWarning("保存失败！失败原因：" + errMsg);

                    return false;
                }

            }
            catch (Exception ex)
            {
                // Any exception rolls back the transaction and is logged, and the user gets no
                // message here.
                trans.Rollback();
                Logger.WriteLine(ex.ToString());
                return false;
            }
            finally
            {
                // Runs on every exit from the try block, including the early returns, so the
                // transaction's connection is always closed when open.
                if (conn.State == ConnectionState.Open)
                    SqlAccess.Close(conn);

            }

            // Reached only after the gift token/stored card path has committed.
            RetailMessageBox.ShowInformation("单据保存成功！\n\n单据号:" + vouchCode);
            //打印
            try
            {
                needPrint = Convert.ToBoolean(args.ConfigNode.Attributes["NeedPrint"].Value);
            }
            catch
            {
                needPrint = false;
            }

            if (needPrint)
            {
                handleEvent.Print(node, c);
                handleEvent.ClearClick(node, c);
            }

            handleEvent.ClearClick(node, c);
            return true;
        }

        /// <summary>
        /// 执行带参数的查询，返回结果表
        /// </summary>
        /// <param name="sql">查询语句</param>
        /// <param name="parameters">查询参数</param>
        /// <returns>结果表</returns>
        private static DataTable ExecuteParameterizedDataTable(string sql, params SqlParameter[] parameters)
        {
            // Each call uses a new connection disposed by the using block; SqlDataAdapter.Fill
            // opens and closes it, so these queries never join the save transaction.
            DataTable table = new DataTable();
            using (SqlConnection connection = new SqlConnection(SysPara.ConnectionString))
            using (SqlCommand command = new SqlCommand(sql, connection))
            {
                // A SqlParameter can belong to only one command, which is why callers build new
                // parameters for each call.
                command.Parameters.AddRange(parameters);
                using (SqlDataAdapter adapter = new SqlDataAdapter(command))
                {
                    adapter.Fill(table);
                }
            }
            return table;
        }

        /// <summary>
        /// 同步代售卡的数据, 单据类的数据对象中代售卡的数据只能放在序列号表中
        /// </summary>
        /// <param name="ds"></param>
        /// <param name="strDetailIDs"></param>
        public void SyncSerialNoData(DataSet ds, string strDetailIDs)
        {
            // Without stored card numbers there is nothing to copy.
            if (ds.Tables[ApplicationConstraints.SavingCardNOTableName] == null || ds.Tables[ApplicationConstraints.SavingCardNOTableName].Rows.Count <= 0)
            {
                return;
            }
            // Existing serial rows for these detail IDs are removed first, so the card numbers
            // replace them instead of being added twice.
            if (ds.Tables[ApplicationConstraints.SerialNoTableName] != null && ds.Tables[ApplicationConstraints.SerialNoTableName].Rows.Count > 0)
            {
                DataTable dtSerail = ds.Tables[ApplicationConstraints.SerialNoTableName];
                // The ID is converted to a string so it can be compared with the quoted IN list;
                // callers pass a non-empty list.
                DataRow[] rows = dtSerail.Select("Convert(fchrReceiptDetailID, 'System.String') IN (" + strDetailIDs + ")");
                int count = 0;
                count = rows.Length;
                if (count > 0)
                {
                    for (int i = 0; i < count; i++)
                    {
                        // Delete removes rows that were newly added and marks other rows as
                        // Deleted, so they are deleted from the database when saved.
                        rows[i].Delete();
                    }
                }
            }
            // Each matching card row becomes one serial row, with the card number fchrSCNO stored
            // as fchrSN.
            DataRow[] thisRows = ds.Tables[ApplicationConstraints.SavingCardNOTableName].Select("Convert(fchrReceiptDetailID, 'System.String') IN (" + strDetailIDs + ")");
            foreach (DataRow thisRow in thisRows)
            {
                DataTable dtSerail;
                // The serial table is created with four columns on the first pass when it is
                // absent; after it is added, later iterations reuse it.
                if (ds.Tables[ApplicationConstraints.SerialNoTableName] == null)
                {
                    dtSerail = new DataTable(ApplicationConstraints.SerialNoTableName);
                    dtSerail.Columns.Add(new DataColumn("fchrID", typeof(Guid)));
                    dtSerail.Columns.Add(new DataColumn("fchrReceiptID", typeof(Guid)));
                    dtSerail.Columns.Add(new DataColumn("fchrReceiptDetailID", typeof(Guid)));
                    dtSerail.Columns.Add(new DataColumn("fchrSN", typeof(string)));
                    ds.Tables.Add(dtSerail);
                }
                else
                {
                    dtSerail = ds.Tables[ApplicationConstraints.SerialNoTableName];
                }
                DataRow row = dtSerail.NewRow();
                row["fchrID"] = thisRow["fchrID"];
                row["fchrReceiptID"] = thisRow["fchrReceiptID"];
                row["fchrReceiptDetailID"] = thisRow["fchrReceiptDetailID"];
                row["fchrSN"] = thisRow["fchrSCNO"];
                dtSerail.Rows.Add(row);
            }
        }
        #endregion
    }



  
}
