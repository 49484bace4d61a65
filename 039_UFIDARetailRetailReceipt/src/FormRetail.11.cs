/*
 * Handles item entry on the retail receipt form: it decides whether a row may be added or modified
 * under the current promotion, gift-item, return and promotion-group state, applies VIP and
 * discount-card discounts through the shared discount interface, and fills the voucher model from
 * the discount info nodes. It also hosts the item picker and promotion picker as embedded forms,
 * loads item categories and items from the database, and removes the categories that the receipt
 * template lists as hidden. SetItemDataByRow is the main add path: it inserts the picked row,
 * offers free items, runs the quantity and item discounts, then refreshes the display and totals.
 * Most methods share objItemData (the bill rows) and objMdlDisInfo, whose "折扣状态" attribute on the
 * "促销活动" node tells whether a promotion is in force. The picker must be created by ShowItemPicker
 * first, because UpdateItemPicker does nothing while frmItemPicker is null.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt
{

    partial class FormRetail
    {
        #region 商品入单时的判读
        /// <summary>
        /// 商品入单时的判读，添加赠品和换购品使用
        /// </summary>
        /// <param name="IsModify"></param>
        /// <param name="IsSaleState"></param>
        /// <param name="isDataErr"></param>
        /// <param name="objOldRow"></param>
        /// <param name="intCount"></param>
        /// <returns></returns>
        private bool ItemDistinguish(bool IsModify, bool IsSaleState, ref bool isDataErr, DataRow objOldRow, int intCount)
        {
            // Promotion state drives the first two branches: while it is on, an ordinary add or
            // modify is refused and the promotion is cancelled instead.
            bool flag = UFIDA.Retail.Common.Tools.GetBoolColumnValue(this.objMdlDisInfo.GetDisNodeAttributeValue(
                "促销活动", "折扣状态"));
            // Modifying a row while the promotion is on always returns false. A gift row only gets
            // a message (XGSP0007 when LargessType is below 3, XGSP0014 otherwise); any other row
            // makes the events object cancel the sale promotion.
            if (IsModify)
            {
                if (flag == true)
                {
                    this.refItem.Clear();
                    UFIDA.Retail.Discount.ModelItem objOldItem = objItemData[this.RowIndex];
                    if (objOldItem.IsLargess)
                    {
                        if (objOldItem.LargessType<3)
                        {
                            Discount.ItemData.MessageBox("修改商品", "XGSP0007");
                        }
                        else
                        {
                            Discount.ItemData.MessageBox("修改商品", "XGSP0014");
                        }                                                
                    }
                    else
                    {
                        this.objEvents.AutoCancelSalePromotion();
                    }
                    return false;
                }
            }

            // Adding an ordinary item while the promotion is on, outside gift or gift-token entry,
            // ends here. The row before RowIndex is read, each branch calls
            // AutoCancelSalePromotion, and false is returned.
            if (flag == true && !objItemData.IsAddLargesses && !objItemData.IsAddGiftToken)
            {
                this.refItem.Clear();
                int intIndex = this.RowIndex - 1;
                UFIDA.Retail.Discount.ModelItem objModelItem = objItemData[intIndex];
                if (objModelItem.IsLargess)
                {
                    if (intCount == 0)
                    {
                        if (objModelItem.LargessType != 3 && objModelItem.LargessType != 4)
                            objEvents.AutoCancelSalePromotion();
                        else
                            objEvents.AutoCancelSalePromotion();
                    }
                    else
                    {
                        if (objModelItem.LargessType != 3 && objModelItem.LargessType != 4)
                            objEvents.AutoCancelSalePromotion();
                        else
                            objEvents.AutoCancelSalePromotion();
                    }
                }
                else
                {
                    objEvents.AutoCancelSalePromotion();
                }
                return false;
            }
            
            // During gift entry, LargessesFree for the previous row's LargessID decides whether
            // another gift may be added, but only when its LargessType is below 3. A type of 3 or
            // more falls through to the sale and return checks below.
            if (this.objItemData.IsAddLargesses)
            {
                int intIndex = this.RowIndex - 1;
                Discount.ModelItem objModelItem = objItemData[intIndex];
                if (objModelItem.LargessType < 3)
                {
                    if (!objItemData.LargessesFree(objModelItem.LargessID))
                    {
                        this.refItem.Clear();
                        this.SetRefItemFocus();
                        // isDataErr is passed by ref so the caller can tell a refused gift apart
                        // from a plain false result.
                        isDataErr = true;
                        return false;
                    }
                    return true;
                }
            }

            // The gift-token check runs only when gift entry is off, so gift entry takes
            // precedence when both flags are set.
            if (objItemData.IsAddGiftToken && !objItemData.IsAddLargesses)
            {
                int intIndex = this.RowIndex - 1;
                Discount.ModelItem objModelItem = objItemData[intIndex];
                if (!objItemData.GiftTokenFree(objModelItem.LargessID))
                {
                    this.refItem.Clear();
                    this.SetRefItemFocus();
                    isDataErr = true;
                    return false;
                }
                return true;
            }
            // The old row's quantity sign separates sold lines (positive) from returned lines
            // (negative) on a sale bill.
            double dblOldCount = Tools.GetDblColumnValue(objOldRow["flotQuantity"]);
            if (IsSaleState == true)
            {
                // On a sale bill, a line with negative quantity cannot be modified. For example,
                // an old flotQuantity of -2 gives message XGSP0003.
                if (IsModify == true && dblOldCount < 0)
                {
                    this.refItem.Clear();
                    Discount.ItemData.MessageBox("修改商品", "XGSP0003");
                    return false;
                }
            }
            // 退货单，只能修改或删除退货商品
            if (IsSaleState == false)
            {
                if (IsModify == true)
                {
                    this.refItem.Clear();
                    Discount.ItemData.MessageBox("修改商品", "XGSP0004");
                    return false;
                }
            }
            //商品组修改时的分支处理
            bool isPG = objItemData[this.RowIndex].IsPromotionGroup;
            // Inside a promotion group only modifications are refused, with XGSP0009 when
            // IsEndPromotionGroup is true and XGSP0005 otherwise. An add passes through to true in
            // both cases.
            if (isPG)
            {
                bool isEnd = objItemData.IsEndPromotionGroup(RowIndex);
                //添加、修改时如果光标在参与商品部分内，不准修改
                if (isEnd)
                {
                    if (IsModify)
                    {
                        this.refItem.Clear();
                        Discount.ItemData.MessageBox("修改商品", "XGSP0009");
                        return false;
                    }
                }
                //添加时如果光标在参与活动的商品部分内，不准添加
                if (!isEnd)
                {
                    if (IsModify)
                    {
                        this.refItem.Clear();
                        Discount.ItemData.MessageBox("修改商品", "XGSP0005");
                        return false;
                    }
                }
            }
            return true;
        }
        #endregion

        #region 判断是否结束赠品或换购品
        /// <summary>
        /// 判断是否结束赠品或换购品
        /// </summary>
        /// <returns></returns>
        private bool IsEndLargesses()
        {
            // Returns true when no promotion is in force. With a promotion on, it returns false
            // while gifts are still being added or while IsLargessesQuantity is false, and true
            // once both are settled.
            bool flag = UFIDA.Retail.Common.Tools.GetBoolColumnValue(this.ModelDisInfo.GetDisNodeAttributeValue(
               "促销活动", "折扣状态"));
            if (!flag)
            {
                return true;
            }
            if (objItemData.IsAddLargesses)
            {                
                return false;                
            }
            if (!objItemData.IsLargessesQuantity)
            {                
                return false;                
            }
            return true;
        }
        #endregion

        #region 促销平台操作调用
        /// <summary>
        /// 商品处理与促销平台通讯
        /// </summary>
        /// <param name="objNewMdlItem">商品行集合</param>
        /// <param name="objMdlDisInfo">促销折扣参数</param>
        /// <param name="objIDiscount">折扣计算接口</param>
        /// <returns>折扣计算结果</returns>
        public bool DisItemOperation(ref UFIDA.Retail.Discount.ModelItem objNewMdlItem,
            ref UFIDA.Retail.Discount.ModelDiscountInfo objMdlDisInfo, UFIDA.Retail.Discount.IDiscount objIDiscount)
        {
            // blnFlag keeps the result of the last ItemDiscount call made. If neither discount
            // applies it stays false; if both run, the discount-card result replaces the VIP
            // result.
            bool blnFlag = false;
            XmlNodeList xmlNodeList = objMdlDisInfo.DisXmlNode.ChildNodes;
            if (Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue(
                "VIP折扣", "折扣状态")))
            {
                // Before each call, the node is marked "是新商品" and DiscountName is set from the
                // node's "名称", so ItemDiscount can tell which discount it is computing.
                objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "是新商品", "True");
                string strDiscountName = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue(
                "VIP折扣", "名称"));
                objMdlDisInfo.DiscountName = strDiscountName;
                blnFlag = objIDiscount.ItemDiscount(ref objNewMdlItem, ref objMdlDisInfo);                                                        
            }
            // When the bill has a fintSaleType column and this row's value is "2", the discount
            // card applies whatever the quantity sign. Otherwise it needs a positive quantity, so
            // a line with quantity -1 gets no card discount.
            if (ItemData.Columns.Contains("fintSaleType") && Tools.GetStringColumnValue(objNewMdlItem.ItemRow["fintSaleType"]) == "2")
            {
                // Both card branches also require a row outside any promotion group, a sale (not
                // return) bill, and an enabled discount card.
                if (!objNewMdlItem.IsPromotionGroup &&
                    Discount.ItemData.IsSaleState &&
                    Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue(
                    "折扣卡", "折扣状态")))
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("折扣卡", "是新商品", "True");
                    string strDiscountName = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue(
                        "折扣卡", "名称"));
                    objMdlDisInfo.DiscountName = strDiscountName;
                    blnFlag = objIDiscount.ItemDiscount(ref objNewMdlItem, ref objMdlDisInfo);                    
                }
            }
            else
            {
                if (!objNewMdlItem.IsPromotionGroup &&
                                objNewMdlItem.Quantity > 0 &&
                                Discount.ItemData.IsSaleState &&
                                Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue(
                    "折扣卡", "折扣状态")))
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("折扣卡", "是新商品", "True");
                    string strDiscountName = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue(
                        "折扣卡", "名称"));
                    objMdlDisInfo.DiscountName = strDiscountName;
                    blnFlag = objIDiscount.ItemDiscount(ref objNewMdlItem, ref objMdlDisInfo);                    
                }
            }
            return blnFlag;
        }
        #endregion

        #region 判断是否显示赠品开窗
        /// <summary>
        /// Reads Root/FreeItemForm from the form's xmlDoc. A missing node gives false, a node
        /// without IsShow gives true, and otherwise the IsShow attribute is parsed.
        /// </summary>
        public bool IsShowFreeItemForm()
        {
            bool isShow = false;
            XmlNode node = this.xmlDoc.SelectSingleNode("Root/FreeItemForm");
            if (node != null)
            {
                XmlAttribute attr = node.Attributes["IsShow"];
                if (attr != null)
                {
                    isShow = UFIDA.Retail.Common.Tools.GetBoolColumnValue(attr.Value);
                }
                else
                {
                    isShow = true;
                }
            }
            return isShow;
        }
        #endregion
        #region 选赠开窗

        /// <summary>
        /// The free-item dialog opens modally, owned by this form, only when it is enabled and
        /// InitForm succeeds. It is disposed either way.
        /// </summary>
        public void InputFreeItems(DataRow objRow)
        {
            bool isShow = IsShowFreeItemForm();
            if (isShow)
            {
                frmFreeItems objForm = new frmFreeItems();
                objForm.ParentFormRetail = this;
                objForm.PresellState = this.objItemData.PresellState;
                objForm.itemData = this.ItemData;
                objForm.ParentRow = objRow;
                if (objForm.InitForm())
                    objForm.ShowDialog(this);
                objForm.Dispose();
            }
        }
        #endregion

        #region 单品促销调用
        /// <summary>
        /// 输入修改数量
        /// </summary>
        /// <returns></returns>
        public bool InputModifyQuantity(ref Discount.ModelItem objModelItem)
        {            
            // The discount routine is chosen by name on the shared objMdlDisInfo. DisItemOperation
            // sets its own name afterwards.
            objMdlDisInfo.DiscountName = "ModifyQuantity";
            return objIDiscount.ItemDiscount(ref objModelItem, ref objMdlDisInfo);
        }
        #endregion

        private void LargessAreaSQLChangedHandler(object sender, EventArgs e)
        {
            // The sender's text is lowercased and the view prefix removed before it becomes the
            // picker's item range. For example, "ViewItemForSale.fbitSpecial=1" becomes
            // "fbitspecial=1".
            this.frmItemPicker.CustomItemRange = sender.ToString().ToLower().Replace("viewitemforsale.", "");
        }

        /// <summary>
        /// 商品类别数据集--选取商品窗口
        /// </summary>
        public DataSet DSTypeItem
        {
            // The setter only stores the dataset. ShowItemPicker hands it to a newly created
            // picker, and UpdateItemPicker restores it when no filter applies.
            set { this.objDsTypeItem = value; }
            get { return this.objDsTypeItem; }
        }
        public UFrmItemPicker FrmItemPicker
        {
            get
            {
                return this.frmItemPicker;
            }
        }
        /// <summary>
        /// On touch panels the embedded picker is raised on focus and lowered on focus loss;
        /// elsewhere these handlers do nothing.
        /// </summary>
        private void frmItemPicker_GotFocus(object sender, EventArgs e)
        {
            if (!Common.SysPara.GetBoolean("IsTouchPanel"))
            {
                return;
            }
            this.frmItemPicker.BringToFront();
        }
        private void frmItemPicker_LostFocus(object sender, EventArgs e)
        {
            if (!Common.SysPara.GetBoolean("IsTouchPanel"))
            {
                return;
            }
            this.frmItemPicker.SendToBack();
        }
        /// <summary>
        /// The picker is created once and kept, so its event handlers are attached only once.
        /// TopLevel must be false before a Form can be added to another control's Controls
        /// collection.
        /// </summary>
        public void ShowItemPicker()
        {
            if (frmItemPicker == null)
            {
                frmItemPicker = new UFrmItemPicker();
                frmItemPicker.formRetail = this;
                frmItemPicker.DSTypeItem = objDsTypeItem;
                frmItemPicker.FillControl += new CustomEventHandler(refItem_FillControl);
                frmItemPicker.SelectOpenning += new CustomEventHandler(refItem_SelectFormOpenning);
                frmItemPicker.TopLevel = false;
                frmItemPicker.Dock = DockStyle.Fill;               
                frmItemPicker.Height = groupItemPicker.Height;
                frmItemPicker.Width = groupItemPicker.Width;
                groupItemPicker.Controls.Add(frmItemPicker);
                frmItemPicker.Show();
            }
        }
        /// <summary>
        /// The promotion picker is created lazily. Its static selector's list is initialised and
        /// its two delegates attached only on first creation, so repeat calls add no duplicate
        /// handlers.
        /// </summary>
        public void ShowPromotionPicker()
        {
            if (frmPromotionPicker == null)
            {
                frmPromotionPicker = new UFIDA.Retail.Discount.UFrmPromotionPicker();
                frmPromotionPicker.TopLevel = false;
                frmPromotionPicker.Height = PromotionSelect.Height;
                frmPromotionPicker.Width = PromotionSelect.Width;
                frmPromotionPicker.FormBorderStyle = FormBorderStyle.None;
                PromotionSelect.Controls.Add(frmPromotionPicker);                                         
                frmPromotionPicker.Show();
                UFIDA.Retail.Discount.UFrmPromotionPicker.objSelectPromotionPloy.InitPromotionList();
                UFIDA.Retail.Discount.UFrmPromotionPicker.objSelectPromotionPloy.click_PromotionCheckDelegate += new UFIDA.Retail.Discount.SelectPromotionPloy.Click_PromotionCheckDelegate(objSelectPromotionPloy_click_PromotionCheckDelegate);
                UFIDA.Retail.Discount.UFrmPromotionPicker.objSelectPromotionPloy.click_PromotionExecDelegate += new UFIDA.Retail.Discount.SelectPromotionPloy.Click_PromotionExecDelegate(objSelectPromotionPloy_click_PromotionExecDelegate);
            }                
        }
        /// <summary>
        /// 执行促销活动
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        /// <returns></returns>
        private bool objSelectPromotionPloy_click_PromotionCheckDelegate(object sender, EventArgs e)
        {
            // Only acts while the promotion tab is selected. With the promotion off, or with the
            // pending-check flag set, it clears the flag, runs "SalesPromotion", and returns false
            // when CancelAllExecPromotion is set. With the promotion on and a VIP-point sale it
            // returns false; every other case returns true.
            if (tabControlRight.SelectedTab == tabPromotion)
            {
                bool flag = Tools.GetBoolColumnValue(this.objMdlDisInfo.GetDisNodeAttributeValue(
                   "促销活动", "折扣状态"));
                if (!flag || RetailBillEvents.isDoChedkPromotion)
                {
                    RetailBillEvents.isDoChedkPromotion = false;
                    this.RetailBillEvents.ItemDiscount("SalesPromotion");
                    if (CancelAllExecPromotion)
                    {
                        return false;
                    }
                }
                else if (flag && IsSaleByVipPoint)
                {
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// 手动执行活动
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void objSelectPromotionPloy_click_PromotionExecDelegate(object sender, EventArgs e)
        {
            // After the manual run, if the selector still exists and HasPresent is false, the
            // selector is activated and its grid focused.
            this.RetailBillEvents.ItemDiscount("SalesPromotion_Exec");
            if (UFIDA.Retail.Discount.UFrmPromotionPicker.objSelectPromotionPloy != null
                && UFIDA.Retail.Discount.UFrmPromotionPicker.objSelectPromotionPloy.HasPresent==false)
            {
                UFIDA.Retail.Discount.UFrmPromotionPicker.objSelectPromotionPloy.Activate();
                UFIDA.Retail.Discount.UFrmPromotionPicker.objSelectPromotionPloy.SetdgSelectFocus();
            }
        }
        public void UpdateItemType(DataSet dtSource)
        {
            // The receipt template is resolved under the DataPath system parameter. A missing file
            // throws FileNotFoundException before any row is touched.
            string strTempPath = string.Format(@"{0}\xml\Receipt\单据_零售单模板.xml", Tools.GetStringSysPara("DataPath"));
            strTempPath = Tools.GetTemplateFileFullName(strTempPath);
            if (!System.IO.File.Exists(strTempPath))
            {
                throw new System.IO.FileNotFoundException(strTempPath);
            }
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.Load(strTempPath);
            // The Value attribute is uppercased and placed verbatim inside an IN clause, so it
            // must already be a comma-separated list of quoted IDs. For example, 'a','b' gives
            // "1=1 AND fchrItemTypeID in ('A','B')".
            XmlNode nodeType = xmlDoc.DocumentElement.SelectSingleNode("/Root/NoDisplayItemType");
            string strItemTypeId = string.Empty;
            DataRow[] drs = new DataRow[0];
            if (nodeType != null)
            { strItemTypeId = Tools.GetStringAttribute(nodeType as XmlElement, "Value").ToUpper(); }
            
            string sqlFliter = "1=1";
            if (!string.IsNullOrEmpty(strItemTypeId))
            {
                sqlFliter += string.Format(" AND fchrItemTypeID in ({0})", strItemTypeId);
                drs = dtSource.Tables[0].Select(sqlFliter);         

                bool isFirstEnd = false;
                int level = 0;
                bool isDelete = false;
                // With no matching categories the method returns before AcceptChanges, leaving the
                // table unchanged.
                if (drs.Length == 0)
                {
                    return;
                }
                // IDs are collected first, and each ID then scans the whole table in row order,
                // which is taken as tree order with children directly after their parent.
                List<string> objlist = new List<string>();
                foreach (DataRow dr in drs)
                {
                    string drID = dr["fchrItemTypeID"].ToString();
                    objlist.Add(drID);
                }
                foreach (string drID in objlist)
                {
                    foreach (DataRow dr in dtSource.Tables[0].Rows)
                    {
                        // Rows already marked Deleted are skipped because their fields can no
                        // longer be read normally.
                        if (dr.RowState != DataRowState.Deleted)
                        {
                            if (dr["fchrItemTypeID"].ToString() == drID.ToString())
                            {
                                // When the deleted category is not a leaf (fbitEnd false), the
                                // rows that follow at a deeper fintLevel are lifted one level
                                // instead of being removed. For example, parent at level 1,
                                // children at 2 and grandchild at 3 become 1 and 2, and the next
                                // row at level 1 or shallower clears isDelete.
                                isFirstEnd = Tools.GetBoolColumnValue(dr["fbitEnd"]);
                                if (!isFirstEnd)
                                    isDelete = true;
                                else
                                    isDelete = false;
                                level = Tools.GetIntColumnValue(dr["fintLevel"]);
                                dr.Delete();
                            }
                            else
                            {
                                if (isDelete && Tools.GetIntColumnValue(dr["fintLevel"]) > level)
                                {
                                    dr["fintLevel"] = Tools.GetIntColumnValue(dr["fintLevel"]) - 1;
                                }
                                else
                                {
                                    isDelete = false;
                                }
                            }
                        }
                    }
                }
                // AcceptChanges removes the rows marked Deleted and commits the level changes.
                dtSource.Tables[0].AcceptChanges();
            }
        }
        //根据条件重新加载可用商品类别
        public void UpdateItemPicker(bool isRefresh)
        {
            // Does nothing until ShowItemPicker has created the picker.
            if (this.frmItemPicker == null) return;
            // A non-empty ItemRangeSQL takes precedence over ParentCondition. When neither is set,
            // the outer else restores the default dataset.
            if (!ItemData.ItemRangeSQL.Equals("") || !string.IsNullOrEmpty(this.refItem.ParentCondition))
            {
                DataSet dtbTypeAndItem = new DataSet();
                StringBuilder sqlTypeAndItem = new StringBuilder();
                //1、模糊查询计算处理

                if (!ItemData.ItemRangeSQL.Equals(""))
                {
                    // Each query batch returns two result sets: procGetItemType fills Tables[0]
                    // with categories, which UpdateItemType prunes, and the SELECT fills the
                    // items. Items are kept only when enabled, saleable, and either the
                    // IsPoolEnabled setting is 1 or ftinItemModel is above 0.
                    sqlTypeAndItem.Append("exec procGetItemType;");
                    sqlTypeAndItem.Append(" SELECT ftinItemModel,fchrItemType,cast(a.fchrItemID as varchar(50)) as fchrItemID,fchrItemCode,fchrAddCode,fchrItemName,fchrQuarter,fchrSpec,fchrYear,fbitSpecial,fintValidDays,fchrProducingArea,flotQuotePrice,dbo.f_GetPy(fchrItemName) as fchrPYCode");
                    sqlTypeAndItem.Append(" FROM Item a WITH(NOLOCK) INNER JOIN ItemType b ON a.fchrItemTypeID = b.fchrItemTypeID WHERE fbitNoUsed=0 AND fbitCanSale=1 AND ((SELECT TOP 1 fchrValue FROM setting WHERE fchrcode='IsPoolEnabled')=1 OR ftinItemModel >0) "
                        + " And " + ItemData.ItemRangeSQL.Replace("viewitemforsale.", "") + " ORDER By b.fchrItemType,fchrItemName;");
                }
                else if (!string.IsNullOrEmpty(this.refItem.ParentCondition) && this.refItem.ParentCondition.IndexOf("fchrPromotionID", StringComparison.CurrentCultureIgnoreCase) >= 0)
                {
                    sqlTypeAndItem.Append("exec procGetItemType;");
                    // ParentCondition is echoed as the first column with single quotes doubled, so
                    // it stays a valid string literal while also serving as the WHERE clause.
                    sqlTypeAndItem.Append(" SELECT '" + this.refItem.ParentCondition.Replace("'", "''") + "' AS fchrPromotionID,ftinItemModel,fchrItemType,cast(fchrItemID as varchar(50)) as fchrItemID,fchrItemCode,fchrAddCode,fchrItemName,fchrQuarter,fchrSpec,fchrYear,fbitSpecial,fintValidDays,fchrProducingArea,flotQuotePrice,dbo.f_GetPy(fchrItemName) as fchrPYCode");
                    sqlTypeAndItem.Append(" FROM ViewItemForPromotion WHERE " + this.refItem.ParentCondition + " ORDER By fchrItemType,fchrItemName;");
                }
                // The buffer is empty only when ParentCondition is set but does not mention
                // fchrPromotionID. In that case the default dataset returns, and btnCommonly is
                // clicked only on a refresh with IsAutomaticClosePG set.
                if (sqlTypeAndItem.Length > 0)
                {
                    dtbTypeAndItem = Utility.SqlAccess.ExecuteDataset(Common.SysPara.ConnectionString, CommandType.Text, sqlTypeAndItem.ToString());
                    if (dtbTypeAndItem != null)
                    {
                        UpdateItemType(dtbTypeAndItem);
                        frmItemPicker.DSTypeItem = dtbTypeAndItem;                                              
                        frmItemPicker.btnCommonly.PerformClick();
                    }
                }
                else
                {
                    frmItemPicker.DSTypeItem = objDsTypeItem;
                    if (isRefresh && UFIDA.Retail.RetailReceipt.RetailBillEvents.IsAutomaticClosePG)
                    {
                        frmItemPicker.btnCommonly.PerformClick();
                    }
                }
            }
            else
            {
                frmItemPicker.DSTypeItem = objDsTypeItem;
            }
        }

        public void UpdateItemPicker()
        {
            // Same as a call with isRefresh false, so the no-query branch never clicks
            // btnCommonly.
            UpdateItemPicker(false);
        }

        //得到商品类别及类别下所有商品
        private DataSet GetTypeAndAllItem()
        {
            // Any exception is logged, not thrown. The caller then gets an empty DataSet if the
            // query failed, or an unpruned one if the template step threw after the query
            // succeeded.
            DataSet dtbTypeAndItem = new DataSet();
            try
            {
                StringBuilder sqlTypeAndItem = new StringBuilder();
                sqlTypeAndItem.Append("exec procGetItemType;");
                sqlTypeAndItem.Append(" SELECT ftinItemModel,fchrItemType,cast(a.fchrItemID as varchar(50)) as fchrItemID,fchrItemCode,fchrAddCode,fchrItemName,fchrQuarter,fchrSpec,fchrYear,fbitSpecial,fintValidDays,fchrProducingArea,flotQuotePrice,dbo.f_GetPy(fchrItemName) as fchrPYCode");
                sqlTypeAndItem.Append(" FROM Item a WITH(NOLOCK) INNER JOIN ItemType b ON a.fchrItemTypeID = b.fchrItemTypeID WHERE fbitNoUsed=0 AND fbitCanSale=1 AND ((SELECT TOP 1 fchrValue FROM setting WHERE fchrcode='IsPoolEnabled')=1 OR ftinItemModel >0) ORDER By b.fchrItemType,fchrItemName;");
                dtbTypeAndItem = Utility.SqlAccess.ExecuteDataset(Common.SysPara.ConnectionString, CommandType.Text, sqlTypeAndItem.ToString());
                UpdateItemType(dtbTypeAndItem);
            }
            catch (Exception ex)
            {
                Logger.Write(ex.ToString());               
            }            
            return dtbTypeAndItem;
        }

        public void RefreshItemPickerByStyle(bool isResetItemHeight)
        {
            InitItemDock();
        }
        #region 停用过渡的方案
        private void myGridView_CurrentCellChanged(object sender, EventArgs e)
        {
            // Errors while showing bill information are ignored so cell navigation keeps working.
            try
            {
                ShowRetailInfo();//单据信息
            }
            catch
            {
            }
        }
        private void myGridView_SelectionChanged(object sender, EventArgs e)
        {
            try
            {

                #region 停用过渡的方案 先修改数量 再修改现价
                // flag is false when a later info page was showing, and it is passed to
                // ShowItemInfo. The paging state is then reset for the new row.
                bool flag = true;
                if (this.ItemInfoPageNum > 0)
                    flag = false;

                this.ItemInfoPageNum = 0;
                this.LineCount = 0;
                this.isLastInfoPage = false;
                this.isInit = true;
                if (myGridView.SelectedRows.Count != 0)
                {
                    if(myGridView.SelectedRows[0].Index.Equals(((DataTable)objItemData).Rows.Count - 1))
                    {}
                    // A blank first cell, outside item filling, shows the initial info panel and
                    // skips the rest.
                    if (myGridView.SelectedRows[0].Cells[0].Value.ToString().Equals("") && !isFillItem)
                    {
                        ShowInitItemInfo();

                        return;
                    }
                    if (UFIDA.Retail.Common.Tools.GetBoolSysPara("IsItemPicDownload"))
                    {
                        ShowItemImage();
                    }

                    ShowItemInfo(flag);

                    RowEditPanel.Visible = false;
                    // Visible grid lines are (Height - 24) / 39 rounded down. For example, a
                    // height of 414 gives 390 / 39 = 10 lines.
                    GridViewLineCount = Convert.ToInt32(Math.Floor((myGridView.Height - 24) / 39.0));
                    Discount.ModelItem objModelItem = ItemData[RowIndex];
                    // The quantity control follows the selected row, but only for rows that carry
                    // an item ID.
                    if (objModelItem != null && !string.IsNullOrEmpty(objModelItem.ItemID) && this.uc3 != null)
                    {
                        this.uc3.ControlValue = objModelItem.Quantity.ToString();
                    }
                }
                #endregion
            }
            catch (Exception ex)
            {
                Logger.WriteLine("myGridView_SelectionChanged异常：" + ex.ToString());
            }            
        }
        public void SetModelRetailVouch()
        {
            // Totals are recalculated before the smoothing amount and other bill values are copied
            // into the voucher.
            objItemData.DataTotals();
            
            objMdlRetailVouch.VipCardCode = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue(
                "VIP折扣", "VIP卡号"));
            objMdlRetailVouch.VipLevel = Tools.GetIntColumnValue(objMdlDisInfo.GetDisNodeAttributeValue(
                "VIP折扣", "VIP等级"));
            objMdlRetailVouch.vipdiscountrate = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue(
                "VIP折扣", "VIP等级"));
            objMdlRetailVouch.vipConsumerID = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "VipConsumerID"));
            objMdlRetailVouch.VIPCardClassID = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "VipCardClassID"));

            objMdlRetailVouch.DiscountCardCode = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue(
                "折扣卡", "折扣卡号"));
            objMdlRetailVouch.DiscountCardRate = Tools.GetDblColumnValue( objMdlDisInfo.GetDisNodeAttributeValue("折扣卡", "折扣率"));
            objMdlRetailVouch.DiscountCardNo = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("折扣卡", "折扣卡卡号"));
            objMdlRetailVouch.EffaceMoney = objItemData.EffaceMoneyTotal;
            // The activity ID list is rebuilt from the bill rows each time. Rows carrying A1, B2,
            // A1 give "A1,B2", and no promotion rows give an empty value.
            DataRow[] drs = ItemData.Select("IsNull(fchrPromotionPloyID,'')<>''");
            if (drs == null || drs.Length == 0)
            {
                objMdlDisInfo.SetDisNodeAttributeValue(
                    "促销活动", "活动ID", "");
            }
            else
            {
                string sValue = "";                
                foreach (DataRow drow in drs)
                {
                    if (!string.IsNullOrEmpty(drow["fchrPromotionPloyID"].ToString()))
                    {
                        if (sValue.Length > 0)
                        {
                            if (sValue.IndexOf(drow["fchrPromotionPloyID"].ToString()) == -1)
                            {
                                sValue = sValue + ',' + drow["fchrPromotionPloyID"].ToString();
                            }
                        }
                        else
                        {
                            sValue = sValue + drow["fchrPromotionPloyID"].ToString();
                        }
                    }
                }
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "活动ID", sValue);                
            }
           
            // Both voucher properties read back the same node value that was just written.
            objMdlRetailVouch.PromotionPloyID = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue(
                "促销活动", "活动ID"));
            objMdlRetailVouch.PromotionPloyIDList = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue(
                "促销活动", "活动ID"));
            objMdlRetailVouch.ItemModel = objItemData.ItemModel;
            objMdlRetailVouch.Date = Tools.CreateBillDate();
            objMdlRetailVouch.PlanShipmentDate = this.objItemData.PlanShipmentDate;
            objMdlRetailVouch.Memo = this.objItemData.Memo;

            int intReceiveMethod;
            intReceiveMethod = Tools.GetIntSysPara("ReceiveMethod");

            // Presale states come in pairs (1,2), (3,4) and (5,6). ReceiveMethod 2 selects the
            // even member and any other method the odd one, so state 1 with method 2 becomes 2.
            // States outside 0 to 6 leave the voucher value unchanged.
            switch (objItemData.PresellState)
            {
                case 0:
                    objMdlRetailVouch.PresellState = 0;//正常销售
                    break;
                case 1:
                case 2:
                    if (intReceiveMethod == 2)
                    {
                        objMdlRetailVouch.PresellState = 2;
                    }
                    else
                    {
                        objMdlRetailVouch.PresellState = 1;
                    }
                    break;
                case 3:
                case 4:
                    if (intReceiveMethod == 2)
                    {
                        objMdlRetailVouch.PresellState = 4;
                    }
                    else
                    {
                        objMdlRetailVouch.PresellState = 3;
                    }
                    break;
                case 5:
                case 6:
                    if (intReceiveMethod == 2)
                    {
                        objMdlRetailVouch.PresellState = 6;
                    }
                    else
                    {
                        objMdlRetailVouch.PresellState = 5;
                    }
                    break;
            }
        }
        public void iniModelRetailVouch()
        {
            // Resets the VIP, discount-card, smoothing and promotion fields, with a card rate of
            // 100 and item model 1, and sets the date to now. Fields not listed here, such as the
            // consumer ID or memo, keep their values.
            this.ModelRetailVouch.VipCardCode = "";
            this.ModelRetailVouch.VipLevel = 0;
            this.ModelRetailVouch.vipdiscountrate = "";
            this.ModelRetailVouch.DiscountCardRate = 100;
            this.ModelRetailVouch.DiscountCardCode = "";
            this.ModelRetailVouch.DiscountCardNo = "";
            this.ModelRetailVouch.EffaceMoney = 0;
            this.ModelRetailVouch.PromotionPloyID = "";
            this.ModelRetailVouch.ItemModel = 1;
            this.ModelRetailVouch.Date = DateTime.Now;
        }
        #endregion

        /// <summary>
        /// 是否允许开窗
        /// </summary>
        /// <returns></returns>

        public bool CanOpen()
        {
            // A new operator instance is created on every call, and its settlement-style check is
            // the answer.
            GatheringReceipt.CommonForRMOperator orm = new UFIDA.Retail.GatheringReceipt.CommonForRMOperator();
            return orm.SettleStyleCheckable();
        }

        public bool ShowHelp
        {
            get
            {
                return showHelp;
            }
            set
            {
                showHelp = value;
            }
        }

        public RetailBillEvents RetailBillEvents
        {
            // The same objEvents instance that ItemDistinguish uses to cancel promotions.
            get { return objEvents; }
            set { objEvents = value; }
        }

        public void SetItemDataByRow(DataRow objRow)
        {
            UFIDA.Retail.Discount.ModelItem modelItem = new UFIDA.Retail.Discount.ModelItem();
            bool isInterpolate = false;
            int rowIndex;
            bool isShow;
            // isInterpolate is true when RowIndex is not past the last row of a non-empty bill,
            // meaning the new item goes in mid-list.
            if (!objItemData.Count.Equals(RowIndex) && objItemData.Count > 0)
            {
                isInterpolate = true;
            }

            isShow = UFIDA.Retail.Discount.ItemData.IsSaleState;
            rowIndex = RowIndex;
            ((DataTable)objItemData).NewRow();
            if (isInterpolate)
            {
                DataRow dr = ((DataTable)objItemData).Rows[rowIndex];
            }
            XmlNode mNode = xmlDoc.SelectSingleNode("Root/录入区/商品填充事件");
            #region 检验是否和开窗前商品类型一致
            // The picked item's 商品模式 must match the bill's ItemModel. Mode 2 always passes, and an
            // insert into a one-row bill skips the check. With a bill in mode 1, a pick in mode 3
            // shows XGSP0011 and stops; a pick in mode 1 on a mode-3 bill shows XGSP0010.
            if (ItemData.Count > 0)
            {
                if (!isInterpolate || !ItemData.Count.Equals(1))
                {
                    int modelType = Tools.GetIntColumnValue(objRow["商品模式"]);
                    if (modelType != 2 && !modelType.Equals(ItemData.ItemModel))
                    {
                        if (modelType.Equals(1))
                            Discount.ItemData.MessageBox("修改商品", "XGSP0010");
                        else
                            Discount.ItemData.MessageBox("修改商品", "XGSP0011");
                        return;
                    }
                }
            }
            #endregion
            // If InsertByRow fails, the entry box is cleared and message CXCH0012 is shown, and no
            // discount or display step runs.
            if (!InsertByRow(rowIndex, objRow, mNode, ref modelItem))
            {
                this.refItem.Clear();
                Discount.ItemData.MessageBox("促销组合", "CXCH0012");
                return;
            }

            DataRow drNew = ((DataTable)objItemData).Rows[rowIndex];
            DiplayTotal();
            //选赠计算
            drNew = UFIDA.Retail.Discount.DiscountData.FillItemFree(drNew);
            if (!objItemData.CheckFreeDatas(modelItem, true))
            {
                InputFreeItems(drNew);
                modelItem = objItemData.Update(drNew, rowIndex);
            }
            // The quantity discount runs when AutoJumpNextLine is set or the bill is a return
            // bill.
            if (Tools.GetBoolSysPara("AutoJumpNextLine") || !isShow)
            {
                InputModifyQuantity(ref modelItem);
            }
            //商品录入操作,享受促销活动
            DisItemOperation(ref modelItem, ref objMdlDisInfo, objIDiscount);
            
            ShowDisplay(0);//有折扣影响后的结果显示
            myGridView.SelectLastRow();
            
            
            refItem.Clear();
            SetRefItemFocus();
            bool blnIsDis=Tools.GetBoolColumnValue(this.objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
            // With a promotion on, the insert is recorded as a gift or a gift token according to
            // the entry mode in force.
            if (blnIsDis)
            {
            if (objItemData.IsAddLargesses)
            {
                objItemData.SetLargessInsert();
            }
            else if (objItemData.IsAddGiftToken)
            {
                objItemData.SetGiftTokenInsert();
            }
            }
            // Returned lines (negative quantity) are also logged in DoneBack by GUID, quantity and
            // item ID.
            if (modelItem.Quantity < 0)
            {
                DataRow returnItemRow = this.DoneBack.NewRow();
                returnItemRow["GUID"] = modelItem.ItemRow["GUID"];
                returnItemRow["Quantity"] = modelItem.ItemRow["flotQuantity"];
                returnItemRow["ItemID"] = modelItem.ItemRow["fchrItemID"];
                this.DoneBack.Rows.Add(returnItemRow);
            }
            setItemPrice(modelItem);
            //自动按批次拆分行 
            if (SysPara.GetBoolean("AutoSpiltByBatch"))
            {
                setItemBatchProductDate(modelItem, false);
            }
            if (modelItem.Quantity < 0)
            {
                this.myGridView.Invalidate();
            }
            SetStateDiplayTotal();
        }

        /// <summary>
        /// 启动后台工作
        /// </summary>
        public void StartBackWorker()
        {
            //如果是触摸屏，就不能先加载“商品类别与商品窗口”了，否则会导致光标丢失焦点
            if (Common.SysPara.GetBoolean("IsTouchPanel"))
            {
                return;
            }

            // First call: a loader image is centred on the form and the worker started. For an
            // 800x600 form it sits at (305, 293). BackgroundWorker throws if RunWorkerAsync is
            // called while it is still busy, so a second call before completion must be avoided.
            if (!workerDone)
            {
                picAnimation = new PictureBox();
                picAnimation.Size = new Size(190, 14);
                picAnimation.Image = Properties.Resources.Loader0;
                picAnimation.BorderStyle = BorderStyle.None;
                picAnimation.Location = new Point((this.Width - picAnimation.Width) / 2, (this.Height - picAnimation.Height) / 2);

                this.Controls.Add(picAnimation);
                picAnimation.BringToFront();

                backgroundWorker1.RunWorkerAsync();
            }
            else
            {
                // Once the worker has completed, later calls show both pickers directly.
                this.ShowItemPicker();
                this.ShowPromotionPicker();
            }
        }
        private void backgroundWorker1_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            // The work thread reports progress value 1 and does nothing else.
            backgroundWorker1.ReportProgress(1);            
        }

        /// <summary>
        /// 后台工作结束后，加载界面上的控件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void backgroundWorker1_RunWorkerCompleted(object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
        {
            // workerDone is set only outside touch-panel mode, which matches StartBackWorker
            // returning early on touch panels.
            if (!Common.SysPara.GetBoolean("IsTouchPanel"))
            {
                this.workerDone = true;
            }
        }

        private void dowith()
        {
            // The category and item dataset is loaded, then the callback runs on the UI thread,
            // marshalled through Invoke when called from another thread.
            objDsTypeItem = GetTypeAndAllItem();

            if (resultCallBack != null)
            {
                if (this.InvokeRequired)
                {
                    this.Invoke(resultCallBack);
                }
                else
                {
                    resultCallBack();
                }
            }
        }
    }
}
