/*
 * Handles the member (VIP) side of the retail receipt form and owner-draws a few panels and the
 * right-hand tab control. VipSearchBtn_Click copies the search box text into the static
 * vipSearchCode, registers VipConfirmBtn on VIPDiscount.DealVipParamHandle and triggers the
 * "VIPDiscount" discount. VipConfirmBtn writes that code back into the box and calls
 * SearchVipInfo, which validates the member fields already loaded on the form and serializes them
 * into an XML fragment held in OutXML and this.Tag. VipClearButton_Click clears the member only
 * when no active discount or referenced return blocks it. Both click handlers call
 * IsExistReferData first, because they read the shared isExistReferData flag that it sets. The
 * static fields are shared by every FormRetail instance.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using UFIDA.Retail.BankPosInterface;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Components.NewControls;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.DBResource;
using UFIDA.Retail.Discount;
using UFIDA.Retail.GatheringReceipt;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.NPos.DigitalScale;
using UFIDA.Retail.NPos;
using UFIDA.Retail.ReadCardEquipment;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.Utility;
using UFIDA.Retail.WebServiceAgent;
using Application = System.Windows.Forms.Application;
using MessageBox = UFIDA.Retail.Common.RetailMessageBox;

namespace UFIDA.Retail.RetailReceipt
{
    public partial class FormRetail : Form, ICheckableForm, IDataWindow
    {
        /// <summary>
        /// Resets the static consumer ID and the resume-receipt flag, and re-enables the settle
        /// hint. VipSearchBtn_Click calls it as the last step of a successful resume of a suspended
        /// receipt.
        /// </summary>
        public void RestoreSet()
        {
            //优先原则，如果没有输入会员信息，则认为是新建业务。清空会员消费ID
            vipConsumerID = "";
            RetailBillEvents.IsResumeReceipt = false;
            //做悬浮框提示用
            RetailBillEvents.IsNeedShowSettleMessage = true;
        }
        /// <summary>
        /// 清空VIP按钮事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void VipClearButton_Click(object sender, EventArgs e)
        {
            // This guard and the next one exit early when there is no member to clear: either no
            // member object exists, or the member object has an empty VipID. In both cases no
            // member may be carried over from a suspended receipt. Only the search box is emptied.
            if (vipOperator == null && String.IsNullOrEmpty(RetailBillEvents.FormerVipConsumerID))
            {
                //如果没有会员,就不做操作
                VipSearchTxt.TextBox.TextBox.Text = null;
                return;
            }

            if (vipOperator != null && vipOperator.VipID == "" && string.IsNullOrEmpty(RetailBillEvents.FormerVipConsumerID))
            {
                //如果没有会员,就不做操作
                VipSearchTxt.TextBox.TextBox.Text = null;
                return;
            }

            bool blnIsCancel = false;
            blnIsCancel = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue(Discount.DiscountAlgorithms.Vip_Name,
                                                                  Discount.DiscountAlgorithms.XML.NodeValue.SALERETURN_NAME));

            // The attribute is forced to "False" before any check runs, so it stays "False" even
            // when a later check returns without clearing the member.
            DiscountAlgorithms.AllNodeSetAttributeValue(this.objMdlDisInfo, Discount.DiscountAlgorithms.Vip_Name,
                                                            Discount.DiscountAlgorithms.XML.NodeValue.SALERETURN_NAME,
                                                            "False");

            //判断是否有促销，自费活动，会员。
            bool isSpecialGiftsDiscount = Tools.GetBoolColumnValue(
                objMdlDisInfo.GetDisNodeAttributeValue(DiscountAlgorithms.SpecialGiftsDiscount_Name,
                    DiscountAlgorithms.XML.NodeValue.SELFCONSUME_NAME));
            // The blocking checks all follow one pattern. Each reads a flag attribute of one
            // discount node, and when the flag is set and blnIsCancel is false, it shows a message
            // and returns with the member still attached.
            if (isSpecialGiftsDiscount && !blnIsCancel)
            {
                ItemData.MessageBox(DiscountAlgorithms.VipName, "SpecialGiftsDiscount_VipClear");
                return;
            }

            bool isSalePromotion = Tools.GetBoolColumnValue(
                objMdlDisInfo.GetDisNodeAttributeValue(DiscountAlgorithms.SalesPromotion_Name,
                    DiscountAlgorithms.XML.NodeValue.DISCOUNTFLAG_NAME));
            if (isSalePromotion && !blnIsCancel)
            {
                // An active sales promotion is cancelled instead of the member being cleared. Item
                // data and discount info are passed by ref, so the call may replace either field.
                // The member stays, so clearing it takes another click.
                SalesPromotion.AutoCancelSalePromotion(ref objItemData, ref objMdlDisInfo);
                return;
            }

            bool isSalePromotionGroup = Tools.GetBoolColumnValue(
                objMdlDisInfo.GetDisNodeAttributeValue(DiscountAlgorithms.SalesPromotionGroup_Name,
                    DiscountAlgorithms.XML.NodeValue.DISCOUNTFLAG_NAME));
            if (isSalePromotionGroup && !blnIsCancel)
            {
                // Because && binds tighter than ||, a non-empty groupID alone selects the VIP0037
                // message. Otherwise VIP0037 needs the last item row to be a group-promotion row
                // whose group has not ended. Both branches return without clearing.
                string groupID = Tools.GetStringColumnValue(
                    objMdlDisInfo.GetDisNodeAttributeValue(DiscountAlgorithms.SalesPromotionGroup_Name,
                        DiscountAlgorithms.XML.NodeValue.SALESPROMOTIONGROUP_ID));
                //如果未折扣的商品中含有组合促销的商品或折扣过的商品中含有组合促销的商品，
                if (!ItemData.IsEndPromotionGroup(ItemData.Count - 1) &&
                    ItemData[ItemData.Count - 1].IsPromotionGroup || !groupID.Equals(""))
                {
                    //清除VIO打折是不能操作商品选择界面上的组合商品，除了打折商品本身外
                    ItemData.MessageBox(DiscountAlgorithms.VipName, "VIP0037");
                    return;
                }
                else
                {
                    //清除会员信息后组合促销促销活动重新计算
                    ItemData.MessageBox(DiscountAlgorithms.VipName, "VIP0036");
                    return;
                }
            }

            // The discount-card check and the online-discount check below work the same way as the
            // checks above.
            bool isDiscountCardDiscount = Tools.GetBoolColumnValue(
                objMdlDisInfo.GetDisNodeAttributeValue(DiscountAlgorithms.DiscountCardDiscount_Name,
                    DiscountAlgorithms.XML.NodeValue.DISCOUNTFLAG_NAME));
            if (isDiscountCardDiscount && !blnIsCancel)
            {
                ItemData.MessageBox(DiscountAlgorithms.VipName, "VIP0038");
                return;
            }

            bool isOnLineDiscount = Tools.GetBoolColumnValue(
                objMdlDisInfo.GetDisNodeAttributeValue(DiscountAlgorithms.OnLineDiscount_Name,
                    DiscountAlgorithms.XML.NodeValue.DISCOUNTFLAG_NAME));
            if (isOnLineDiscount && !blnIsCancel)
            {
                ItemData.MessageBox(DiscountAlgorithms.VipName, "VIP0039");
                return;
            }
            //折后退货不能清除vip信息
            IsExistReferData();
            // The flag is refreshed by the IsExistReferData call just above. Any row returned
            // against an earlier receipt blocks the clearing, whatever blnIsCancel is.
            if (isExistReferData) //有参照退货
            {
                ItemData.MessageBox("VIP折扣", "VIP0040");
                return;
            }
            //如果配置了是否积分抵款，则不能再清除会员
            if (IsSaleByVipPoint)
            {
                ItemData.MessageBox(DiscountAlgorithms.IntegralOffset_Name, "JFDK0009");
                return;
            }

            // Only a Yes answer clears the member. ClearVipInfo runs before ItemDiscount, so the
            // Vip discount is recomputed with no member. deleteVipRestoreDiscount is set before
            // that call. After clearing, focus goes to item entry when the grid has rows, and to
            // the search box otherwise.
            if (ItemData.MessageBox(DiscountAlgorithms.VipName, "VipRDiscountClear") == DialogResult.Yes)
            { 
                ClearVipInfo();
                //清除会员信息后，执行VIP打折
                deleteVipRestoreDiscount = true;
                RetailBillEvents.ItemDiscount(DiscountAlgorithms.Vip_Name);
                InitReadEquipment();
                if (ItemData.Count > 0)
                    refItem.Focus();
                else 
                    VipSearchTxt.TextBox.TextBox.Focus();
            }
            else
            {
                // On a No answer, nothing is cleared and focus returns to item entry.
                refItem.Focus();
            }
        }

        public void ClearVipInfo()
        {
            VIPCustNameLab.Value = "";
            VIPCustNameLab.ToolTips = "";
            vipCardCodeLab.Value = "";
            vipCardCodeLab.ToolTips = "";
            VIPPoint.Value = "";
            VIPPoint.ToolTips = "";
            vipOperator = null;
            ModelRetailVouch.vipConsumerID = "";
            ModelRetailVouch.VIPMobilePhone = "";
            ModelRetailVouch.WechatID = ""; //微信ID
            vipSearchCode = "";
            VipSearchTxt.TextBox.TextBox.Text = "";
            VipSearchTxt.TextBox.TextBox.Focus();
            objMdlDisInfo.CreateNewMdlDisInfo(true);
        }

        /// <summary>
        /// Selects row 0 and then the last row, so the grid must hold at least one row when this is
        /// called.
        /// </summary>
        public void ReflashMyGridView()
        {
            myGridView.Refresh();
            myGridView.Rows[0].Selected = true;
            //选中表格最后一行
            myGridView.SelectLastRow();
        }

        #region --绘制控件--
/// <summary>
/// Only the bottom edge is visible. DrawBorder takes the edges in the order left, top, right,
/// bottom, and the first three have width 0 and style None, so only the 2-pixel solid bottom line
/// in (203, 213, 230) is drawn.
/// </summary>
private void topleft_Paint(object sender, PaintEventArgs e)
{
            ControlPaint.DrawBorder(e.Graphics, topleft.ClientRectangle, Color.FromArgb(238, 243, 250),
                                    0, ButtonBorderStyle.None,
                                    Color.FromArgb(238, 243, 250), 0, ButtonBorderStyle.None,
                                    Color.FromArgb(238, 243, 250), 0, ButtonBorderStyle.None,
                                    Color.FromArgb(203, 213, 230), 2, ButtonBorderStyle.Solid);
}
/// <summary>
/// Draws the same bottom-only 2-pixel border as topleft_Paint.
/// </summary>
private void tableLayoutPanel2_Paint(object sender, PaintEventArgs e)
{
            ControlPaint.DrawBorder(e.Graphics, tableLayoutPanel2.ClientRectangle, Color.FromArgb(238, 243, 250),
                                    0, ButtonBorderStyle.None,
                                    Color.FromArgb(238, 243, 250), 0, ButtonBorderStyle.None,
                                    Color.FromArgb(238, 243, 250), 0, ButtonBorderStyle.None,
                                    Color.FromArgb(203, 213, 230), 2, ButtonBorderStyle.Solid);
}
/// <summary>
/// Draws the same bottom-only 2-pixel border as topleft_Paint.
/// </summary>
private void LogoPic_Paint(object sender, PaintEventArgs e)
{
            ControlPaint.DrawBorder(e.Graphics, LogoPic.ClientRectangle, Color.FromArgb(238, 243, 250),
                                    0, ButtonBorderStyle.None,
                                    Color.FromArgb(238, 243, 250), 0, ButtonBorderStyle.None,
                                    Color.FromArgb(238, 243, 250), 0, ButtonBorderStyle.None,
                                    Color.FromArgb(203, 213, 230), 2, ButtonBorderStyle.Solid);
}
        /// <summary>
        /// Acts only when the promotion tab becomes selected. It closes the picker's ingredient
        /// view if a picker is open. It then applies the "SalesPromotion" discount only when the
        /// promotion node's discount-status attribute is false, so switching back to the tab does
        /// not apply the promotion a second time.
        /// </summary>
        private void tabControlRight_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (tabControlRight.SelectedTab == tabPromotion)
            {
                //促销
                if (frmItemPicker != null)
                {
                    frmItemPicker.CloseIngedirent();
                }
                bool isDisCounted = Tools.GetBoolColumnValue(
                    objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
                if (!isDisCounted)
                {
                    RetailBillEvents.ItemDiscount("SalesPromotion");
                }
            }
        }
/// <summary>
/// Owner-draws the tab strip. It first fills the whole client area with the light background, then
/// fills each tab rectangle and centres its caption. The selected tab is white with black text.
/// Every other tab is (0, 157, 226) blue with white text. The brushes, the 12-point font and the
/// StringFormat are created anew on every paint.
/// </summary>
private void tabControlRight_DrawItem(object sender, DrawItemEventArgs e)
{
            Rectangle r = tabControlRight.ClientRectangle;
            StringFormat sf = new StringFormat();
            sf.LineAlignment = StringAlignment.Center;
            sf.Alignment = StringAlignment.Center;

            SolidBrush backBrush = new SolidBrush(Color.FromArgb(238, 243, 250));
            System.Drawing.Font fnt = new Font("微软雅黑", 12);

            e.Graphics.FillRectangle(backBrush, r);

            SolidBrush defaultSelect = new SolidBrush(Color.FromArgb(0, 157, 226));
            SolidBrush selectedBackColor = new SolidBrush(Color.White);
            SolidBrush defaultForeColor = new SolidBrush(Color.White);
            SolidBrush selectedForeColor = new SolidBrush(Color.Black);

            for (int index = 0; index < tabControlRight.TabPages.Count; index++)
            {
                if (tabControlRight.SelectedTab == tabControlRight.TabPages[index])
                {
                    Rectangle tabRect = tabControlRight.GetTabRect(index);
                    e.Graphics.FillRectangle(selectedBackColor, tabRect);
                    e.Graphics.DrawString(tabControlRight.TabPages[index].Text, fnt, selectedForeColor, tabRect,
                                          sf);
                }
                else
                {
                    Rectangle tabRect = tabControlRight.GetTabRect(index);
                    e.Graphics.FillRectangle(defaultSelect, tabRect);
                    e.Graphics.DrawString(tabControlRight.TabPages[index].Text, fnt, defaultForeColor, tabRect,
                                          sf);
                }
            }
}
        #endregion

        /// <summary>
        /// Compared case-insensitively with RetailBillEvents.FormerVipConsumerID when a suspended
        /// receipt is resumed. An empty value means no member was confirmed in this session.
        /// </summary>
        public static string vipConsumerID = "";
        public static bool IsQueryStaticPG = false;
        /// <summary>
        /// Carries the search text from VipSearchBtn_Click to VipConfirmBtn. VipConfirmBtn writes
        /// it back into the box and then empties it.
        /// </summary>
        public static string vipSearchCode = string.Empty;
        /// <summary>
        /// Set to false after a successful resume.
        /// </summary>
        public static bool IsMoveCursorToVip = false;
        private delegate void CallBack();
        private delegate void DigitalScaleDataChangeDelegate(DigitalScaleEventArgs e);
        #region VIP
        /// <summary>
        /// 查询会员信息
        /// </summary>
        /// <param name="OutXML"></param>
        public void SearchVipInfo(StringBuilder OutXML)
        {
            // When CheckOtherNumber(false) reports false, the typed text is kept in
            // m_CheckVipCardCode and the box is cleared, unless the vipSearch tree view has focus.
            // No XML is built in that case.
            bool isNumeric = CheckOtherNumber(false);
            if (!isNumeric)
            {
                if (!vipSearch.treeView1.Focused)
                {
                    m_CheckVipCardCode = VipSearchTxt.TextBox.TextBox.Text.Trim();
                    VipSearchTxt.TextBox.TextBox.Text = "";
                    VipSearchTxt.TextBox.TextBox.Focus();
                    VipSearchTxt.SelectAll();
                }
                return;
            }
            m_CheckVipCardCode = VipSearchTxt.TextBox.TextBox.Text.Trim();
            // A card typed that is one of the member's cards leaves no card chosen: it is the card itself.
            string vipCode = m_CheckVipCardCode;
            // A card code chosen in fchrCodeSelected replaces the typed code in the XML.
            // m_CheckVipCardCode still keeps the typed code.
            if (!string.IsNullOrEmpty(fchrCodeSelected))
            {
                vipCode = fchrCodeSelected;
            }
            // The fields are validated in a fixed order: card type ID, discount rate, add-point
            // rule, card class, and then whether that card class row exists. The first failure
            // refocuses the search box, selects its text, shows its own message and returns with
            // OutXML untouched.
            if (fchrVipCardTypeID.Equals(""))
            {
                VipSearchTxt.TextBox.TextBox.Focus();
                VipSearchTxt.SelectAll();
                ItemData.MessageBox("VIP折扣", "VIP0023");
                return;
            }
            if (string.IsNullOrEmpty(fdecVipDiscountRate))
            {
                VipSearchTxt.TextBox.TextBox.Focus();
                VipSearchTxt.SelectAll();
                ItemData.MessageBox("VIP折扣", "VIP0022");
                return;
            }
            if (string.IsNullOrEmpty(fchrAddPointRuleID))
            {
                VipSearchTxt.TextBox.TextBox.Focus();
                VipSearchTxt.SelectAll();
                ItemData.MessageBox("VIP折扣", "VIP0024");
                return;
            }
            if (string.IsNullOrEmpty(fchrVipCardClassID))
            {
                VipSearchTxt.TextBox.TextBox.Focus();
                VipSearchTxt.SelectAll();
                ItemData.MessageBox("VIP折扣", "VIP0012");
                return;
            }
            // SELECT 1 with a parameter returns null when no VipCardClass row matches. The DBNull
            // test covers a null column as well.
            var obj1 = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, "SELECT 1 FROM VipCardClass WITH(NOLOCK) WHERE fchrVipCardClassID = @VipCardClassID", new SqlParameter("@VipCardClassID", fchrVipCardClassID));
            if (obj1 == null || obj1 == DBNull.Value)
            {
                VipSearchTxt.TextBox.TextBox.Focus();
                VipSearchTxt.SelectAll();
                ItemData.MessageBox("VIP折扣", "VIP0020");
                return;
            }
            // isChecked is set only after every check has passed. OutXML is emptied so that
            // reusing the same builder does not append a second Data element.
            isChecked = true;
            if (!string.IsNullOrEmpty(OutXML.ToString()))
            {
                OutXML.Remove(0, OutXML.Length);
            }
            // Builds a single Data element whose attributes are the member values concatenated as
            // they stand. iBalance is parsed from fchrPointBalance by GetDblColumnValue, and the
            // same value is shown in VIPPoint.
            OutXML.Append(" <Data VipCardCode ='" + vipCode.ToString() + "'");
            OutXML.Append("  VipConsumerID ='" + fchrVipConsumerID + "' ");
            OutXML.Append("  VIPPointPayRuleID ='" + fchrVipPointPayRuleID + "' ");
            OutXML.Append("  VIPCardClassID ='" + fchrVipCardClassID + "' ");
            OutXML.Append("  VipDiscountLevelID ='" + fchrVipCardTypeID + "'");
            OutXML.Append("  BirthdayYear ='" + fchrBirthYear + "'");
            OutXML.Append("  BirthdayMonth ='" + fchrBirthMonth + "'");
            OutXML.Append("  BirthdayDay ='" + fchrBirthDay + "'");
            iBalance = Tools.GetDblColumnValue(fchrPointBalance); //会员积分         
            OutXML.Append("  VipNewPoint ='" + iBalance + "'");
            OutXML.Append("  WechatID ='" + fintWechatID + "'"); //微信ID        
            OutXML.Append("  OpenID ='" + fchrOpenID + "'"); //微信ID        

            int result1 = 0;
            // A phone value that is non-empty and does not parse as an int is treated as
            // DES-encrypted and decrypted. If Decrypt throws, the value is kept unchanged. Any
            // 11-digit number exceeds int.MaxValue (2147483647), so even a plain 11-digit number
            // goes through Decrypt.
            if (!string.IsNullOrEmpty(fchrVipMobilePhone) && !int.TryParse(fchrVipMobilePhone, out result1))
            {
                try
                {
                    fchrVipMobilePhone = DESCryptoServiceHelper.Decrypt(fchrVipMobilePhone);
                }
                catch
                {
                }
            }
            OutXML.Append("  VIPMobilePhone ='" + fchrVipMobilePhone + "'");//会员电话      
            OutXML.Append("  CashCode ='" + CashCode + "'");
            OutXML.Append("  CashCodeTopGatheringMoney ='" + CashCodeTopGatheringMoney + "'");
            OutXML.Append("  CashCodeBeforeMoney ='" + CashCodeBeforeMoney + "'");
            OutXML.Append("  CashCodeBeforeDisMoney ='" + CashCodeBeforeDisMoney + "'");
            OutXML.Append("  CashCodeMobilePhone ='" + CashCodeMobilePhone + "'");
            OutXML.Append("  CashCodeMemo ='" + CashCodeMemo + "'");
            OutXML.Append("></Data>");
            // this.Tag holds the same XML string as OutXML. blnOK marks that the lookup succeeded.
            this.Tag = OutXML.ToString();
            VIPPoint.Value = iBalance.ToString();
            VIPCustNameLab.Value = fchrVipCustomerName;
            blnOK = true;
        }

        /// <summary>
        /// Handler registered on VIPDiscount.DealVipParamHandle. It puts the static vipSearchCode
        /// back into the search box and then looks the member up through SearchVipInfo.
        /// </summary>
        public void VipConfirmBtn(StringBuilder OutXML)
        {
            VipSearchTxt.TextBox.TextBox.Text = vipSearchCode;
            if (!string.IsNullOrEmpty(vipSearchCode))
            {
                //选择输入验密卡后点击确定按钮执行的操作
                string vipSearchCodeText = VipSearchTxt.TextBox.TextBox.Text.Trim();
                // With the UEServer parameter on and an 18-character code, SearchVipInfo runs
                // whether or not CheckVipCashCode accepts the code. When the code is not accepted,
                // the text is restored to the box first. Afterwards focus always moves to item
                // entry, even if the lookup failed.
                if (Tools.GetBoolSysPara("UEServer") && vipSearchCodeText.Length == 18)
                {
                    if (CheckVipCashCode(vipSearchCodeText))
                    {
                        SearchVipInfo(OutXML);
                    }
                    else
                    {
                        VipSearchTxt.TextBox.TextBox.Text = vipSearchCodeText;
                        SearchVipInfo(OutXML);
                    }

                    VipSearchTxt.TextBox.TextBox.Clear();
                    vipSearchCode = "";
                    refItem.Select();
                    refItem.TextBox.TextBox.Focus();
                    refItem.TextBox.TextBox.SelectAll();
                }
                else
                {
                    // In this path, focus moves to item entry only when OutXML is non-empty after
                    // the lookup.
                    SearchVipInfo(OutXML);
                    VipSearchTxt.TextBox.TextBox.Text = "";
                    vipSearchCode = "";
                    if (!string.IsNullOrEmpty(OutXML.ToString()))
                    {
                        refItem.Select();
                        refItem.TextBox.TextBox.Focus();
                        refItem.TextBox.TextBox.SelectAll();
                    }
                }
            }
            else
            {
                // An empty search code detaches the member object and returns focus to the search
                // box.
                vipOperator = null;
                VipSearchTxt.TextBox.TextBox.Focus();
                VipSearchTxt.TextBox.TextBox.SelectAll();
            }
        }

        /// <summary>
        /// Sets isExistReferData to true when any row has a negative quantity and a non-empty
        /// fchrCoRetailDetailID, and stops at the first match. For example, a row with quantity -1
        /// and detail ID "A1" sets the flag, while quantity -1 with DBNull does not. The flag is
        /// reset to false first, so a stale true never survives.
        /// </summary>
        public void IsExistReferData()
        {
            isExistReferData = false;
            if (ItemData != null && ItemData.Rows.Count > 0)
            {
                foreach (DataRow dr in ItemData.Rows)
                {
                    if (Tools.GetDblColumnValue(dr["flotQuantity"]) < 0)
                    {
                        if (dr["fchrCoRetailDetailID"] != DBNull.Value && dr["fchrCoRetailDetailID"].ToString().Length > 0)
                        {
                            isExistReferData = true;
                            break;
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Changing the member is blocked only when a referenced return exists and a member is
        /// already attached. Otherwise the point and name labels are cleared before the lookup.
        /// </summary>
        public void VipSearchBtn_Click(object sender, EventArgs e)
        {
            //判断退货单据是不是参照退货，折后退货则不能取消会员或更改会员
            IsExistReferData();
            if (isExistReferData && vipOperator != null) //有参照退货
            {
                ItemData.MessageBox("VIP折扣", "VIP0047");
                return;
            }

            VIPPoint.Value = "";
            VIPCustNameLab.Value = "";
            //判断挂单恢复后的会员和当前窗口的会员是否一致(主要是因为之前可以更换会员了)
            vipSearchCode = VipSearchTxt.TextBox.TextBox.Text.Trim();
            // When resuming a suspended receipt, an empty search code does nothing more here, and
            // the settle-hint flag is not set in this branch.
            if (RetailBillEvents.IsResumeReceipt)
            {
                //必须要输入会员
                if (!string.IsNullOrEmpty(vipSearchCode))
                {
                    // Removing VipConfirmBtn before adding it keeps at most one registration, so
                    // repeated clicks do not make it run several times per discount.
                    VIPDiscount.DealVipParamHandle -= VipConfirmBtn;
                    VIPDiscount.DealVipParamHandle += VipConfirmBtn;
                    RetailBillEvents.ItemDiscount("VIPDiscount");

                    //导入挂单时的会员判断是不是你输入的会员
                    if (!string.IsNullOrEmpty(vipConsumerID))
                    {
                        // The ignoreCase argument is true, so IDs that differ only in letter case
                        // count as the same member. A different member is cleared and the user is
                        // asked to enter the member from the suspended receipt.
                        if (string.Compare(RetailBillEvents.FormerVipConsumerID, vipConsumerID, true) != 0)
                        {
                            //清空vip
                            ClearVipInfo();
                            MessageBox.ShowExclamation("请输入挂单时的会员！");
                            VipSearchTxt.TextBox.TextBox.SelectAll();
                            return;
                        }
                        else//会员消费id相同，是挂单时的会员
                        {
                            // Same member: the resume is confirmed and the saved owe-search value
                            // is restored. The carried-over ID is moved onto vipOperator, which
                            // must be non-null here, and then cleared from RetailBillEvents. The
                            // header, totals and cursor are then refreshed, and RestoreSet runs
                            // last.
                            RetailBillEvents.ConfirmResumeReceipt();
                            OweSearch.Value = RetailBillEvents.OweSearchValue;
                            IsMoveCursorToVip = false;
                            vipOperator.VipID = RetailBillEvents.FormerVipConsumerID;
                            RetailBillEvents.FormerVipConsumerID = "";
                            RetailBillEvents.formRetail = null;
                            SetStateDiplayTotal();
                            ShowCursorLocation(true, false);
                            RetailBillEvents.FormerReceiptNoVip = false;
                            SetBillHead(true);
                            setHangBtnText();
                            RestoreSet();
                            return;

                        }
                    }
                    else
                    {
                        // No member was confirmed by the discount: the bill head is refreshed and
                        // the static ID is emptied before returning.
                        SetBillHead(true);
                        //重恢前清空本次挂单中的会员信息
                        vipConsumerID = "";
                        return;
                    }
                }

            }
            else
            {
                if (!string.IsNullOrEmpty(vipSearchCode))
                {
                    VIPDiscount.DealVipParamHandle -= VipConfirmBtn;
                    VIPDiscount.DealVipParamHandle += VipConfirmBtn;
                    RetailBillEvents.ItemDiscount("VIPDiscount");
                }
                else
                {
                    // Outside a resume, an empty search code only moves the cursor.
                    ShowCursorLocation(false, false);
                }
                //VIP执行折扣后，设置可以显示悬浮框
                RetailBillEvents.IsNeedShowSettleMessage = true;
            }
        }

        #endregion

        /// <summary>
        /// Acts once per set of TimerTranFlag, and only while the search box has focus. The flag is
        /// cleared before ReadCardByEquipment, so later ticks do not read the card again.
        /// </summary>
        private void timer2_Tick(object sender, EventArgs e)
        {
            //Tab切换后执行Vip打折或会员积分抵款
            if (TimerTranFlag && VipSearchTxt.TextBox.Focused)
            {
                TimerTranFlag = false;
                ReadCardByEquipment();
            }
        }
    }
}
