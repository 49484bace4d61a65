/*
 * Validates a settlement-style edit form before it is saved by scanning its controls twice. The
 * first pass reads the payment-type combo named "支付类型" and the "是否默认值" and "是否找零方式" checkboxes
 * into flags. The second pass applies rules that depend on those flags to every control. A
 * gift-token type with a checked restricted option, or a default or change-giving type without
 * "fbitSaleGathering" checked, shows a message and returns false. For stored-value card, 银联, 通联,
 * 微信 and 支付宝 types, any checked change-related checkbox is unchecked in place with a warning, and
 * validation still goes on.
 */
using System;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.WebServiceAgent;
using UFIDA.Retail.Business.Common;

namespace UFIDA.Retail.RetailReceipt
{
    public class SaveSettleStyle
    {
        public bool SettleStyle(Form modifyForm)
        {
            bool IsLiquan = false;
            string GiftTokenTips = string.Empty;
            string CKTips = string.Empty;
            bool IsCz = false;
            bool isDefaultSelected = false;//新增支付方式是否选中
            bool isRefundType = false;//新增支付方式是否找零
            bool isLq = false;//判断是否是礼券结算
            bool isYinlian = false;//判断是否是银行结算
            bool isAilipay = false;//判断是否是支付宝结算
            bool isWechat = false;//判断是否是微信支付结算
            bool isBankcardpay = false;//判断是否是通联结算

            // The first pass must finish before the second, because the rules need the flags no
            // matter where the combo and checkboxes sit in the Controls order.
            for (int i = 0; i < modifyForm.Controls.Count; i++)
            {
                if (modifyForm.Controls[i].Name.ToString() == "支付类型")
                {
                    // This cast assumes the control named "支付类型" is an ExComboBox; any other type
                    // throws InvalidCastException.
                    string strPzType = ((ExComboBox)modifyForm.Controls[i]).ControlValue;
                    // "礼券" and "储值卡" need an exact match, while the bank and wallet types use
                    // Contains. So any value that includes "微信", for example, sets isWechat.
                    if (strPzType == "礼券")
                    {
                        IsLiquan = true;
                    }
                    if (strPzType == "储值卡")
                    {
                        IsCz = true;
                    }
                    if (strPzType.Contains("银联"))
                    {
                        isYinlian = true;
                    }
                    if (strPzType.Contains("通联"))
                    {
                        isBankcardpay = true;
                    }
                    if (strPzType.Contains("微信"))
                    {
                        isWechat = true;
                    }
                    if (strPzType.Contains("支付宝"))
                    {
                        isAilipay = true;
                    }
                }
                // The && short-circuits, so the ExCheckBox cast only runs for the control with
                // that name.
                if (modifyForm.Controls[i].Name.ToString() == "是否默认值" && ((ExCheckBox)modifyForm.Controls[i]).Checked)
                {
                    isDefaultSelected = true;
                }
                if (modifyForm.Controls[i].Name.ToString() == "是否找零方式" && ((ExCheckBox)modifyForm.Controls[i]).Checked)
                {
                    isRefundType = true;
                }
            }
            for (int i = 0; i < modifyForm.Controls.Count; i++)
            {
                // A control's Tag is a comma-separated list. Field 5 equal to "IsGiftToken" marks
                // an option that is not allowed for gift tokens, and field 6 holds its message.
                // For example, "a,b,c,d,e,IsGiftToken,msg" splits into 7 parts and gives CKTips =
                // "msg". Tags with 6 parts or fewer are ignored.
                if (modifyForm.Controls[i].Tag != null && modifyForm.Controls[i].Tag.ToString() != string.Empty)
                {
                    string showinfo = modifyForm.Controls[i].Tag.ToString();

                    string[] str = showinfo.Split(',');
                    // CKTips is reset for each control so a tip from an earlier control cannot
                    // trigger a rejection here.
                    CKTips = string.Empty;
                    if (str.Length > 6 && !string.IsNullOrEmpty(str[5]))
                    {
                        if (str[5] == "IsGiftToken")
                        {
                            //礼券控制提示信息                           
                            CKTips = str[6];
                        }
                    }
                    if (IsLiquan && !string.IsNullOrEmpty(CKTips))
                    {
                        // Any control that carries such a tag is assumed to be an ExCheckBox. The
                        // first checked one ends validation with false.
                        if (((ExCheckBox)modifyForm.Controls[i]).Checked)
                        {
                            RetailMessageBox.ShowExclamation(CKTips);
                            return false;
                        }
                    }

                }

                //需要对结算方式做限制的勾选项。进行整理和判断


                if (isDefaultSelected)//如果新增结算方式被选中
                {
                    // A payment type marked as default needs the "fbitSaleGathering" checkbox
                    // checked; if it is not, the save is refused with resource message 0373.
                    if (modifyForm.Controls[i].Name.ToString() == "fbitSaleGathering")
                    {
                        ExCheckBox exCheckBox = (ExCheckBox)modifyForm.Controls[i];
                        if (!exCheckBox.Checked)
                        {
                            RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0373);
                            return false;
                        }
                    }
                }
                if (isRefundType)//如果新增结算方式为找零方式
                {
                    // The same requirement applies to a change-giving type, which is refused with
                    // resource message 0374.
                    if (modifyForm.Controls[i].Name.ToString() == "fbitSaleGathering")
                    {
                        ExCheckBox exCheckBox = (ExCheckBox)modifyForm.Controls[i];
                        if (!exCheckBox.Checked)
                        {
                            RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0374);
                            return false;
                        }
                    }
                }//限制支付方式不能为找零的
                // A checkbox counts as change-related when "找零" appears in its name or its text.
                // It is unchecked and a warning is shown, but the method does not return false, so
                // the save goes ahead with the corrected form.
                if (IsCz)
                {
                    if (modifyForm.Controls[i].Name.ToString().Contains("找零") || modifyForm.Controls[i].Text.Contains("找零"))
                    {
                        if (((ExCheckBox)modifyForm.Controls[i]).Checked)
                        {
                            ((ExCheckBox)modifyForm.Controls[i]).Checked = false;
                            RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0218);
                        }
                    }
                }
                // The same correction applies for 通联. If an earlier block has already unchecked
                // the box, this one sees it unchecked and shows no second warning.
                if (isBankcardpay)
                {
                    if (modifyForm.Controls[i].Name.ToString().Contains("找零") || modifyForm.Controls[i].Text.Contains("找零"))
                    {
                        if (((ExCheckBox)modifyForm.Controls[i]).Checked)
                        {
                            ((ExCheckBox)modifyForm.Controls[i]).Checked = false;
                            RetailMessageBox.ShowExclamation("通联结算不能同时设为找零方式！请确定！");
                        }
                    }
                }
                if (isWechat)
                {
                    if (modifyForm.Controls[i].Name.ToString().Contains("找零") || modifyForm.Controls[i].Text.Contains("找零"))
                    {
                        if (((ExCheckBox)modifyForm.Controls[i]).Checked)
                        {
                            ((ExCheckBox)modifyForm.Controls[i]).Checked = false;
                            RetailMessageBox.ShowExclamation("微信支付结算不能同时设为找零方式！请确定！");
                        }
                    }
                }
                if (isAilipay)
                {
                    if (modifyForm.Controls[i].Name.ToString().Contains("找零") || modifyForm.Controls[i].Text.Contains("找零"))
                    {
                        if (((ExCheckBox)modifyForm.Controls[i]).Checked)
                        {
                            ((ExCheckBox)modifyForm.Controls[i]).Checked = false;
                            RetailMessageBox.ShowExclamation("支付宝结算不能同时设为找零方式！请确定！");
                        }
                    }
                }
                //限制支付方式不能为找零的
                if (isYinlian)
                {
                    // The same correction applies for 银联, with resource message 0219.
                    if (modifyForm.Controls[i].Name.ToString().Contains("找零") || modifyForm.Controls[i].Text.Contains("找零"))
                    {
                        if (((ExCheckBox)modifyForm.Controls[i]).Checked)
                        {
                            ((ExCheckBox)modifyForm.Controls[i]).Checked = false;
                            RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0219);
                        }
                    }
                }
            }



            // True is returned when no rule rejected the form; any checkboxes unchecked above stay
            // unchecked on the form.
            return true;
        }

    }
}
