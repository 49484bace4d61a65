/*
 * Turns a scanned barcode into an item row and appends it to the detail grid. There are two
 * lookups. StandardBarCode runs a template-driven Parser and then checks the stop-use flag, free
 * items, batch and validity date. ArchivesBarCode queries the Item table by barcode, item code or
 * add code. Both return integer codes: 100 means the item is usable, and any other value marks the
 * first failed check, with errInfo set. BindGrid then copies matching columns into a new detail
 * row, derives price, quantity, money, position, stock and free-item XML, links serial-number
 * rows, and selects the new row.
 */
using System;
using System.Collections;
using System.Data;
using System.Text;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Check;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using System.Windows.Forms;
using UFIDA.Retail.Barcode;
using UFIDA.Retail.Components;
using System.Xml;

namespace UFIDA.Retail.BarcodeInput
{
    /// <summary>
    /// 条码录入基类,其它视图条码录入应该继承于此类，
    /// </summary>
    public class BarcodeInputBase
    {
        /// <summary>
        /// Set only by the argument constructor. BindGrid reads the main form's DetailPrimaryKey
        /// through it, so it is null when the parameterless constructor is used.
        /// </summary>
        protected HandleEvent handleEvent;
        /// <summary>
        /// Its DataSource must be a DataSet that contains the detail table, because BindGrid casts
        /// it and adds rows there.
        /// </summary>
        protected ExUltraGrid dataGrid;

        /// <summary>
        /// Backing field for MethodArgs. GetPositionID and GetPositionName read the vouchType
        /// attribute from its ConfigNode.
        /// </summary>
        private ExternalMethodCallArgs objExternalMethodCall;
        public ExternalMethodCallArgs MethodArgs
        {
            get { return objExternalMethodCall; }
            set
            {
                objExternalMethodCall = value;
            }
        }

        /// <summary>
        /// 标准条码解析模版
        /// </summary>
        protected string templateFilePath = string.Empty;
        /// <summary>
        /// 自由项名称列表
        /// </summary>
        protected ArrayList freeFieldList = new ArrayList();

        /// <summary>
        /// 自由项名称列表
        /// </summary>
        protected Hashtable freeFieldName = new Hashtable();

        /// <summary>
        /// 构造函数
        /// </summary>
        public BarcodeInputBase()
        {
            // The same template file drives the Parser in StandardBarCode and the column renaming
            // in MatchColumn.
            templateFilePath = SysPara.GetSysPara("DataPath") + "\\xml\\Refer\\Ref_ScanBarCodeInOutItem.xml";
            // Queries the database during construction, so creating any instance needs a working
            // connection.
            SetFreeNameOrField();
        }


        /// <summary>
        /// 构造函数
        /// </summary>
        /// <param name="args"></param>
        public BarcodeInputBase(ExternalMethodCallArgs args)
        {
            MethodArgs = args;
            handleEvent = args.HandleEvent;
            // The grid is fetched once here. BindGrid always writes to this captured grid.
            dataGrid = args.HandleEvent.GetDataGrid();
            templateFilePath = SysPara.GetSysPara("DataPath") + "\\xml\\Refer\\Ref_ScanBarCodeInOutItem.xml";
            SetFreeNameOrField();
        }

        /// <summary>
        /// 通过模版标签适配出表头表体字段名
        /// </summary>
        /// <param name="filePath"></param>
        /// <param name="fchrItemTable"></param>
        protected DataTable MatchColumn(string filePath, DataTable fchrItemTable)
        {
            XmlDocument xmlDoc = new XmlDocument();
            // With no resolver, external DTDs and entities referenced by the template are not
            // fetched while it loads.
            xmlDoc.XmlResolver = null;
            xmlDoc.Load(filePath);
            // Each Col element pairs AssignValue, an existing column name, with Caption, its new
            // name.
            XmlNodeList ndlst = xmlDoc.GetElementsByTagName("Col");
            foreach (XmlNode nd in ndlst)
            {
                // Renames columns in place, so the returned table is the same instance that was
                // passed in. For example, a Col with AssignValue "a" and Caption "b" renames
                // column "a" to "b". An AssignValue that names no column makes the indexer return
                // null and the assignment throws.
                fchrItemTable.Columns[nd.Attributes["AssignValue"].Value].ColumnName = nd.Attributes["Caption"].Value;
            }
            return fchrItemTable;

        }

        #region 已经检验完的数据这里直接绑定

        /// <summary>
        /// 绑定数据表数据到grid表格
        /// </summary>
        /// <param name="dsItems">商品数据</param>
        /// <param name="barCode">条码</param>
        /// <param name="dblNumber">数量</param>
        /// <param name="errInfo">错误信息</param>
        public virtual bool BindGrid(DataSet dsItems, string barCode, double dblNumber, ref string errInfo)
        {
            try
            {
                // Only the first row of the item table is used. An empty table throws on Rows[0],
                // and the catch below rethrows it.
                DataTable itemTable = dsItems.Tables[0];
                DataTable gridTable = (dataGrid.DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName];
                DataTable freeTable = null;

                // A second table carries the free-item values, such as fchrFree1..10, batch code
                // and production date.
                if (dsItems.Tables.Count > 1)
                {
                    freeTable = dsItems.Tables[1];
                }

                // The row stays detached until the very end, so an exception anywhere before that
                // adds nothing to the grid.
                DataRow dr = gridTable.NewRow();

                // Matches grid columns to item columns by name, ignoring case and surrounding
                // spaces. For example, grid "FCHRITEMID" takes the value of item "fchrItemID".
                for (int i = 0; i < gridTable.Columns.Count; i++)
                {
                    for (int j = 0; j < itemTable.Columns.Count; j++)
                    {

                        if (gridTable.Columns[gridTable.Columns[i].ColumnName].ToString().Trim().ToUpper() == itemTable.Columns[itemTable.Columns[j].ColumnName].ToString().Trim().ToUpper())
                        {
                            // Every match overwrites, so if several item columns match one grid
                            // column, the last one wins.
                            dr[i] = itemTable.Rows[0][j];
                        }
                    }
                }

                // This pass runs after the item pass, so a value from the free table replaces an
                // item value in the same column.
                if (freeTable != null)
                {
                    for (int i = 0; i < gridTable.Columns.Count; i++)
                    {
                        for (int j = 0; j < freeTable.Columns.Count; j++)
                        {

                            if (gridTable.Columns[gridTable.Columns[i].ColumnName].ToString().Trim().ToUpper() == freeTable.Columns[freeTable.Columns[j].ColumnName].ToString().Trim().ToUpper())
                            {
                                dr[i] = freeTable.Rows[0][j];
                            }
                        }
                    }
                }


                #region 给表格列赋值

                // Stays 0 when neither price column exists, which makes the money below 0.
                double flotQuotePrice = 0;
                // The price can arrive under the raw name or the renamed Chinese caption, and each
                // form is mirrored into the other grid column. When both exist, 零售价 wins because
                // it is read second.
                if (itemTable.Columns.Contains("flotQuotePrice"))
                {

                    if (dr.Table.Columns.Contains("零售价"))
                    {
                        dr["零售价"] = itemTable.Rows[0]["flotQuotePrice"];
                    }

                    flotQuotePrice = Tools.GetDblColumnValue(itemTable.Rows[0]["flotQuotePrice"]);
                }
                if (itemTable.Columns.Contains("零售价"))
                {

                    if (dr.Table.Columns.Contains("flotQuotePrice"))
                    {
                        dr["flotQuotePrice"] = itemTable.Rows[0]["零售价"];
                    }

                    flotQuotePrice = Tools.GetDblColumnValue(itemTable.Rows[0]["零售价"]);
                }

                if (dr.Table.Columns.Contains("flotQuantity"))
                {
                    // flotQuantity was already copied from the item; the archive query supplies 1.
                    // It is scaled by the scanned count, so 1 × 3 gives 3.
                    double flotQuantity = Tools.GetDblColumnValue(dr["flotQuantity"]) * dblNumber;
                    dr["flotQuantity"] = flotQuantity;
                }

                if (dr.Table.Columns.Contains("flotmoney"))
                {
                    // Money is quantity times price, for example 3 × 12.5 = 37.5.
                    dr["flotmoney"] = (Tools.GetDblColumnValue(dr["flotQuantity"]) * flotQuotePrice);
                }

                if (dr.Table.Columns.Contains("flotOutQuantity"))
                {
                    // A new line always starts with zero out-quantity, whatever the source row
                    // held.
                    dr["flotOutQuantity"] = 0.00;
                }

                if (dr.Table.Columns.Contains("flotQuantityOut"))
                {
                    dr["flotQuantityOut"] = 0.00;
                }

                if (itemTable.Columns.Contains("fchritemname") && dr.Table.Columns.Contains("条码名称"))
                {
                    dr["条码名称"] = itemTable.Rows[0]["fchritemname"];
                }

                if (dr.Table.Columns.Contains("条码"))
                {
                    // Stores the barcode as passed in. Unlike StandardBarCode, it is not trimmed
                    // here.
                    dr["条码"] = barCode;
                }

                // The position is looked up only when the free table does not already supply
                // fchrPosID. The lookup reads dr["fchrItemID"], so the row must have that column.
                if (freeTable == null || !freeTable.Columns.Contains("fchrPosID"))
                {

                    if (dr.Table.Columns.Contains("fchrPosID"))
                    {
                        string fchrPosID = GetPositionID(Tools.GetStringColumnValue(dr["fchrItemID"]));
                        if (string.IsNullOrEmpty(fchrPosID))
                        {
                            // An empty lookup result is stored as DBNull rather than an empty
                            // string.
                            dr["fchrPosID"] = DBNull.Value;
                        }
                        else
                        {
                            dr["fchrPosID"] = fchrPosID;
                        }
                    }

                    if (dr.Table.Columns.Contains("fchrPosName"))
                    {
                        string fchrPosName = GetPositionName(Tools.GetStringColumnValue(dr["fchrItemID"]));
                        dr["fchrPosName"] = fchrPosName;
                    }
                }
                if (dr.Table.Columns.Contains("flotStockQuantity"))
                {
                    // Stock and usable quantity are computed from the partly filled row, so this
                    // must run after the item ID and position are set.
                    dr["flotStockQuantity"] = BusinessHelper.GetStockQuantity(dr);
                }
                if (dr.Table.Columns.Contains("flotUseQuantity"))
                {
                    dr["flotUseQuantity"] = BusinessHelper.GetUseQuantity(dr);
                }
                // When both source columns exist, fbitFree from the item table overrides 启用自由项
                // because it is assigned second.
                if (dr.Table.Columns.Contains("fbitFree") && dr.Table.Columns.Contains("fchrItemID"))
                {
                    if (itemTable.Columns.Contains("启用自由项"))
                    {
                        dr["fbitFree"] = itemTable.Rows[0]["启用自由项"];
                    }
                    if (itemTable.Columns.Contains("fbitFree"))
                    {
                        dr["fbitFree"] = itemTable.Rows[0]["fbitFree"];
                    }
                    // Free-item XML is written only when a free table came back and the free flag
                    // is true.
                    if (freeTable != null && Tools.GetBoolColumnValue(dr["fbitFree"]) && dr.Table.Columns.Contains("FreeItemXML1"))
                    {
                        dr["FreeItemXML1"] = GetFreeXML(freeTable);
                    }
                }

                #endregion

                #region 序列号的处理
                // Only the first serial-number row is linked to this detail line.
                if (dsItems.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                {
                    DataSet origDs    = dataGrid.DataSource as DataSet;
                    // A fresh GUID in "D" format, hyphenated with 36 characters, ties the serial
                    // row to the detail row. It is written into the source serial row first.
                    string snReceiptDetailId = System.Guid.NewGuid().ToString("D");
                    DataRow drSN = dsItems.Tables[ApplicationConstraints.SerialNoTableName].Rows[0];
                    drSN[ApplicationConstraints.SNRECEIPTDETAILIDNAME] = snReceiptDetailId;

                    // If the grid DataSet already has a serial table, four fields are copied into
                    // a new row there. Otherwise the whole source serial table is copied in, GUID
                    // included.
                    if (origDs.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                    {
                        DataRow origSnRow = origDs.Tables[ApplicationConstraints.SerialNoTableName].NewRow();
                        origSnRow[ApplicationConstraints.SNIDNAME] = drSN[ApplicationConstraints.SNIDNAME];
                        origSnRow[ApplicationConstraints.SETIALNONAME] = drSN[ApplicationConstraints.SETIALNONAME];
                        origSnRow[ApplicationConstraints.SNRECEIPTIDNAME] = drSN[ApplicationConstraints.SNRECEIPTIDNAME];
                        origSnRow[ApplicationConstraints.SNRECEIPTDETAILIDNAME] = drSN[ApplicationConstraints.SNRECEIPTDETAILIDNAME];
                        origDs.Tables[ApplicationConstraints.SerialNoTableName].Rows.Add(origSnRow);
                    }
                    else
                    {
                        origDs.Tables.Add(dsItems.Tables[ApplicationConstraints.SerialNoTableName].Copy());
                    }
                    //找到当前视图对应的明细表,然后在数据行中加入 SNReceiptDetialID.
                    //注意:此处在后续视图中,如果明细表结构有更改(表头,表尾不能改动)
                    //则需要重写BindGrid方法
                    if (handleEvent.InitFormClass.MainForm.GetType().GetProperty("DetailPrimaryKey") != null)
                    {
                        // Reflection reads the main form's DetailPrimaryKey to find the detail key
                        // column. That column gets the same GUID, so the detail row and the serial
                        // row match.
                        object detailTableObj = handleEvent.InitFormClass.MainForm.GetType().InvokeMember("DetailPrimaryKey", System.Reflection.BindingFlags.GetProperty, null, this.handleEvent.InitFormClass.MainForm, null);

                        var primaryKey = detailTableObj as string;
                        if (gridTable.Columns.Contains(primaryKey))
                        {
                            dr[primaryKey] = snReceiptDetailId;
                        }
                    }
                }
                #endregion
                // The row is added only after every derived value is set, so the grid never shows
                // a half-filled line.
                gridTable.Rows.Add(dr);
                int index = 0;
                // The new row's table index is used to clear the old selection, select the row and
                // make it current.
                index = gridTable.Rows.IndexOf(dr);
                dataGrid.Refresh();
                dataGrid.UnSelectAll();
                dataGrid.Select(index);
                dataGrid.CurrentRowIndex = index;
                return true;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                // Logs the message and rethrows a plain Exception that carries only the message.
                // errInfo is never written by this method, so failures reach callers as
                // exceptions.
                throw new Exception(ex.Message);
            }
        }
        #endregion
        #region 解析和处理
        /// <summary>
        /// Wraps a single table for the DataSet overload. DataSet.Tables.Add throws if the table
        /// already belongs to another DataSet; the copy returned by GetArchivesBarCodeData has no
        /// owner, so it can be passed here.
        /// </summary>
        public bool BindGrid(DataTable itemTable, string barCode, double dblNumber, ref string errInfo)
        {
            DataSet ds = new DataSet();
            ds.Tables.Add(itemTable);
            return BindGrid(ds, barCode, dblNumber, ref errInfo);
        }
        /// <summary>
        /// 判断有效期是否为空
        /// </summary>
        /// <param name="dtFreeTable"></param>
        /// <returns></returns>
        public bool JudgeValidDayIsEmpty(DataTable dtFreeTable)
        {
            // A missing fchrproducedate column counts as empty too, so an empty table with no
            // columns returns true. If the column exists but there are no rows, Rows[0] throws.
            if (dtFreeTable.Columns.Contains("fdtmproducedate"))
            {
                if (string.IsNullOrEmpty(Tools.GetStringColumnValue(dtFreeTable.Rows[0]["fdtmproducedate"])))
                {
                    return true;
                }
            }
            else
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// 判断批次号是否为空
        /// </summary>
        /// <param name="dtFreeTable"></param>
        /// <returns></returns>
        public bool JudgeIsBatchEmpty(DataTable dtFreeTable)
        {
            // Same rule as the validity check: a missing fchrbatchcode column counts as an empty
            // batch code.
            if (dtFreeTable.Columns.Contains("fchrbatchcode"))
            {
                if (string.IsNullOrEmpty(Tools.GetStringColumnValue(dtFreeTable.Rows[0]["fchrbatchcode"])))
                {
                    return true;
                }
            }
            else
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// 调用解析 服务 解析出商品信息 以 表头表体形式放在数据集中
        /// </summary>
        /// <returns></returns>
        public int StandardBarCode(string barCode, double dblNumber, ref DataSet dsItems, ref string errInfo)
        {
            //解析完成后，要判断该商品是否停用，批次，有效期等。
            if (!BeforeProcessCheck(barCode, ref errInfo))
                return -1;

            Parser parser = new Parser();
            parser.TemplateID = templateFilePath;
            parser.ConnectString = SysPara.ConnectionString;
            // Limits parsing to items with ftinItemModel=1, the same filter the archive query
            // uses.
            parser.ParentCondition = "ftinItemModel=1";
            // The barcode is trimmed before parsing. dsItems and errInfo are replaced by the
            // parser's outputs.
            parser.DoParse(barCode.Trim(), out dsItems, out errInfo);
            // A non-empty errInfo skips every check and returns -100, keeping the parser's
            // message.
            if (errInfo == null || errInfo == "")
            {
                if (dsItems != null && dsItems.Tables.Count > 0 && dsItems.Tables[0].Rows.Count > 0)
                {
                    DataTable itemTable = new DataTable();
                    itemTable = dsItems.Tables[0];
                    string result = itemTable.Rows[0]["存货id"].ToString();
                    if (Tools.GetBoolColumnValue(itemTable.Rows[0]["fbitNoUsed"]))
                    {
                        errInfo = UFIDA_Retail_BarcodeInput.RES_STR_INFO_0004;
                        return 2;
                    }

                    // Starts as a table with no columns, so when the parser returns no free table
                    // the batch and validity checks see missing columns and treat the values as
                    // empty. For example, a batch-managed item with only one table returns 4.
                    DataTable freeTable = new DataTable();
                    if (dsItems.Tables.Count > 1)
                    {
                        // Only the first free row is checked, and CheckItemFree may blank its free
                        // values. A free table with no rows throws on Rows[0].
                        freeTable = dsItems.Tables[1];
                        //自由项设置是否符合 bug79384
                        if (!CheckItemFree(itemTable.Rows[0], freeTable.Rows[0]))
                        {
                            errInfo = UFIDA_Retail_BarcodeInput.RES_STR_INFO_0005;
                            return 3;
                        }
                    }

                    // The batch check applies only when the ProductManageType system parameter is
                    // true. The validity check below always applies.
                    if (Tools.GetBoolSysPara("ProductManageType"))
                    {
                        if (Tools.GetBoolColumnValue(itemTable.Rows[0]["是否批次管理"]))
                        {
                            bool validTrue = JudgeIsBatchEmpty(freeTable);
                            if (validTrue)
                            {
                                errInfo = UFIDA_Retail_BarcodeInput.RES_STR_INFO_0006;
                                return 4;
                            }
                        }
                    }

                    if (Tools.GetBoolColumnValue(itemTable.Rows[0]["是否有效期管理"]))
                    {
                        bool validTrue = JudgeValidDayIsEmpty(freeTable);
                        if (validTrue)
                        {
                            errInfo = UFIDA_Retail_BarcodeInput.RES_STR_INFO_0006;
                            // Uses the same message as the batch failure but returns a different
                            // code.
                            return 5;
                        }
                    }
                    // Renaming happens only after every check passes, so the checks use the
                    // parser's column names. The caller gets the renamed columns in
                    // dsItems.Tables[0], which is the same instance.
                    MatchColumn(templateFilePath, itemTable);
                    return 100;
                }
            }

            return -100;
        }

        /// <summary>
        /// 最开始的检查，以便提早返回错误信息
        /// </summary>
        protected virtual bool BeforeProcessCheck(string barCode, ref string errInfo)
        {
            return true;
        }
        /// <summary>
        /// 调用档案服务 直接找出该商品信息 放在数据集中
        /// </summary>
        /// <returns></returns>
        public int ArchivesBarCode(string barCode, double dblNumber, ref DataTable itemTable, ref string errInfo)
        {
            try
            {
                // Query errors become code -1, with the exception message in errInfo.
                itemTable = GetArchivesBarCodeData(barCode);
            }
            catch (Exception ex)
            {
                errInfo = ex.Message;
                return -1;
            }
            // 0 means no item matched the barcode, item code or add code.
            if (itemTable.Rows.Count == 0)
            {
                errInfo = UFIDA_Retail_BarcodeInput.RES_STR_INFO_0009;
                return 0;
            }

            if (Tools.GetBoolColumnValue(itemTable.Rows[0]["fbitNoUsed"]))
            {
                errInfo = UFIDA_Retail_BarcodeInput.RES_STR_INFO_0004;
                return 2;
            }

            // Archive rows carry blank free fields and a null production date, so items that need
            // free items, batches or validity dates are refused here. The order of the checks
            // decides which code is returned when several apply.
            if (Tools.GetBoolColumnValue(itemTable.Rows[0]["fbitFree"]))
            {
                errInfo = UFIDA_Retail_BarcodeInput.RES_STR_INFO_0007;
                return 3;
            }

            if (Tools.GetBoolSysPara("ProductManageType") && Tools.GetBoolColumnValue(itemTable.Rows[0]["fbitBatch"]))
            {
                errInfo = UFIDA_Retail_BarcodeInput.RES_STR_INFO_0008;
                return 4;
            }

            if (Tools.GetBoolColumnValue(itemTable.Rows[0]["fbitValidDay"]))
            {
                errInfo = UFIDA_Retail_BarcodeInput.RES_STR_INFO_0008;
                return 5;
            }

            return 100;
        }
        /// <summary>
        /// 得到货位ID
        /// </summary>
        /// <param name="fchrItemID"></param>
        /// <returns></returns>
        protected string GetPositionID(string fchrItemID)
        {
            // The voucher type comes from the vouchType attribute of the configuration element and
            // is passed along with the item ID.
            string vouchType = Tools.GetStringAttribute(MethodArgs.ConfigNode as System.Xml.XmlElement, "vouchType");
            return BusinessHelper.GetPositionID(fchrItemID, vouchType);
        }
        /// <summary>
        /// 获取货位名称
        /// </summary>
        /// <returns></returns>
        protected string GetPositionName(string fchrItemID)
        {
            string vouchType = Tools.GetStringAttribute(MethodArgs.ConfigNode as System.Xml.XmlElement, "vouchType");
            return BusinessHelper.GetPositionName(fchrItemID, vouchType);
        }

        /// <summary>
        /// 根据货位ID获取货位名称
        /// </summary>
        /// <param name="fchrPosID">货位ID</param>
        /// <returns></returns>
        protected string GetPositionNameByPosID(string fchrPosID)
        {
            // Returns an empty string without querying when no position ID is given.
            if (string.IsNullOrEmpty(fchrPosID)) return string.Empty;
            // Quotes in the ID are doubled before it is placed inside the literal.
            string sql = string.Format("SELECT fchrPosName FROM Position WHERE fchrPosID='{0}'", EscapeSqlValue(fchrPosID));
            object posname = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sql);
            return Tools.GetStringColumnValue(posname);
        }

        /// <summary>
        /// 虚方法 直接根据条码查找商品的资料
        /// </summary>
        /// <param name="barCode"></param>
        /// <returns></returns>
        protected virtual DataTable GetArchivesBarCodeData(string barCode)
        {
            // Statement template with {0} as the column to match and {1} as the value. Free fields
            // come back blank, the production date null, flotMoney 0 and flotQuantity 1. fbitFree
            // sums the ten flags and casts to bit, so a sum of 2 becomes 1.
            string selectSql = " select fchrItemID,fchrItemName, fchrAddCode, fbitNoUsed, fchrItemTypeID," +
                       "fchrBarCode, fbitDiscount, fbitSpecial, fbitValidDay, fintValidDays, fbitBatch," +
                       "fchrUnitID, fchrItemCode, fchrUnitName, flotQuotePrice, fbitOTC, " +
                       "fchrLevel, fchrProducingArea, fchrSpec, " +
                       "fchrItemCDef1,fchrItemCDef2,fchrItemCDef3,fchrItemCDef4,fchrItemCDef5,fchrItemCDef6,fchrItemCDef7," +
                       "fchrItemCDef8,fchrItemCDef9,fchrItemCDef10,fchrItemCDef11,fchrItemCDef12,fchrItemCDef13,fchrItemCDef14," +
                       "fchrItemCDef15,fchrItemCDef16,fchrFree1='',fchrFree2='',fchrFree3='',fchrFree4='',fchrFree5='',fchrFree6='',fchrFree7='',fchrFree8='',fchrFree9='',fchrFree10='',fdtmProduceDate=null,fchrBatchCode='',"
                       +
                       "Cast((select (Cast(fbitFree1 as tinyint)+ Cast(fbitFree2 as tinyint) + " +
                       "Cast(fbitFree3 as tinyint)+ Cast(fbitFree4 as tinyint)+ " +
                       "Cast(fbitFree5 as tinyint)+ Cast(fbitFree6 as tinyint)+" +
                       "Cast(fbitFree7 as tinyint)+ Cast(fbitFree8 as tinyint)+ " +
                       "Cast(fbitFree9 as tinyint)+ Cast(fbitFree10 as tinyint))) AS bit)  AS fbitFree ,flotMoney=0.0,flotQuantity=1 "
                       + " FROM Item "
                       + "Where {0}='{1}' and ftinItemModel=1;  ";
            string safeBarCode = EscapeSqlValue(barCode);
            // Three statements sent as one batch yield three result tables in priority order:
            // barcode, item code, then add code.
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, string.Format(selectSql, "fchrBarCode", safeBarCode)
                   + string.Format(selectSql, "fchrItemCode", safeBarCode) + string.Format(selectSql, "fchrAddCode", safeBarCode));
            // The first non-empty table wins. If all three are empty, the empty add-code table is
            // returned with its schema, which is why callers test Rows.Count.
            if (ds.Tables[0].Rows.Count == 0)
            {
                if (ds.Tables[1].Rows.Count == 0)
                {
                    // Copy detaches the result from ds, so the table can be added to another
                    // DataSet later.
                    return ds.Tables[2].Copy();
                }
                else
                {
                    return ds.Tables[1].Copy();
                }
            }
            else
            {
                return ds.Tables[0].Copy();
            }
        }
        #endregion
        /// <summary>
        /// 获取自由项字段名称
        /// </summary>
        private void SetFreeNameOrField()
        {
            //获取自由项名称
            string selectSQL = "select fchrFieldName,fchrItemName from UserDefine";
            // Reads every UserDefine row, each mapping a field name to its display name.
            DataTable dtFreePara = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, selectSQL).Tables[0];

            string tmpFreeField = "";
            for (int i = 0; i < dtFreePara.Rows.Count; i++)
            {
                // The field name is lowercased and used as the key in both the list and the
                // hashtable.
                tmpFreeField = Tools.GetStringColumnValue(dtFreePara.Rows[i]["fchrFieldName"]).ToLower();

                string tmpFreeName = Tools.GetStringColumnValue(dtFreePara.Rows[i]["fchrItemName"]);

                freeFieldList.Add(tmpFreeField);
                // Hashtable.Add throws on a duplicate key, so two names that differ only in case,
                // such as "FCHRFREE1" and "fchrFree1", make the constructor throw.
                freeFieldName.Add(tmpFreeField, tmpFreeName);
            }
        }
        /// <summary>
        /// 这里只获取是否启用自由项
        /// </summary>
        /// <param name="fchrItemID"></param>
        private bool GetFreeByItemID(string fchrItemID)
        {
            bool fbitFree = false;
            try
            {
                StringBuilder sbSql = new StringBuilder();
                // Same sum-and-cast-to-bit expression as the archive query, evaluated for a single
                // item ID.
                sbSql.Append("select Top 1 Cast(( (Cast(fbitFree1 as tinyint)+ Cast(fbitFree2 as tinyint) + ");
                sbSql.Append(" Cast(fbitFree3 as tinyint)+ Cast(fbitFree4 as tinyint)+ ");
                sbSql.Append("Cast(fbitFree5 as tinyint)+ Cast(fbitFree6 as tinyint)+");
                sbSql.Append("Cast(fbitFree7 as tinyint)+ Cast(fbitFree8 as tinyint)+ ");
                sbSql.Append("Cast(fbitFree9 as tinyint)+ Cast(fbitFree10 as tinyint))) AS bit)  AS fbitFree From Item Where ");
                sbSql.AppendFormat(" fchrItemID ='{0}' ", EscapeSqlValue(fchrItemID));

                object objFree = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sbSql.ToString());
                fbitFree = Tools.GetBoolColumnValue(objFree);
            }
            catch (Exception ex)
            {
                // Query errors are only logged, and the method then returns false.
                Logger.Write(ex.Message);
            }

            return fbitFree;
        }

        //生成自由项XML
        private string GetFreeXML(DataTable objTable)
        {
            StringBuilder sbSql = new StringBuilder();
            // Produces one Item element under Root number='1'. For example, a first row with
            // fchrFree2 "Red" gives an Item with fchrFree2='Red' and Index='-1'.
            sbSql.Append("<Root number='1'>");
            sbSql.Append("<Item ");
            for (int i = 1; i <= 10; i++)
            {
                string tmpStr = "fchrFree" + i.ToString();
                // Skips free columns that are absent or whose first-row value is an empty string.
                if (objTable.Columns.Contains(tmpStr) && !objTable.Rows[0][tmpStr].ToString().Equals(""))
                {
                    sbSql.AppendFormat(" {0}='{1}' ", tmpStr, objTable.Rows[0][tmpStr].ToString());
                }
            }
            sbSql.Append(" Index='-1' />");
            sbSql.Append("</Root>");

            return sbSql.ToString();
        }

        /// <summary>
        /// 检查自由项是否合理
        /// </summary>
        /// <param name="drItem"></param>
        /// <param name="drFree"></param>
        private bool CheckItemFree(DataRow drItem, DataRow drFree)
        {
            string itemID = "";
            string selectSql = "";
            string fieldValue = "";
            string fieldname = "";
            int freNumber = 0;
            int usedFreeCount = 0;
            int itemFreeNumber = 0;
            bool isTrue = false;
            // UsedFreeCount defaults to 0 when the column is missing, which makes the item pass
            // with its free values cleared.
            if (drItem.Table.Columns.Contains("UsedFreeCount"))
            {
                usedFreeCount = Tools.GetIntColumnValue(drItem["UsedFreeCount"]);
            }
            if (drItem.Table.Columns.Contains("存货id"))
            {
                itemID = Tools.GetStringColumnValue(drItem["存货id"]);
            }
            // When both columns exist, fchrItemID replaces the 存货id value.
            if (drItem.Table.Columns.Contains("fchrItemID"))
            {
                itemID = Tools.GetStringColumnValue(drItem["fchrItemID"]);
            }

            // For an item without free items, any parsed free values are blanked in drFree,
            // changing the caller's free table, and the check passes.
            if (usedFreeCount == 0)
            {
                if (drFree != null)
                {
                    for (int i = 1; i <= 10; i++)
                    {
                        if (drFree.Table.Columns.Contains("fchrFree" + i.ToString()))
                        {
                            drFree["fchrFree" + i.ToString()] = "";
                        }
                    }
                }
                return true;
            }
            if (drFree == null)
            {
                return false;
            }
            itemFreeNumber = 0;
            // Counts the fchrFreeN columns present, not the non-empty values, so an empty value is
            // still looked up.
            for (int i = 1; i <= 10; i++)
            {
                if (drFree.Table.Columns.Contains("fchrFree" + i.ToString()))
                {
                    fieldname = "fchrFree" + i.ToString();
                    fieldValue = drFree["fchrFree" + i.ToString()].ToString();
                    // Under the DRP860 back system a value must be allotted to this item.
                    // Otherwise it only has to exist in the global UserDefineDatas list.
                    if(Tools.GetStringSysPara("BackSystem") == "DRP860")
                        selectSql = string.Format("Select Count(*) AS FreeNumber FROM ItemAllotAnalysis WHERE fchrItemID='{0}' AND fchrFieldName='{1}' AND fchrValue='{2}'", EscapeSqlValue(itemID), fieldname, EscapeSqlValue(fieldValue));
                    else
                        selectSql = string.Format("Select Count(*) AS FreeNumber FROM UserDefineDatas WHERE fchrFieldName='{0}' AND fchrValue='{1}'", fieldname, EscapeSqlValue(fieldValue));
                    try
                    {
                        itemFreeNumber++;
                        // Runs against the SysConn connection parameter rather than
                        // SysPara.ConnectionString.
                        object obj = SqlAccess.ExecuteScalar(SysPara.GetSysPara("SysConn").ToString(), CommandType.Text, selectSql);
                        if (obj != null)
                        {
                            freNumber = Tools.GetIntColumnValue(obj.ToString());
                            if (freNumber == 0)
                            {
                                isTrue = true;
                            }
                        }
                        else
                        {
                            isTrue = true;
                        }
                    }
                    catch(System.Exception)
                    {
                        isTrue = true;
                    }
                    // The first value that has a zero count, a null result or a query error ends
                    // the check with false.
                    if (isTrue)
                    {
                        return false;
                    }
                }
            }
            // The number of free columns present must equal UsedFreeCount. For example, 2 with
            // fchrFree1 and fchrFree3 present and valid passes, while 2 with three columns fails.
            if (itemFreeNumber == usedFreeCount)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// 转义SQL字符串常量中的单引号
        /// </summary>
        private static string EscapeSqlValue(string value)
        {
            // Doubles single quotes so a value stays inside a '...' literal, for example O'Neil
            // becomes O''Neil. Null stays null.
            return value == null ? null : value.Replace("'", "''");
        }
    }
}
