/*
 * Adds goods to the retail receipt grid, either as one entry per row of a DataSet's "DTDetail"
 * table or as a single entry parsed from an XML string when objDs is null. Each entry goes through
 * the same pipeline: pick an existing or new grid row, run ItemDistinguish, check the goods model
 * against what the receipt already holds, insert, then apply largess, quantity entry, free items,
 * discounts, return matching, batch splitting and serial numbers. Negative-quantity lines are
 * recorded in the shared DoneBack table. setItemPrice later consumes those records when a positive
 * line for the same item arrives, and logs what it matched in DoneSale.
 */
using System;
using System.IO.Ports;
using System.Text;
using System.Windows.Forms;
using System.Data;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Discount;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.NPos.DigitalScale;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 零售窗口继承类
    /// </summary>
    public partial class FormRetail : Form, UFIDA.Retail.Interfaces.ICheckableForm, UFIDA.Retail.Interfaces.IDataWindow
    {
        /// <summary>
        /// 商品填充
        /// </summary>
        /// <param name="objDs">如果是条码或提货单objDs为NULL</param>
        /// <param name="eXml">如果是serv传回的attribute格式给我，就走eXml的流程，</param>
        public void FillControl(DataSet objDs, ref bool eCancel, string eXml, bool notShowSumModifier)
        {
            // Starts empty and is replaced only in the DataSet path, so the XML path never reads
            // it.
            DataTable dt = new DataTable();
            bool isDs = false;
            // The form-level flags mark that a fill is in progress. isFillItem is set back to
            // false on the method's last line.
            isFillItem = true;
            ItemFillControl = true;


            if (objDs != null)
            {
                isDs = true;
                // The detail table is copied, so rows added to or edited in the source DataSet
                // during the loop do not affect the iteration.
                dt = objDs.Tables["DTDetail"].Copy();
                refItem.SelectedDataSet = null;
            }
            if (isDs)
            {
                // One pass per detail row. A continue skips only the current row, while a return
                // abandons every remaining row.
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    myGridView.SelectLastRow();

                    // The scale's net weight is zeroed before each entry, so the next item starts
                    // from zero weight.
                    if (digitalScale.IsOpen)
                    {
                        digitalScale.NetWeight = 0.000M;
                    }
                    refItem.Clear();

                    UFIDA.Retail.Discount.ModelItem objNewMdlItem = new UFIDA.Retail.Discount.ModelItem();
                    #region ComboFlyingBasket
                    bool main = false;
                    // If RowIndex points inside the existing rows, the entry reuses that row. For
                    // example, Count=3 and RowIndex=1 gives main=true and dr=Rows[1]. Count=3 and
                    // RowIndex=3 is the append position, so main=false and dr is a fresh
                    // unattached row.
                    if (!objItemData.Count.Equals(RowIndex) && objItemData.Count > 0)
                    {
                        main = true;  //此商品为飞机食品
                    }
                    else
                    {
                        main = false;  //此商品为主商品
                    }
                    // The sale/return state and the target row index are captured before insertion
                    // and reused for the whole entry.
                    bool issale = UFIDA.Retail.Discount.ItemData.IsSaleState;
                    int indexrow = RowIndex;
                    DataRow dr = objItemData.NewRow();
                    if (main)
                    {
                        dr = objItemData.Rows[indexrow];
                    }
                    #endregion
                    #region 识别
                    bool isOk = false;
                    bool eOk = false;
                    // ItemDistinguish reports two outcomes: its return value (eOk) and the ref
                    // flag isOk. The detail row index i is passed along.
                    eOk = ItemDistinguish(main, issale, ref isOk, dr, i);
                    #endregion
                    // isOk without eOk marks the fill as cancelled but still lets the loop go on
                    // to the next row. Both false cancels and stops the whole fill.
                    if (isOk && !eOk)
                    {
                        eCancel = true;
                    }
                    else
                    {
                        if (!eOk && !isOk)
                        {
                            eCancel = true;
                            return;
                        }

                        // This event node from the form's layout XML is handed to the insert call
                        // for every row.
                        XmlNode fillEvent = xmlDoc.SelectSingleNode("Root/录入区/商品填充事件");
                        // The goods model is read as an integer. The checks below treat 0, 1 and 2
                        // differently, and 2 is accepted regardless of the receipt's model.
                        int model = Tools.GetIntColumnValue(dt.Rows[i]["商品模式"]);

                        // Model 0 cannot be added while the receipt carries an owing customer. The
                        // whole fill stops after the warning, and eCancel is left unchanged.
                        if (model == 0 && ModelRetailVouch.HasOweCustomer)
                        {
                            RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0043);
                            refItem.Clear();
                            SetRefItemFocus();
                            return;
                        }

                        //如果填充的是个非会员商品但存在会员，返回原状态
                        if (!string.IsNullOrEmpty(ModelRetailVouch.vipConsumerID) && model == 0)
                        {
                            // Once a member is attached to the receipt, a model-0 row is rejected.
                            // Only this row is skipped.
                            ItemData.MessageBox("修改商品", "XGSP0016");//添加非会员商品后，不能改为会员商品
                            eCancel = true;
                            refItem.Clear();
                            continue;

                        }
                        
                        // Insertion is allowed when the grid is empty, when a reused row is the
                        // only item, when the model is 2, or when the model matches the receipt's
                        // current ItemModel. For example, a model-0 row arriving after model-1
                        // items fails every test and falls to the else branch.
                        if ((ItemData.Count <= 0) || (main && ItemData.Count.Equals(1)) || ((model == 2) || model.Equals(ItemData.ItemModel)))
                        {
                            // InsertByRow fills objNewMdlItem through ref. A false result means
                            // the promotion combination is not supported, and this row is skipped.
                            if (!this.InsertByRow(indexrow, dt.Rows[i], fillEvent, ref objNewMdlItem))
                            {
                                eCancel = true;
                                refItem.Clear();
                                UFIDA.Retail.Discount.ItemData.MessageBox("促销组合", "CXCH0012");//该商品与其他商品的促销方式不支持
                                continue;
                            }
                        }
                        else
                        {
                            if (ItemData.Count > 0)
                            {
                                // Model 1 gets message XGSP0010. Any other model gets XGSP0011.
                                if (model == 1)
                                {
                                    ItemData.MessageBox("修改商品", "XGSP0010");
                                }
                                else
                                {
                                    ItemData.MessageBox("修改商品", "XGSP0011");
                                }
                            }
                            eCancel = true;
                            refItem.Clear();
                            continue;
                        }

                        // Runs after a successful insert, with the freshly built model item.
                        this.FillArchiveDataExternalMethod(objNewMdlItem);
                        //如果是赠品做标记
                        if (!objNewMdlItem.LargessID.Equals("") && i == dt.Rows.Count - 1)
                        {
                            objItemData.IsFinishedLargess = true;
                        }

                        //赠送数量自动填充
                        bool setLargess = false;
                        // Automatic largess quantity is attempted only for a single-row detail
                        // table. It applies when the reference control's parent condition matches
                        // exactly one row in viewitemforsale.
                        if (!objNewMdlItem.LargessID.Equals("") && dt.Rows.Count == 1)
                        {
                            System.Text.StringBuilder strSql = new System.Text.StringBuilder();
                            strSql.Append("select * from viewitemforsale where " + objItemData.RefControl.ParentCondition);
                            DataTable dtitem = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(UFIDA.Retail.Common.SysPara.ConnectionString, strSql.ToString());
                            if (dtitem.Rows.Count == 1)
                            {
                                objItemData.SetMdlLargessQuantity(objNewMdlItem);
                                setLargess = true;
                            }
                        }

                        // SetMdlLargessQuantity and UpdatLargessGiftTokenItem are alternatives
                        // here, so at most one of them runs per entry.
                        if (!setLargess) //如果自动赠送已被执行，此方法不在执行
                        {
                            objItemData.UpdatLargessGiftTokenItem(objNewMdlItem);
                        }

                        // The quantity prompt is reached when auto-jump is on and the form is not
                        // in touch mode (or uc3 is null), or whenever the receipt is not in sale
                        // state. Otherwise only the largess/gift-token step runs.
                        if ((UFIDA.Retail.Common.Tools.GetBoolSysPara("AutoJumpNextLine")
                            && (!UFIDA.Retail.Common.Tools.GetBoolSysPara("IsTouchPanel")
                            || this.uc3 == null)) || (!issale))     // 顺序录入，带编码
                        {
                            //site发送数量无需输入数量
                            if (!dt.Columns.Contains("fbitIsItemGroup") || !UFIDA.Retail.Common.Tools.GetBoolColumnValue(dt.Rows[i]["fbitIsItemGroup"]))
                            {
                                objItemData.SetLargessGiftToken();
                                if (!notShowSumModifier)
                                {
                                    InputModifyQuantity(ref objNewMdlItem);
                                }
                            }
                        }
                        else                                     // 触控模式下 跳过数量录入 和 顺序录入不带编码
                        {
                            objItemData.SetLargessGiftToken();
                        }

                        myGridView.SelectLastNotEmptyRow();

                        // The row is re-read after quantity entry so free-item filling works on
                        // its current values. When the free-item check fails, the user fills them
                        // in, and Update rebuilds objNewMdlItem from the edited row.
                        dr = objItemData.Rows[indexrow];
                        dr = UFIDA.Retail.Discount.DiscountData.FillItemFree(dr);
                        if (!objItemData.CheckFreeDatas(objNewMdlItem, true))
                        {
                            InputFreeItems(dr);
                            objNewMdlItem = objItemData.Update(dr, indexrow);//不防死循环。
                        }
                        // Promotions and automatic discounts are applied after quantity and free
                        // items are final, because they work from those values.
                        this.DisItemOperation(ref objNewMdlItem, ref objMdlDisInfo, this.objIDiscount);

                        this.FillDataExternalMethod(objNewMdlItem);
                        myGridView.SelectLastRow();
                        #region 退货单-单据修改逻辑
                        //用于退货单中 表示此退回商品已有对应的销售商品
                        if (objNewMdlItem.Quantity < 0)
                        {
                            DataRow drBack = DoneBack.NewRow();
                            drBack["GUID"] = objNewMdlItem.ItemRow["GUID"];
                            drBack["Quantity"] = objNewMdlItem.ItemRow["flotQuantity"];
                            drBack["ItemID"] = objNewMdlItem.ItemRow["fchrItemID"];
                            DoneBack.Rows.Add(drBack);
                        }
                        setItemPrice(objNewMdlItem);
                        #endregion

                        #region 序列号、批号及保质期管理
                        // With batch auto-split enabled, a failed batch or production-date
                        // assignment cancels the fill and stops processing further rows.
                        if (UFIDA.Retail.Common.SysPara.GetBoolean("AutoSpiltByBatch"))
                        {
                            bool setresult = false;
                            setresult = setItemBatchProductDate(objNewMdlItem, false);
                            if (setresult == false)
                            {
                                eCancel = true;
                                return;
                            }

                        }
                        #endregion

                        #region 填充序列号信息
                        // Collects this detail line's serial numbers, sorted by fchrSN, into one
                        // comma-separated string. For example, rows "A1" and "B2" give "A1,B2".
                        // With no matching rows, SerialNO is set to an empty string.
                        System.Data.DataTable dt2 = this.ItemData.DataSet.Tables["DTSerialNo"];
                        if (dt2 != null)
                        {
                            DataRow[] row = dt2.Select("fchrReceiptDetailID='" + objNewMdlItem.RetailVouchDetailID + "'", "fchrSN");
                            string strSql = "";
                            for (int m = 0; m < row.Length; m++)
                            {
                                if (strSql.Equals(""))
                                {

                                    strSql += row[m]["fchrSN"].ToString();
                                }
                                else
                                {

                                    strSql = strSql + "," + row[m]["fchrSN"].ToString();
                                }
                            }
                            objNewMdlItem.SerialNO = strSql;
                        }
                        #endregion

                        // The grid is repainted so negative lines are redrawn.
                        if (objNewMdlItem.Quantity < 0)
                        {
                            myGridView.Invalidate();
                        }
                        #region 赠送数量的选择
                        // Each tier matching the item ID in LargessQuantityDt produces a
                        // zero-priced line. The first tier rewrites the current item, and every
                        // later tier is appended as a copy of the item row.
                        if (LargessQuantityDt != null && LargessQuantityDt.Rows.Count > 0)
                        {
                            DataRow[] dr1 = null;
                            dr1 = LargessQuantityDt.Select(string.Format("fchrItemID='{0}'", objNewMdlItem.ItemID));
                            if (dr1.Length > 0)
                            {
                                bool isChgName = true;
                                string itemName = "";
                                #region 循环赠送商品数量
                                foreach (DataRow drNew in dr1)
                                {
                                    if (isChgName)
                                    {
                                        // With DiscountRate 0, FactSellMoney becomes 0 and the
                                        // whole quoted value counts as discount. For example,
                                        // quantity 2 at quote 5 gives FactSellMoney 0,
                                        // DiscountMoney 10 and AccountReceivable 10.
                                        objNewMdlItem.Quantity = Convert.ToDouble(drNew["flotQuantity"]);
                                        objNewMdlItem.DiscountRate = 0;
                                        objNewMdlItem.FactSellMoney = objNewMdlItem.Quantity * objNewMdlItem.QuotePrice * objNewMdlItem.DiscountRate / 100.0;
                                        //简化Value
                                        objNewMdlItem.DiscountMoney = (objNewMdlItem.Quantity * objNewMdlItem.QuotePrice - objNewMdlItem.FactSellMoney);
                                        objNewMdlItem.AccountReceivable = objNewMdlItem.QuotePrice * objNewMdlItem.Quantity;
                                        // Max "-1" marks an open-ended tier, so the name gets a
                                        // suffix built from Min alone. Any other tier gets a
                                        // suffix showing both Min and Max.
                                        if (drNew["Max"].ToString().Equals("-1"))
                                        {
                                            itemName = objNewMdlItem.ItemRow["fchrItemName"].ToString().Trim() + string.Format("[大于{0}]", drNew["Min"].ToString());
                                        }
                                        else
                                        {
                                            itemName = objNewMdlItem.ItemRow["fchrItemName"].ToString().Trim() + string.Format("[{0}-{1}]", drNew["Min"].ToString(), drNew["Max"].ToString());
                                        }


                                        // Only the first matching tier modifies the current item,
                                        // and its name is written back after the loop.
                                        isChgName = false;
                                    }
                                    else
                                    {
                                        DataRow datarow = ItemData.NewRow();
                                        datarow.ItemArray = objNewMdlItem.ItemRow.ItemArray;     //为什么重新赋值：因为依次构建新行
                                        // The copied row gets a fresh GUID and detail ID so it
                                        // does not collide with the row it was copied from.
                                        datarow["GUID"] = Guid.NewGuid().ToString();
                                        datarow["flotQuantity"] = UFIDA.Retail.Common.Tools.GetDblColumnValue(drNew["flotQuantity"]);
                                        datarow["fchrRetailVouchDetailID"] = System.Guid.NewGuid().ToString();
                                        datarow["flotDiscountRate"] = 0;
                                        // The copy is priced the same way as the first tier: money
                                        // is 0 at rate 0, and both discount and receivable equal
                                        // quantity times quote price.
                                        datarow["flotMoney"] = UFIDA.Retail.Common.Tools.GetDblColumnValue(datarow["flotQuantity"]) * UFIDA.Retail.Common.Tools.GetDblColumnValue(datarow["flotQuotePrice"]) * UFIDA.Retail.Common.Tools.GetDblColumnValue(datarow["flotDiscountRate"]) / 100.0;
                                        datarow["flotDiscount"] = (UFIDA.Retail.Common.Tools.GetDblColumnValue(datarow["flotQuantity"]) * UFIDA.Retail.Common.Tools.GetDblColumnValue(datarow["flotQuotePrice"]) -
                                            UFIDA.Retail.Common.Tools.GetDblColumnValue(datarow["flotMoney"]));
                                        datarow["flotAccountReceivable"] = UFIDA.Retail.Common.Tools.GetDblColumnValue(datarow["flotQuotePrice"]) * UFIDA.Retail.Common.Tools.GetDblColumnValue(datarow["flotQuantity"]);
                                        if (drNew["Max"].ToString().Equals("-1"))
                                        {
                                            datarow["fchrItemName"] = datarow["fchrItemName"].ToString().Trim() + string.Format("[大于{0}]", drNew["Min"].ToString());
                                        }
                                        else
                                        {
                                            datarow["fchrItemName"] = datarow["fchrItemName"].ToString().Trim() + string.Format("[{0}-{1}]", drNew["Min"].ToString(), drNew["Max"].ToString());
                                        }
                                        // Inserting at index Count places the new row at the end
                                        // of the item table.
                                        ItemData.Rows.InsertAt(datarow, ItemData.Count);

                                    }

                                }
                                #endregion
                                // This is always assigned by the first loop pass, because at least
                                // one tier matched.
                                objNewMdlItem.ItemRow["fchrItemName"] = itemName;
                                
                            }
                        }
                        #endregion
                        if (i == dt.Rows.Count)
                        {
                            objItemData.IsFinishedLargess = false;
                        }
                        // Totals are refreshed after each detail row so the display follows the
                        // loop.
                        SetStateDiplayTotal();
                        objNewMdlItem.modelRetailVouch = ModelRetailVouch;
                    }
                }
            }
            else
            {
                // XML path: a single entry, described by the attribute XML in eXml instead of a
                // detail row.
                if (digitalScale.IsOpen)
                {
                    digitalScale.NetWeight = 0.000M;
                }
                myGridView.SelectLastRow();
                XmlDocument doc = new XmlDocument();
                UFIDA.Retail.Discount.ModelItem objNewMdlItem = new UFIDA.Retail.Discount.ModelItem();
                objNewMdlItem.modelRetailVouch = ModelRetailVouch;
                // eXml must be well-formed XML, because LoadXml throws otherwise.
                doc.LoadXml(eXml);

                myGridView.SelectLastRow();
                #region ComboFlyingBasket
                bool main = false;
                if (!objItemData.Count.Equals(RowIndex) && objItemData.Count > 0)
                {
                    main = true;  //此商品为飞机食品
                }
                else
                {
                    main = false;  //此商品为主商品
                }
                bool issale = UFIDA.Retail.Discount.ItemData.IsSaleState;
                int indexrow = RowIndex;
                DataRow dr = objItemData.NewRow();
                if (main)
                {
                    dr = objItemData.Rows[indexrow];
                }
                #endregion

                #region 识别
                bool eOk = false;

                // The return value overwrites the eOk passed by ref, so only ItemDistinguish's
                // result decides whether to continue. Row index 0 is passed.
                eOk = ItemDistinguish(main, issale, ref eOk, dr, 0);
                if (!eOk)
                {
                    eCancel = true;
                    return;
                }
                #endregion
                XmlNode fillEvent = xmlDoc.SelectSingleNode("Root/录入区/商品填充事件");
                XmlNode root = doc.DocumentElement;
                // The goods model is read from the 商品模式 child element of the XML root instead of a
                // table column.
                int model = Tools.GetIntColumnValue(UFIDA.Retail.Common.Tools.GetChildNodeInnerText(root, "商品模式"));

                if (model == 0 && ModelRetailVouch.HasOweCustomer)
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0043);
                    refItem.Clear();
                    SetRefItemFocus();
                    return;
                }

                // This uses the same acceptance rule as the DataSet path. Here a rejected insert
                // ends the method, because there is only one entry.
                if ((ItemData.Count <= 0) || (main && ItemData.Count.Equals(1)) || ((model == 2) || model.Equals(ItemData.ItemModel)))
                {
                    if (!this.Insert(indexrow, root, fillEvent, ref objNewMdlItem))
                    {
                        eCancel = true;
                        refItem.Clear();
                        UFIDA.Retail.Discount.ItemData.MessageBox("促销组合", "CXCH0012");//该商品与其他商品的促销方式不支持
                        return;
                    }
                }
                else
                {
                    // Only when items already exist is the user told which model conflicts and the
                    // fill cancelled.
                    if (ItemData.Count > 0)
                    {
                        if (model == 1)
                        {
                            ItemData.MessageBox("修改商品", "XGSP0010");
                        }
                        else
                        {
                            ItemData.MessageBox("修改商品", "XGSP0011");
                        }
                        eCancel = true;
                        refItem.Clear();
                        return;
                    }
                }
                this.FillArchiveDataExternalMethod(objNewMdlItem);
                // Unlike the DataSet path, the gift-token update runs first every time. Automatic
                // largess quantity is then attempted whenever a LargessID exists, regardless of
                // row count.
                objItemData.UpdatLargessGiftTokenItem(objNewMdlItem);
                //赠送数量自动填充
                if (!objNewMdlItem.LargessID.Equals(""))
                {
                    System.Text.StringBuilder strSql = new System.Text.StringBuilder();
                    strSql.Append("select * from viewitemforsale where " + objItemData.RefControl.ParentCondition); ;
                    DataTable dtitem = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(UFIDA.Retail.Common.SysPara.ConnectionString, strSql.ToString());
                    if (dtitem.Rows.Count == 1)
                    {
                        objItemData.SetMdlLargessQuantity(objNewMdlItem);
                    }
                }
                if ((UFIDA.Retail.Common.Tools.GetBoolSysPara("AutoJumpNextLine")
                    && (!UFIDA.Retail.Common.Tools.GetBoolSysPara("IsTouchPanel")
                    || this.uc3 == null)) || (!issale))     // 顺序录入，带编码
                {
                    objItemData.SetLargessGiftToken();
                    // The quantity prompt is skipped only for a largess item whose ftinPresentType
                    // is "2" while multiple largess selection is active.
                    if (!ItemData.IsMutilLargessSelect || !(objNewMdlItem.ItemRow["ftinPresentType"].ToString().Equals("2")))//赠品且为单选
                    {
                        InputModifyQuantity(ref objNewMdlItem);
                    }
                }
                else
                {
                    objItemData.SetLargessGiftToken();
                }

                myGridView.SelectLastNotEmptyRow();

                // As in the DataSet path, the row is re-read after quantity entry, and
                // objNewMdlItem is rebuilt if free items had to be entered.
                dr = objItemData.Rows[indexrow];
                dr = UFIDA.Retail.Discount.DiscountData.FillItemFree(dr);
                if (!objItemData.CheckFreeDatas(objNewMdlItem, true))
                {
                    InputFreeItems(dr);
                    objNewMdlItem = objItemData.Update(dr, indexrow);//不防死循环。
                }

                //触发促销、自动打折处理
                this.DisItemOperation(ref objNewMdlItem, ref objMdlDisInfo, this.objIDiscount);

                this.FillDataExternalMethod(objNewMdlItem);
                myGridView.SelectLastRow();

                // The parsed document is no longer needed. The reference input is cleared and
                // refocused for the next scan or entry.
                doc = null;
                refItem.Clear();
                SetRefItemFocus();

                #region 退货单-单据修改逻辑
                // Return lines are recorded in DoneBack for later matching by setItemPrice, as in
                // the DataSet path.
                if (objNewMdlItem.Quantity < 0)
                {
                    DataRow drBack = DoneBack.NewRow();
                    drBack["GUID"] = objNewMdlItem.ItemRow["GUID"];
                    drBack["Quantity"] = objNewMdlItem.ItemRow["flotQuantity"];
                    drBack["ItemID"] = objNewMdlItem.ItemRow["fchrItemID"];
                    DoneBack.Rows.Add(drBack);
                }
                setItemPrice(objNewMdlItem);

                #endregion

                #region 序列号、批号及保质期管理
                // A failed batch assignment cancels the fill.
                if (UFIDA.Retail.Common.SysPara.GetBoolean("AutoSpiltByBatch"))
                {
                    bool setresult = false;
                    setresult = setItemBatchProductDate(objNewMdlItem, false);
                    if (setresult == false)
                    {
                        eCancel = true;
                        return;
                    }
                }
                #endregion

                #region 填充序列号信息
                // Joins this line's serial numbers into a comma-separated string, as in the
                // DataSet path.
                System.Data.DataTable dt2 = this.ItemData.DataSet.Tables["DTSerialNo"];
                if (dt2 != null)
                {
                    DataRow[] row = dt2.Select("fchrReceiptDetailID='" + objNewMdlItem.RetailVouchDetailID + "'", "fchrSN");
                    string strSql = "";
                    for (int m = 0; m < row.Length; m++)
                    {
                        if (strSql.Equals(""))
                        {

                            strSql += row[m]["fchrSN"].ToString();
                        }
                        else
                        {

                            strSql = strSql + "," + row[m]["fchrSN"].ToString();
                        }
                    }
                    objNewMdlItem.SerialNO = strSql;
                }
                #endregion
                if (objNewMdlItem.Quantity < 0)
                {
                    myGridView.Invalidate();
                }
                objNewMdlItem.modelRetailVouch = ModelRetailVouch;
            }
            // Both paths finish here. The handler is invoked as if uc3 had been clicked, with no
            // event args.
            TextBox_Click(this.uc3, null);
            #region 输入数量自动计算商品金额
            // When the current row index is above 0, the last row is selected. The current cell
            // moves to the first visible column of the row just above CurrentRowIndex; for
            // example, CurrentRowIndex 3 places it in row 2. Item details are then refreshed.
            if (this.myGridView.CurrentRowIndex > 0 ||
                (isDs && this.myGridView.CurrentRowIndex > 0))
            {
                myGridView.SelectLastRow();
                myGridView.Rows[myGridView.Rows.Count - 1].Selected = true;
                for (int i = 0; i < myGridView.Columns.Count; i++)
                {
                    if (myGridView.Columns[i].Visible)
                    {
                        this.myGridView.CurrentCell = this.myGridView[i, this.myGridView.CurrentRowIndex - 1];
                        break;
                    }
                }
                this.ShowItemInfo(false);
            }
            #endregion

            // RunWorkerAsync throws if the worker is still running, so the refresh is started only
            // when it is idle.
            if (!this.backgroundWorker2.IsBusy)
            {
                backgroundWorker2.RunWorkerAsync("1");
            }
            SetStateDiplayTotal();

            // Cursor position and customer display are updated after totals.
            ShowCursorLocation(ItemFillControl, true);
            ShowDisplay(0);

            isFillItem = false;
        }

        #region 退货单-单据修改逻辑

        /// <summary>
        /// 退货单判断此商品是否有对应的销售商品，没有则计算入零售单，有则显示对应的退回数量
        /// </summary>
        /// <param name="objNewMdlItem"></param>
        public void setItemPrice(ModelItem objNewMdlItem)
        {
            //退回商品无处理
            if (objNewMdlItem.Quantity < 0)
            {
                // Return lines are the source of DoneBack records, never their consumer.
                return;
            }
            //退回商品无记录无处理
            if (DoneBack == null || DoneBack.Rows.Count <= 0)
            {
                return;
            }
            //存在退回商品
            else
            {
                //赠品无处理
                if (objNewMdlItem.LargessType != 0)
                {
                    // Largess lines and gift-token or stored-card lines are never repriced from a
                    // returned line.
                    return;
                }
                if (objNewMdlItem.IsGiftToken || objNewMdlItem.IsStoredCard)
                {
                    return;
                }
                
                double doneQty = 0;
                // Compute returns DBNull when no DoneBack row matches the item ID. Its string form
                // is empty, so doneQty stays 0.
                if (!DoneBack.Compute("Sum(Quantity)", "ItemID='" + objNewMdlItem.ItemID + "'").ToString().Equals(""))
                {
                    doneQty = Convert.ToDouble(DoneBack.Compute("Sum(Quantity)", "ItemID='" + objNewMdlItem.ItemID + "'"));
                }
                // Return quantities are stored negative, so the absolute value is tested. A total
                // of 0 means every matching return has already been consumed.
                if (Math.Abs(doneQty) <= 0)
                {
                    return;
                }
                else
                {
                    DataRow[] drs = DoneBack.Select("ItemID='" + objNewMdlItem.ItemID + "'");
                    if (drs == null || drs.Length <= 0)
                    {
                        return;
                    }
                    else
                    {
                        // DoneBack rows are taken in table order until one fully covers the sale
                        // line.
                        double qty = objNewMdlItem.Quantity;
                        //依次处理相同商品
                        foreach (DataRow dr in drs)
                        {
                            qty = objNewMdlItem.Quantity;
                            double doneBackQty = Convert.ToDouble(dr["Quantity"]);
                            // A row already consumed holds 0 and is skipped.
                            if (Math.Abs(doneBackQty) != 0)
                            {
                                //退回数不小于销售数：单品处理
                                if (Math.Abs(doneBackQty) >= qty)
                                {
                                    DataRow[] itemrow = ItemData.Select("GUID='" + dr["GUID"] + "'");
                                    objNewMdlItem.ItemRow["flotPrice"] = itemrow[0]["flotPrice"];
                                    objNewMdlItem.ItemRow["flotPromotionPloyPrice"] = itemrow[0]["flotPromotionPloyPrice"];
                                    objNewMdlItem.ItemRow["flotDiscountRate"] = itemrow[0]["flotDiscountRate"];
                                    objNewMdlItem.ItemRow["flotMoney"] = Tools.GetDblColumnValue(objNewMdlItem.ItemRow["flotPrice"]) * objNewMdlItem.Quantity;
                                    objNewMdlItem.ItemRow["flotDiscount"] = Tools.GetDblColumnValue(objNewMdlItem.ItemRow["flotQuotePrice"]) * objNewMdlItem.Quantity
                                        - Tools.GetDblColumnValue(objNewMdlItem.ItemRow["flotMoney"]);
                                    objNewMdlItem.FactSellMoney = Tools.GetDblColumnValue(objNewMdlItem.ItemRow["flotPrice"]) * objNewMdlItem.Quantity;
                                    objNewMdlItem.ItemRow["fchrPromotionID"] = itemrow[0]["fchrPromotionID"];
                                    objNewMdlItem.ItemRow["fchrPromotionPloyID"] = itemrow[0]["fchrPromotionPloyID"];
                                    objNewMdlItem.ItemRow["flotAccountReceivable"] = Tools.GetDblColumnValue(objNewMdlItem.ItemRow["flotQuotePrice"]) * objNewMdlItem.Quantity;
                                    // The price is locked so the matched return price cannot be
                                    // edited afterwards.
                                    objNewMdlItem.ItemRow["PriceCanBeModify"] = "否";
                                    objNewMdlItem.ItemRow["fbitSpecialShow"] = itemrow[0]["fbitSpecialShow"];                                    
                                    
                                    // The remaining unmatched return quantity stays negative. For
                                    // example, a return of -5 against a sale of 3 leaves -2 for
                                    // later sale lines.
                                    dr["Quantity"] = 0 - (Math.Abs(doneBackQty) - qty);
                                    // AcceptChanges commits the edited quantity in DoneBack.
                                    DoneBack.AcceptChanges();
                                    //退货单信息记录
                                    DataRow dr1 = DoneSale.NewRow();
                                    // DoneSale logs which sale line consumed the return, and with
                                    // what quantity.
                                    dr1["GUID"] = objNewMdlItem.GUID;
                                    dr1["ItemID"] = objNewMdlItem.ItemID;
                                    dr1["Quantity"] = objNewMdlItem.Quantity;
                                    DoneSale.Rows.Add(dr1);
                                    // The sale is fully covered, so no further return rows are
                                    // examined.
                                    break;
                                }
                                //销售数大于退回数：超出部分拆为新行，当前行按退回数处理
                                else
                                {

                                    // The sale exceeds the return. The surplus is split off as a
                                    // new appended row that keeps the original pricing. For
                                    // example, a sale of 5 against a return of -2 gives a new row
                                    // with quantity 3, while the current line is reduced to 2 and
                                    // repriced from the return.
                                    DataRow drItem = ItemData.NewRow();
                                    drItem.ItemArray = objNewMdlItem.ItemRow.ItemArray;
                                    drItem["GUID"] = Guid.NewGuid().ToString();
                                    drItem["flotQuantity"] = objNewMdlItem.Quantity - Math.Abs(doneBackQty);
                                    drItem["flotMoney"] = Tools.GetDblColumnValue(drItem["flotQuantity"]) * Tools.GetDblColumnValue(drItem["flotPrice"]);
                                    drItem["flotAccountReceivable"] = Tools.GetDblColumnValue(drItem["flotQuantity"]) * Tools.GetDblColumnValue(drItem["flotQuotePrice"]);
                                    // A fresh detail ID is given only when the copied row already
                                    // had one.
                                    if (!drItem["fchrRetailVouchDetailID"].ToString().Equals(""))
                                    {
                                        drItem["fchrRetailVouchDetailID"] = Guid.NewGuid().ToString();
                                    }

                                    ItemData.Rows.InsertAt(drItem, ItemData.Count);
                                    objNewMdlItem.Quantity = Math.Abs(doneBackQty);
                                    DataRow[] drAC = ItemData.Select("GUID='" + dr["GUID"].ToString() + "'");
                                    objNewMdlItem.ItemRow["flotPrice"] = drAC[0]["flotPrice"];
                                    objNewMdlItem.ItemRow["flotPromotionPloyPrice"] = drAC[0]["flotPromotionPloyPrice"];
                                    objNewMdlItem.ItemRow["flotDiscountRate"] = drAC[0]["flotDiscountRate"];
                                    objNewMdlItem.ItemRow["flotMoney"] = Tools.GetDblColumnValue(objNewMdlItem.ItemRow["flotPrice"]) * objNewMdlItem.Quantity;
                                    objNewMdlItem.ItemRow["flotDiscount"] = Tools.GetDblColumnValue(objNewMdlItem.ItemRow["flotQuotePrice"]) * objNewMdlItem.Quantity
                                        - Tools.GetDblColumnValue(objNewMdlItem.ItemRow["flotMoney"]);
                                    objNewMdlItem.ItemRow["fchrPromotionID"] = drAC[0]["fchrPromotionID"];
                                    objNewMdlItem.ItemRow["fchrPromotionPloyID"] = drAC[0]["fchrPromotionPloyID"];
                                    objNewMdlItem.ItemRow["flotAccountReceivable"] = Tools.GetDblColumnValue(objNewMdlItem.ItemRow["flotPrice"]) * objNewMdlItem.Quantity;
                                    objNewMdlItem.ItemRow["PriceCanBeModify"] = "否";
                                    objNewMdlItem.ItemRow["fbitSpecialShow"] = drAC[0]["fbitSpecialShow"];

                                    // This return row is now fully consumed, so later sale lines
                                    // skip it.
                                    dr["Quantity"] = 0;
                                    DoneBack.AcceptChanges();

                                    //退货单销售明细记录
                                    DataRow dr1 = DoneSale.NewRow();
                                    dr1["GUID"] = objNewMdlItem.GUID;
                                    dr1["ItemID"] = objNewMdlItem.ItemID;
                                    dr1["Quantity"] = objNewMdlItem.Quantity;
                                    DoneSale.Rows.Add(dr1);

                                    objNewMdlItem.ItemRow = ItemData.Rows[ItemData.Count - 1];//不加此行，价格更新正常，但保存之后的价格表现为退回时的价格，因为零售单正常的数据流为每一行修改后成为一个新对象存储，
                                    //不加会导致是在原记录上作修改，此块逻辑为临时增加记录，所有根本没有经过Update，所有的跟新操作都是操作objNewMdlItem，和itemRow，所以此行比较重要。不能借鉴此解决方法，一样逻辑不一定一样。
                                }

                            }//判断Math.Abs(Convert.ToDouble(dr["Quantity"]))!=0
                        }//foreach

                    }
                }
            }
        }

        #endregion
    }
}
