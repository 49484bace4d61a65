/*
 * Builds and fills the header strip of the retail receipt form. SetBillHead either removes the
 * header labels and rebuilds the layout through FirstSetBillHead, or re-applies column styles
 * through ReNewSetBillHead and then writes the current bill's values into header labels found by
 * control name. Both layout choosers pick a four-column or a two-column grid. They decide from the
 * ItemPicker Percentage attribute and the SalesPromotion IsDisplay flag in xmlDoc, the
 * IsTouchPanel system parameter and the primary screen's working-area width. The First* layout
 * methods set panel heights, row and column counts, and where the VIP controls sit; the ReNew*
 * methods only rebuild column styles. IsDisplayOweCustomer reads a separate display flag from the
 * same XML.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Discount;
using UFIDA.Retail.NPos;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Components.NewControls;
using System.Resources;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.DBResource;
namespace UFIDA.Retail.RetailReceipt
{
	public partial class FormRetail :Form, UFIDA.Retail.Interfaces.ICheckableForm, UFIDA.Retail.Interfaces.IDataWindow
	{
        /// <summary>
        /// With true the header labels are torn down and the layout is built again. With false the
        /// layout is kept and only the values of existing labels are refreshed from ReceiptNo,
        /// objItemData, ItemData and ModelRetailVouch.
        /// </summary>
        public void SetBillHead(Boolean isInitHeadInfo)
        {
            // Only controls of the two label types are removed; any other control in headInfoPanel
            // stays where it is.
            if (isInitHeadInfo)
            {
                //清空头部
                for (int i= 0;i <headInfoPanel.Controls.Count; i++)
                {
                    // The index is re-read each pass because Controls.Count shrinks as labels are
                    // removed.
                    Control ctl = headInfoPanel.Controls[i];
                    // Matching is done on the exact runtime type name, so a subclass of either
                    // label type would not be removed.
                    if (ctl.GetType().ToString() == "UFIDA.Retail.RetailReceipt.UControlLabelInfo"
                        ||ctl.GetType().ToString()=="UFIDA.Retail.Components.NewControls.ULabelControl")
                    {
                        // Removing a control shifts the later controls down one index. Example:
                        // with [A, B, C] and A removed at i = 0, B moves to index 0, and i-- makes
                        // the loop test index 0 again instead of skipping B.
                        headInfoPanel.Controls.Remove(ctl);
                        // Without this decrement every label that directly follows a removed label
                        // would survive the clear.
                        i--;
                    }
                }
                //初始时设置样式
                FirstSetBillHead();
            }
            else
            {
                // Column styles are restored before any values are written, so labels are
                // refreshed inside the current two- or four-column grid.
                ReNewSetBillHead();
                for (int i = 0; i < headInfoPanel.Controls.Count; i++)
                {
                    // An empty receipt number shows the resource text RES_STR_INFO_0323 in place
                    // of a blank value.
                    if (headInfoPanel.Controls[i].Name == "ReceiptNo")
                    {
                        if (ReceiptNo.Equals(""))
                            (headInfoPanel.Controls[i] as UControlLabelInfo).Value = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0323; 
                        else
                            (headInfoPanel.Controls[i] as UControlLabelInfo).Value = ReceiptNo;
                    }
                    // After switching bills, the date label follows the bill now shown, because
                    // the value is read from objItemData on every refresh.
                    if (headInfoPanel.Controls[i].Name == "BillDate")
                    {
                        //处理切单之后单据日期同时切换
                        if (!string.IsNullOrEmpty(objItemData.RepairBillDate.ToString()))
                        {
                            // The date text uses the pattern returned by SysPara.FormatDate, so it
                            // matches the date format used elsewhere in the system.
                            string strBillDate;
                            strBillDate = objItemData.RepairBillDate.ToString(Common.SysPara.FormatDate());
                            (headInfoPanel.Controls[i] as UControlLabelInfo).Value = strBillDate;
                        }
                        else
                        {
                            (headInfoPanel.Controls[i] as UControlLabelInfo).Value = "";
                        }
                    }
                    // The InputSaleType parameter is read again on each loop pass, but it only
                    // matters when the control is SaleTypeLab.
                    bool inputSaleTypeFlag;
                    inputSaleTypeFlag = Tools.GetBoolSysPara("InputSaleType");
                    // When InputSaleType is off, the sale type label is never touched here and
                    // keeps whatever value it had.
                    if (inputSaleTypeFlag && headInfoPanel.Controls[i].Name == "SaleTypeLab")
                    {
                        // A bill that already has a sale type ID shows the name looked up for that
                        // ID, with the ID passed as a SQL parameter.
                        if (!string.IsNullOrEmpty(ModelRetailVouch.SaleTypeID))
                        {
                            string strSql = "SELECT fchrSaleTypeName FROM SaleType st WHERE st.fchrSaleTypeID=@SaleTypeID";
                            // ExecuteScalar yields the first column of the first row. When no row
                            // matches, the label and SaleTypeName keep their earlier values.
                            object templObject = SqlAccess.ExecuteScalar(Common.SysPara.ConnectionString, CommandType.Text, strSql,
                                new SqlParameter("@SaleTypeID", ModelRetailVouch.SaleTypeID));
                            if (templObject != null)
                            {
                                (headInfoPanel.Controls[i] as UControlLabelInfo).Value = templObject.ToString();
                                // SaleTypeName is a form field, so the name found here is kept for
                                // other code on the form as well as shown.
                                SaleTypeName = templObject.ToString();
                            }
                        }
                        else if (SysPara.GetString("BackSystem").Equals("DRP860"))
                        {
                            string strSql = "SELECT fchrSaleTypeName FROM SaleType st WHERE st.fintModel=1 AND st.fbitDefault=1";
                            // This query has no parameters. If several rows are flagged as
                            // default, only the first row returned is used.
                            object templObject = SqlAccess.ExecuteScalar(Common.SysPara.ConnectionString, CommandType.Text, strSql);
                            if (templObject != null)
                            {
                                (headInfoPanel.Controls[i] as UControlLabelInfo).Value = templObject.ToString();
                                SaleTypeName = templObject.ToString();
                            }
                        }
                        else
                        { 
                            (headInfoPanel.Controls[i] as UControlLabelInfo).Value = "";
                        }
                    }
                    

                    // The delivery-related labels below are filled only for presell bills
                    // (PresellState above zero) or EC orders. For other bills those labels keep
                    // their previous values.
                    if (ItemData.PresellState > 0 || ModelRetailVouch.IsECOrder == 1)
                    {
                        if (headInfoPanel.Controls[i].Name == "ShipDateLab")
                        {
                            // With no planned shipment date, the bill date is used with "
                            // 23:59:59" appended. For example, a formatted bill date D becomes "D
                            // 23:59:59".
                            if (!string.IsNullOrEmpty(ItemData.PlanShipmentDate))
                            {
                                (headInfoPanel.Controls[i] as UControlLabelInfo).Value = ItemData.PlanShipmentDate;
                            }
                            else
                            {
                                (headInfoPanel.Controls[i] as UControlLabelInfo).Value = ItemData.RepairBillDate.ToString(Common.SysPara.FormatDate()) + " 23:59:59";
                            }
                        }

                        //配送中心单据控制
                        if (!ModelRetailVouch.HasOweCustomer && Tools.GetBoolSysPara("CenterDelivery") && !string.IsNullOrEmpty(Tools.GetStringSysPara("DeliveryWHID")) && headInfoPanel.Controls[i].Name == "PSZXLab")
                        {
                            // This is reached only when the bill has no owe customer,
                            // CenterDelivery is on and DeliveryWHID is non-empty. CenterDelivery
                            // equal to 1 shows RES_STR_INFO_0324; any other value shows
                            // RES_STR_INFO_0325.
                            if (ModelRetailVouch.CenterDelivery == 1)
                            {
                                (headInfoPanel.Controls[i] as UControlLabelInfo).Value = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0324;
                            }
                            else
                            {
                                (headInfoPanel.Controls[i] as UControlLabelInfo).Value = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0325;
                            }
                        }

                        // The bill's own store name wins; if it is empty, the StoreName system
                        // parameter is shown instead.
                        if (headInfoPanel.Controls[i].Name == "JHMDLab")
                        {
                            if (!string.IsNullOrEmpty(ItemData.StoreName))
                            {
                                (headInfoPanel.Controls[i] as UControlLabelInfo).Value = ItemData.StoreName;
                            }
                            else
                            {
                                (headInfoPanel.Controls[i] as UControlLabelInfo).Value = SysPara.GetString("StoreName");
                            }
                        }

                        // The delivery address is copied from the voucher model as it is, with no
                        // empty-value fallback.
                        if (headInfoPanel.Controls[i].Name == "DeliverAddLab")
                        {
                            (headInfoPanel.Controls[i] as UControlLabelInfo).Value = ModelRetailVouch.DELIVERADD;
                        }
                        // The contact person is copied from the voucher model as it is.
                        if (headInfoPanel.Controls[i].Name == "CusPersonLab")
                        {
                            (headInfoPanel.Controls[i] as UControlLabelInfo).Value = ModelRetailVouch.CUSPERSON;
                        }
                        // The memo comes from ItemData rather than from the voucher model.
                        if (headInfoPanel.Controls[i].Name == "MomoLab")
                        {
                            (headInfoPanel.Controls[i] as UControlLabelInfo).Value = ItemData.Memo;
                        }
                    }

                    //续欠单据控制
                    if (headInfoPanel.Controls[i].Name == "OweSearch")
                    {
                        // OweSearch is a ULabelControl, not a UControlLabelInfo. A missing owe
                        // customer or an empty OCTName shows RES_STR_INFO_0325.
                        if (ModelRetailVouch.oweCustomer != null && !string.IsNullOrEmpty(ModelRetailVouch.oweCustomer.OCTName))
                        {
                            (headInfoPanel.Controls[i] as ULabelControl).Value = ModelRetailVouch.oweCustomer.OCTName;
                        }
                        else
                        {
                            (headInfoPanel.Controls[i] as ULabelControl).Value = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0325;
                        }
                    }

                    //可修改控制
                    if (headInfoPanel.Controls[i].Name == "ModifyLab")
                    {
                        (headInfoPanel.Controls[i] as UControlLabelInfo).Value = (ModelRetailVouch.CanModify == 0) ? UFIDA_Retail_RetailReceipt.RES_STR_INFO_0325 : UFIDA_Retail_RetailReceipt.RES_STR_INFO_0324;
                    }

                    // This runs after the value assignments in the same pass, so the tooltip is
                    // the caption joined to the new value. ULabelControl instances such as
                    // OweSearch get no tooltip here.
                    if (headInfoPanel.Controls[i].GetType().ToString() == "UFIDA.Retail.RetailReceipt.UControlLabelInfo")
                    {
                        (headInfoPanel.Controls[i] as UControlLabelInfo).ToolTips = (headInfoPanel.Controls[i] as UControlLabelInfo).Caption +
                            (headInfoPanel.Controls[i] as UControlLabelInfo).Value;
                    }
                }
            }
        }

        /// <summary>
        /// 根据换切换按钮显示样式进行动态排版
        /// </summary>
        public void FirstSetBillHead()
        {
            // 获取排版方式：2列排版，4列排版
            row = 0;
            // The row and col fields are reset before the layout is rebuilt; they are shared form
            // state, and this method only zeroes them.
            col = 0;
            // The layout decision needs both XML nodes. The SalesPromotion node must have an
            // IsDisplay attribute, or reading its Value fails.
            XmlNode posNode = xmlDoc.SelectSingleNode("Root/ItemPicker");
            XmlNode salePromotionNode = xmlDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='SalesPromotion']");
            Boolean isDisplay = Common.Tools.GetBoolColumnValue(salePromotionNode.Attributes["IsDisplay"].Value);
            // Without a Percentage attribute the header always falls back to two columns, whatever
            // the screen width.
            if (posNode.Attributes["Percentage"] != null)
            {
                string percent = posNode.Attributes["Percentage"].Value;
                if (Common.Tools.GetBoolSysPara("IsTouchPanel"))
                {
                    // && binds tighter than ||, so four columns need percent 30 with width above
                    // 1280, or percent 50 with width above 1400. Example: percent "50" at width
                    // 1366 gives two columns.
                    if (percent == "30" && System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width > 1280 || percent == "50" && System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width > 1400)
                    {
                        // The four-column setup is always paired with ReSetBillHeadByPercent, and
                        // the two-column setup with ReSetBillHead. That pairing keeps the grid and
                        // the follow-up placement consistent.
                        FirstSetFourColumn();
                        ReSetBillHeadByPercent();
                    }
                    else
                    {
                        //2列排样
                        FirstSetTwoColumn();
                        ReSetBillHead();
                    }
                }
                else if (!isDisplay&&System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width>800)
                {
                    // Off a touch panel, a hidden SalesPromotion key and any width above 800 give
                    // four columns, whatever the percent value.
                    FirstSetFourColumn();
                    ReSetBillHeadByPercent();
                }
                else if (isDisplay && percent == "30" && System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width > 1280)
                {
                    // A visible SalesPromotion key with percent 30 needs a width above 1280 for
                    // four columns.
                    FirstSetFourColumn();
                    ReSetBillHeadByPercent();
                }
                else if (isDisplay && percent == "50" && System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width > 1400)
                {
                    // A visible SalesPromotion key with percent 50 needs a width above 1400; any
                    // other percent value drops to two columns.
                    FirstSetFourColumn();
                    ReSetBillHeadByPercent();
                }
                else
                {
                    //否则 2列排版
                    FirstSetTwoColumn();
                    ReSetBillHead();
                }
                
            }
            else
            {
                //2列排样
                FirstSetTwoColumn();
                ReSetBillHead();
            }
           
        }

        //初始化二列排版
        public void FirstSetTwoColumn()
        {
            // Six columns: two fixed at 165, a 100% filler that takes the leftover width, and
            // three fixed at 66.
            VIPPanel.ColumnCount = 6;
            // The VIP area is two rows high here (66/64), against one row (36/34) in the
            // four-column layout.
            this.HeadPanel.Height = 66;
            this.VIPPanel.Height = 64;
            VIPPanel.RowCount = 2;

            // Clearing first stops styles from piling up when the layout is switched more than
            // once.
            if (VIPPanel.ColumnStyles.Count > 0)
            {
                VIPPanel.ColumnStyles.Clear();
            }

            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
            // The search box spans the first two columns of row 0, and the customer name and
            // points sit under it on row 1.
            VIPPanel.Controls.Add(this.VipSearchTxt, 0, 0);
            this.VIPPanel.SetColumnSpan(this.VipSearchTxt, 2);
            VIPPanel.Controls.Add(this.VIPCustNameLab, 0, 1);
            VIPPanel.Controls.Add(this.VIPPoint, 1, 1);
            // The header info panel stays one row high at 34, with the same six column widths as
            // the VIP panel.
            headInfoPanel.ColumnCount = 6;
            headInfoPanel.RowCount = 1;
            headInfoPanel.Height = 34;
            this.PanelVipInfo.Height = 36;
            if (headInfoPanel.ColumnStyles.Count > 0)
            {
                headInfoPanel.ColumnStyles.Clear();
            }
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
        }

        //初始化四列排版
        public void FirstSetFourColumn()
        {
            // Eight columns: four fixed at 165, a 100% filler and three fixed at 66, all on a
            // single row.
            VIPPanel.ColumnCount = 8;
            // Heights are halved against the two-column layout, because the VIP controls move onto
            // one row.
            this.HeadPanel.Height = 36;
            this.VIPPanel.Height = 34;
            VIPPanel.RowCount = 1;
            if (VIPPanel.ColumnStyles.Count > 0)
            {
                VIPPanel.ColumnStyles.Clear();
            }

            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));

            // The search box again spans columns 0 and 1.
            VIPPanel.Controls.Add(this.VipSearchTxt, 0, 0);
            this.VIPPanel.SetColumnSpan(this.VipSearchTxt, 2);
            // Name and points move up to columns 2 and 3 of row 0, beside the search box.
            VIPPanel.Controls.Add(this.VIPCustNameLab, 2, 0);
            VIPPanel.Controls.Add(this.VIPPoint, 3, 0);
            // These margins are set only in this method.
            this.VIPCustNameLab.Margin = new Padding(2, 3, 9, 2);
            this.VIPPoint.Margin = new Padding(0, 3, 9, 2);
            // The header info panel takes the same eight column widths, so its labels line up with
            // the VIP row above.
            headInfoPanel.ColumnCount = 8;
            headInfoPanel.RowCount = 1;
            headInfoPanel.Height = 34;
            this.PanelVipInfo.Height = 36;
            if (headInfoPanel.ColumnStyles.Count > 0)
            {
                headInfoPanel.ColumnStyles.Clear();
            }

            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));

        }

        /// <summary>
        /// 重新初始化二列排版
        /// </summary>
        public void ReNewSetTwoColumn()
        {
            // Only column styles are rebuilt here; column counts, heights and control positions
            // keep their current values.
            if (VIPPanel.ColumnStyles.Count > 0)
            {
                VIPPanel.ColumnStyles.Clear();
            }
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));

            // The header info panel gets the same six widths as the VIP panel.
            if (headInfoPanel.ColumnStyles.Count > 0)
            {
                headInfoPanel.ColumnStyles.Clear();
            }
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
        }

        /// <summary>
        /// 重新初始化四列排版
        /// </summary>
        public void ReNewSetFourColumn()
        {
            // Like ReNewSetTwoColumn, this touches column styles only and leaves column counts,
            // heights and control positions alone.
            if (VIPPanel.ColumnStyles.Count > 0)
            {
                VIPPanel.ColumnStyles.Clear();
            }

            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
            VIPPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));



            // The header info panel gets the same eight widths as the VIP panel.
            if (headInfoPanel.ColumnStyles.Count > 0)
            {
                headInfoPanel.ColumnStyles.Clear();
            }

            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 165));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
            headInfoPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 66));
        }

        /// <summary>
        /// Makes the same two/four-column choice as FirstSetBillHead but does not reset row and col
        /// or call the ReSetBillHead variants. It only re-applies column widths.
        /// </summary>
        public void ReNewSetBillHead()
        {
            // 获取排版方式：2列排版，4列排版
            XmlNode posNode = xmlDoc.SelectSingleNode("Root/ItemPicker");
            // As in FirstSetBillHead, the SalesPromotion node and its IsDisplay attribute must
            // exist.
            XmlNode salePromotionNode = xmlDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='SalesPromotion']");
            Boolean isDisplay = Common.Tools.GetBoolColumnValue(salePromotionNode.Attributes["IsDisplay"].Value);
            if (posNode.Attributes["Percentage"] != null)
            {
                string percent = posNode.Attributes["Percentage"].Value;
                if (Common.Tools.GetBoolSysPara("IsTouchPanel"))
                {
                    // Here the percent-50 threshold is a width of 1366 rather than 1400. Example:
                    // at width 1380 with percent 50 this method picks four columns.
                    if (percent == "30" && System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width > 1280 || percent == "50" && System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width > 1366)
                    {
                        ReNewSetFourColumn();
                    }
                    else
                    {
                        //2列排样
                        ReNewSetTwoColumn();
                    }
                }
                else if (!isDisplay && System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width > 800)
                {
                    // A hidden SalesPromotion key and any width above 800 give four columns.
                    ReNewSetFourColumn();
                }
                else if (isDisplay && percent == "30" && System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width > 1280)
                {
                    ReNewSetFourColumn();
                }
                else if (isDisplay && percent == "50" && System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width > 1366)
                {
                    // Any percent other than 30 or 50 ends in the two-column branch below.
                    ReNewSetFourColumn();
                }
                else
                {
                    //否则 2列排版
                    ReNewSetTwoColumn();
                }

            }
            else
            {
                //2列排样
                ReNewSetTwoColumn();
            }
        }

        /// <summary>
        /// Returns the IsDisplay flag of the OweCustomer function key, converted by
        /// GetBoolColumnValue.
        /// </summary>
        public bool IsDisplayOweCustomer()
        {
            // The node and its IsDisplay attribute must exist in xmlDoc; this method has no
            // fallback for a missing node.
            XmlNode OweCustomerNode = xmlDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='OweCustomer']");
            bool isDisplay = Common.Tools.GetBoolColumnValue(OweCustomerNode.Attributes["IsDisplay"].Value);
            return isDisplay;
        }
    }
}
