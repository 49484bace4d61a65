/*
 * Drives the payment form for retail receipts, returns, select-bill receipts and credit-sale
 * receipts. The amount properties store each value exactly as its label shows it, and setting the
 * received total recomputes the change. InitForm loads the XML receipt template, styles the
 * controls and the grid, narrows the settlement-method filter, and then calls InitGrid and
 * InitSettle. InitSettle reads the usable methods from SettleStyle, gives each one a hotkey, and
 * fills lstSettle and htKey. CreateSettleControl pages those methods into buttons. A click on a
 * method goes through AddSettle, which copies the method row into the grid's DataTable, and then
 * the totals are recomputed.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.DataAccess;

using UFIDA.Retail.Components;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.ReadCardEquipment;
using UFIDA.Retail.Utility;
using UFIDA.Retail.BankPosInterface;
using UFIDA.Retail.TouchKeys;

using UFIDA.Retail.Business.Common;

using System.Linq;

namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    ///  收款窗体
    /// </summary>
    public partial class FormPay : UFormBaseNew, ICheckableForm
    {
        #region -- 参数 --
        //应收总金额
        public double TotalOweMoney
        {
            get
            {
                return m_dblTotalOweMoney;
            }
            set
            {

                // The amount goes through the money format into the label and is then parsed back,
                // so the stored amount always equals the displayed one. With a two-decimal format,
                // 12.346 is stored as 12.35.
                labOwnMoneyValue.Text = value.ToString(SysPara.FormatMoney());
                m_dblTotalOweMoney = double.Parse(labOwnMoneyValue.Text);

                // A negative amount owed, as on a return, turns off AllowPlus on the grid.
                myGridView.AllowPlus = value >= 0;
            }

        }
        /// <summary>
        /// 总已收金额
        /// </summary>
        public double TotalRealMoney
        {
            get
            {
                return m_dblTotalRealMoney;
            }
            set
            {
                labRealMoneyValue.Text = value.ToString(SysPara.FormatMoney());
                m_dblTotalRealMoney = double.Parse(labRealMoneyValue.Text);

                // Change is the received total, rounded to MoneyDecimalDigits, minus the amount
                // owed. For example, owed 100 and received 120 gives 20.
                double money = Math.Round(value, Tools.GetIntSysPara("MoneyDecimalDigits")) - this.TotalOweMoney;
                // For a presale bill in the Generate or Receiveable state, or for a credit sale, a
                // shortfall is not shown as a negative. Received 80 against 100 owed gives 0
                // instead of -20.
                if (PresellBillState == (int)PresellBillState_Enum.Generate || PresellBillState == (int)PresellBillState_Enum.Receiveable || this.isOweSale)
                {
                    if (money < 0)
                    {
                        money = 0;
                    }
                }

                // The label is skipped only for a credit sale whose amount owed is zero or
                // negative. EffectMoneyValue is still updated in that case, so the label can lag
                // behind it.
                if (!this.IsOweSale || this.IsOweSale && this.TotalOweMoney > 0)
                {
                    labEffectMoneyValue.Text = money.ToString(SysPara.FormatMoney());
                }

                // This always rounds to two decimals, whatever MoneyDecimalDigits is set to.
                EffectMoneyValue = Math.Round(money, 2);

            }
        }
        /// <summary>
        /// 总实收金额
        /// </summary>
        public double TotalEffectMoney
        {
            get
            {
                // Read-only. The value is only produced as a side effect of setting
                // TotalRealMoney.
                return EffectMoneyValue;
            }
        }

        /// <summary>
        /// 零售单ID
        /// </summary>
        public string RetailVouchID
        {
            get
            {
                return m_sRetailVouchID;
            }
            set
            {
                m_sRetailVouchID = value;
            }
        }
        /// <summary>
        /// 收款单号
        /// </summary>
        public string GatheringVouchID
        {
            get
            {
                return m_sGatheringVouchID;
            }
        }
        /// <summary>
        /// 收款单据编码
        /// </summary>
        public string GatheringReceiptNo
        {
            get
            {
                return m_sGatheringReceiptNo;
            }
        }



        /// <summary>
        /// 记录零售单存在退货内容
        /// </summary>
        public bool IsExistBackItem
        {
            get
            {
                return isExistBackItem;
            }
            set
            {
                isExistBackItem = value;
            }
        }
        /// <summary>
        /// 记录零售单全部退货标志
        /// </summary>
        public bool IsAllBackItem
        {
            get
            {
                return isAllBackItem;
            }
            set
            {
                isAllBackItem = value;
            }
        }

        /// <summary>
        /// 单据日期
        /// </summary>
        public DateTime BillDate
        {
            set
            {
                receipDate = value;
            }
            get
            {
                // In every mode other than "直接收款", each read replaces the stored date with a newly
                // created bill date. A date assigned through the setter therefore survives only in
                // direct-payment mode.
                if (m_sPayType != "直接收款")
                {
                    receipDate = Tools.CreateBillDate();
                }
                return receipDate;
            }
        }

        public string PayString
        {
            get
            {
                // Returns "收" only for the "零售单" receipt type. Every other type, null included,
                // gets "退".
                if (m_sReceiptType == "零售单")
                {
                    return "收";
                }
                return "退";
            }
        }
        #endregion

        /// <summary>
        ///  初始化窗体
        /// </summary>
        protected void InitForm()
        {
            string templateName = "单据_零售单模板";
            string nontemplate = "单据_零售单";

            this.objTemplate = new XmlDocument();
            // The template file name is resolved through GetTemplateFileFullName. If that file
            // does not exist, the plain receipt file under DataPath\xml\Receipt is loaded instead.
            string path = Tools.GetTemplateFileFullName(string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"),templateName));
            if (!File.Exists(path))
            {
                path = string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), nontemplate);//如果该单据配置模板格式不存在，默认选取下面存在的模板格式
            }
            objTemplate.Load(path);

            InitControlStyle();

            InitGridStyle();

            // Outside saving-card mode, only methods whose fbitSaleGathering flag is 1 are kept,
            // whether or not they are top-up methods. This must be appended before InitSettle
            // runs, because InitSettle reads strSettleFilter.
            if (!this._isSavingCardMath)
            {
                this.strSettleFilter += " AND ((ISNULL(fbitStoredCardTopUp,0) = 0 AND ISNULL(fbitSaleGathering,0) = 1) OR (ISNULL(fbitStoredCardTopUp,0) = 1 AND ISNULL(fbitSaleGathering,0) = 1) )";
            }

            // InitGrid runs first, because AddSettle later adds rows to the grid's DataSource
            // table.
            this.InitGrid();
            this.InitSettle();
        }
        #region -- 界面样式设置 --
        /// <summary>
        /// 界面控件样式设置
        /// </summary>
        protected void InitControlStyle()
        {
            this.refOweCustomer.lblCaption.ForeColor = Color.FromArgb(96, 95, 95);
            this.refOweCustomer.TextBox.BorderColor = Color.FromArgb(181, 181, 181);
            this.refOweCustomer.IsTouchPanelStyle = true;

            this.refRetailVouch.lblCaption.ForeColor = Color.FromArgb(96, 95, 95);
            this.refRetailVouch.TextBox.BorderColor = Color.FromArgb(181, 181, 181);
            this.refRetailVouch.IsTouchPanelStyle = true;

            this.txtMemo.BorderColor = Color.FromArgb(181, 181, 181);
            
            this.btnOwnMoney.ForeColor = Color.Black;
            // The two total boxes are right-aligned and made non-editable below. They only display
            // values.
            this.txtAllFactSellMoney.TextBox.TextBox.TextAlign = HorizontalAlignment.Right;
            this.txtAllFactSellMoney.TextBox.BorderColor = Color.FromArgb(96, 95, 95);
            this.txtGatheringMoney.TextBox.TextBox.TextAlign = HorizontalAlignment.Right;
            this.txtGatheringMoney.TextBox.TextBox.BackColor = Color.FromArgb(96, 95, 95);

            //发货单日期不可输入，固定不可编辑
            txtPlanShipmentDateTiem.EnableControl = "False";
            txtShipmentDate.EnableControl = "False";

            this.txtAllFactSellMoney.EnableControl = "False";
            this.txtGatheringMoney.EnableControl = "False";
        }

        protected void InitGridStyle()
        {
            // This style is applied to the column headers: centred, regular weight, black on
            // white. The font is later replaced by a bold one.
            DataGridViewCellStyle rowHeadersCellStyle = new DataGridViewCellStyle();
            rowHeadersCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
            rowHeadersCellStyle.Font = new Font("微软雅黑", 10.5F, FontStyle.Regular, GraphicsUnit.Point);
            rowHeadersCellStyle.ForeColor = Color.Black;
            rowHeadersCellStyle.BackColor = Color.White;
            this.myGridView.ColumnHeadersDefaultCellStyle.ApplyStyle(rowHeadersCellStyle);

            DataGridViewCellStyle defaultCellStyle = new DataGridViewCellStyle();
            defaultCellStyle.Font = new Font("微软雅黑", 10.5F, FontStyle.Bold, GraphicsUnit.Point);
            defaultCellStyle.ForeColor = Color.Black;
            defaultCellStyle.BackColor = Color.White;
            defaultCellStyle.SelectionForeColor = Color.Black;
            // The selection colours match the normal colours, so a selected row does not change
            // colour, even with full-row selection.
            defaultCellStyle.SelectionBackColor = Color.White;
            this.myGridView.DefaultCellStyle.ApplyStyle(defaultCellStyle);

            this.myGridView.RowTemplate.Height = 39;
            this.myGridView.ColumnHeadersHeight = 24;
            this.myGridView.RowHeadersWidth = 24;
            this.myGridView.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.myGridView.CellBorderStyle = DataGridViewCellBorderStyle.None;
            this.myGridView.GridColor = Color.FromArgb(153, 153, 153);
            this.myGridView.ColumnHeadersDefaultCellStyle.Font = new Font("微软雅黑", 10.5F, FontStyle.Bold, GraphicsUnit.Point);
            this.myGridView.BorderStyle = BorderStyle.FixedSingle;
            this.myGridView.RowHeaderBackgroundImage = null;
            this.myGridView.RowHeaderHighLightBackgroundImage = null;
            this.myGridView.RowHeaderFont = new Font("微软雅黑", 10.5F, FontStyle.Bold, GraphicsUnit.Point);
            this.myGridView.RowHeaderForeColor = Color.White;
            this.myGridView.SelectionMode = DataGridViewSelectionMode.FullRowSelect;

            // The amount and overflow-amount columns use the same money format as the labels.
            this.flotMoney.DefaultCellStyle.Format = SysPara.FormatMoney();
            this.flotOverflowMoney.DefaultCellStyle.Format = SysPara.FormatMoney();

            // The modify-money and delete columns are added only after the grid styling is
            // applied.
            CreateModifyMoneyColumn();

            CreateDeleteColumn();
        }

        /// <summary>
        /// 初始化结算方式
        /// </summary>
        protected void InitSettle()
        {
            try
            {
                string filter = String.Empty;

                // The {0} placeholder receives the combined filter. Each row gets a new GUID as
                // its detail ID and zeroed amount and bank columns, so a row can be copied
                // straight into the grid. The default method is sorted first, then the rest by
                // settle code.
                string strSql = "SELECT fchrGatheringVouchDetailID=NewID(),fbitVipNoPoint,fbitIsStoredCard,fbitIsGiftToken,fbitCash,fbitDefault,isnull(varUserInterface,'') as varUserInterface,fchrSettleID,fchrSettleName,'' as fchrBankName,'' as fchrBankAccNo,'' as fchrNotesNo,0.00 as flotMoney,0.00 as flotOverflowMoney,fbitStoredCardTopUp,fbitSaleGathering,fbitBank,fbitAllinPayBank,fbitAllinPayWT,fbitWXPay,fbitPaypal,fintPayType FROM SettleStyle WITH(NOLOCK) WHERE fbitNoUsed=0 {0} ORDER BY fbitdefault DESC,fchrSettleCode";
                // When the system parameters turn off gift tokens or stored-value cards, those
                // methods are excluded.
                if (!SysPara.GetBoolean("IsGiftToken"))//不使用礼券
                {
                    filter = "  And  IsNull(fbitIsGiftToken,0)=0";
                }

                bool isUseCard = SysPara.GetBoolean("IsStoredCard");

                if (!SysPara.GetBoolean("IsStoredCard"))//不使用储值卡
                {
                    filter += "  And  IsNull(fbitIsStoredCard,0)=0";
                }

                // Saving-card mode keeps only cash, default or top-up methods. For receipt types
                // other than retail, it also removes bank, AllinPay, WeChat and PayPal methods and
                // pay types 8 to 14.
                if (this._isSavingCardMath)
                {
                    if (m_sReceiptType == "零售单")
                    {
                        strSettleFilter += " AND(ISNULL(fbitCash,0)=1 or (ISNULL(fbitDefault,0)=1) OR ((ISNULL(fbitStoredCardTopUp,0) = 1 AND ISNULL(fbitSaleGathering,0) = 0) OR (ISNULL(fbitStoredCardTopUp,0) = 1 AND ISNULL(fbitSaleGathering,0) = 1) )) ";
                    }
                    else
                    {
                        strSettleFilter += " AND(ISNULL(fbitCash,0)=1 or (ISNULL(fbitDefault,0)=1) OR ((ISNULL(fbitStoredCardTopUp,0) = 1 AND ISNULL(fbitSaleGathering,0) = 0) OR (ISNULL(fbitStoredCardTopUp,0) = 1 AND ISNULL(fbitSaleGathering,0) = 1) ))  and fbitAllinPayBank != 1 and fbitAllinPayWT != 1 and fbitBank != 1  AND fbitWXPay<>1 AND fbitPaypal<>1 and fintPayType!=8 and fintPayType!=9  and fintPayType!=10 and fintPayType!=11 and fintPayType!=12 and fintPayType!=13 and fintPayType!=14";
                    }
                }

                // A select-bill receipt outside saving-card mode excludes AllinPay bank and WT
                // methods and pay types 6 to 17.
                if (!this._isSavingCardMath && this.m_sPayType.Equals("选单收款"))
                {
                    strSettleFilter += " AND (fbitAllinPayBank<>1 AND fbitAllinPayWT<>1 and fintPayType!=6 and fintPayType!=7 and fintPayType!=8 and fintPayType!=9 and fintPayType!=10 and fintPayType!=11 and fintPayType!=12 and fintPayType!=13 and fintPayType!=14 and fintPayType!=15 and fintPayType!=16 and fintPayType!=17)";
                }
                // The credit-sale form hides the e-invoice option and keeps only methods with pay
                // type 0.
                if (this is FormOWEPay)
                {
                    this.chbxEInvoice.Visible = false;
                }

                if (this is FormOWEPay)
                {
                    this.strSettleFilter += " and ( fintPayType =0)";
                }

                if (!string.IsNullOrEmpty(strSettleFilter))
                {
                    filter += strSettleFilter;
                }
                strSql = string.Format(strSql, filter);

                string sConn = Tools.GetStringSysPara("SysConn");


                // The query runs on SysPara.ConnectionString. If it returns null, no methods are
                // listed and the page built below is empty.
                DataTable tableSettle = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                if (tableSettle != null)
                {
                    try
                    {
                        //设置默认结算方式
                        DataRow[] rows = tableSettle.Select("fbitDefault=1");
                        // Without a method flagged as default, the form is marked as unable to
                        // open. The method returns before any button is created.
                        if (rows == null || rows.Length == 0)
                        {
                            canOpened = false;
                            return;
                        }
                        m_sSettleID = rows[0]["fchrSettleID"].ToString();
                        strSettleName = rows[0]["fchrSettleName"].ToString();
                        //取一个现金类型结算方式
                        rows = tableSettle.Select("fbitCash=1");
                        if (rows == null || rows.Length == 0)
                        {
                            canOpened = false;
                            return;
                        }
                        m_sCashID = rows[0]["fchrSettleID"].ToString();

                        // In saving-card mode, the cash row found above is removed from the list
                        // if it is not a top-up method. m_sCashID still keeps its ID.
                        if (this._isSavingCardMath && !Tools.GetBoolColumnValue(rows[0]["fbitStoredCardTopUp"]))
                        {
                            tableSettle.Rows.Remove(rows[0]);
                            tableSettle.AcceptChanges();
                        }

                    }
                    catch (Exception ex)
                    {
                        // Any failure here is logged, and the method returns before the hotkeys
                        // are read and before the buttons are built.
                        Logger.WriteLine("FormPay.InitSettle error:" + ex.ToString());
                        return;

                    }
                    // This reloads the retail template by its fixed name into xmlDoc, without the
                    // name resolution and fallback used in InitForm.
                    string path = string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), "单据_零售单模板");
                    xmlDoc.Load(path);
                    //获取屏幕上键盘定义
                    XmlNode functionFragment = (XmlNode)xmlDoc.SelectSingleNode("Root/收款功能描述区");
                    htKey.Clear();
                    if (functionFragment != null)
                    {
                        // Each child element under "收款功能描述区" either rebinds a form function or
                        // assigns a hotkey to a settlement method. Remark, Voucher, Confirm and
                        // Cancel replace the default key text (F4, F3, F2, Esc) in the matching
                        // caption.
                        for (int i = 0; i < functionFragment.ChildNodes.Count; i++)
                        {
                            string name = Tools.GetStringAttribute(functionFragment.ChildNodes[i] as XmlElement, "Name");
                            string code = Tools.GetStringAttribute(functionFragment.ChildNodes[i] as XmlElement, "Key");
                            if (name == "Remark")
                            {
                                txtMemo.Caption = txtMemo.Caption.Replace("F4", code);
                                txtMemo.ToolTips = txtMemo.ToolTips.Replace("F4", code);
                                continue;
                            }
                            else if (name == "Voucher")
                            {
                                btnBank.Text = this.btnBank.Text.Replace("F3", code);
                                continue;
                            }
                            else if (name == "Confirm")
                            {
                                btnConfirm.Text = btnConfirm.Text.Replace("F2", code);
                                continue;
                            }
                            else if (name == "Cancel")
                            {
                                // "Escape" is shortened so the button shows "Esc" rather than the
                                // full key name.
                                code = code.Replace("Escape", "Esc");
                                btnCancel.Text = btnCancel.Text.Replace("Esc", code);
                                continue;
                            }

                            // Any other Name is treated as a settle ID. If that method survived
                            // the filters, it gets the template's Key and is placed in lstSettle
                            // in template order, ahead of all unlisted methods. If the same ID
                            // appears twice, Hashtable.Add throws, and the outer catch logs the
                            // error, so no buttons are built.
                            DataRow[] rows = tableSettle.Select(string.Format("fchrSettleID='{0}'", name));
                            if (rows.Length > 0)
                            {
                                htKey.Add(name, code);
                                lstSettle.Add(rows[0]);
                            }
                        }
                    }

                    // Methods the template did not list get consecutive letters starting at 'A'
                    // plus the number already in lstSettle. With three template entries, the next
                    // method gets 'D' (65 + 3). Past 26 entries the codes continue beyond 'Z' into
                    // '[' and so on.
                    foreach (DataRow row in tableSettle.Rows)
                    {
                        if (!htKey.Contains(Tools.GetStringColumnValue(row["fchrSettleID"])))
                        {
                            char key = (char)(65 + lstSettle.Count);
                            htKey.Add(Tools.GetStringColumnValue(row["fchrSettleID"]), key);
                            lstSettle.Add(row);
                        }
                    }
                }

                //添加所有的结算方式按钮
                CreateSettleControl(0);

            }
            catch (Exception e)
            {
                UFIDA.Retail.Utility.Logger.WriteLine(e.ToString());
            }
        }
        #endregion

        /// <summary>
        /// 创建结算方式控件
        /// </summary>
        /// <param name="index"></param>
        private void CreateSettleControl(int index)
        {
            int ItemCount = 0;
            ItemCount = 15;
            // A page holds 15 slots normally and 21 in saving-card, select-bill or credit-sale
            // mode. The size is kept in iCurPageItemCount for btn_PreClick.
            if (_isSavingCardMath || m_sPayType.Equals("选单收款") || this is FormOWEPay)
            {
                ItemCount = 21;
            }
            iCurPageItemCount = ItemCount;
            SettleLayoutPanel.Controls.Clear();
            int RowCount = 1;
            int RwoItemCount = 2;
            // For the start positions listed here, the page reserves two slots, one for a previous
            // button and one for a next button, instead of just the next slot. RwoItemCount marks
            // where the next button goes.
            switch (index)
            {
                case 14:
                case 27:
                case 40:
                    if (ItemCount == 15)
                    {
                        RowCount = 2;
                        RwoItemCount = 3;
                    }
                    break;
            }
            if (index == 20 && ItemCount == 21)
            {
                RowCount = 2;
                RwoItemCount = 3;
            }

            // On the first 15-slot page, positions 0 to 13 become buttons, 14 in all. At i = 13
            // the panel holds 14 controls rather than 15, so a next button fills the last slot. If
            // lstSettle has fewer than 14 entries, the loop ends before i = 13 and no next button
            // appears. At start position 14, the previous button plus positions 14 to 26 make 14
            // controls, and the next button is added at i = 26.
            for (int i = index; i < lstSettle.Count && i < index + ItemCount - RowCount; i++)
            {
                UButton btn = null;
                if (index != 0)
                {
                    if (i == index)
                    {
                        btn = new UButton();
                        // The previous button's Name is the current page's start position.
                        // btn_PreClick uses it to compute the page to go back to.
                        btn.Name = i.ToString();
                        btn.Text = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0226;
                        btn.Font = new Font("微软雅黑", 10.5f, FontStyle.Bold, GraphicsUnit.Point, ((byte)(134)));
                        btn.ForeColor = Color_Button_ForeColor;
                        btn.Size = new Size(100, 50);
                        btn.Margin = new Padding(1);
                        btn.BackColor = Color.FromArgb(93, 201, 237);
                        btn.BorderColor = Color_Button_BorderColor;
                        btn.TextImageRelation = TextImageRelation.ImageBeforeText;
                        btn.IsRoundCorner = true;
                        btn.TextWrap = false;
                        btn.Click += new EventHandler(btn_PreClick);
                        SettleLayoutPanel.Controls.Add(btn);
                        // settleButtons is keyed by button text. Only the first button created
                        // with a given text is kept, so later pages' previous and next buttons are
                        // not stored.
                        if (!settleButtons.ContainsKey(btn.Text))
                        {
                            settleButtons.Add(btn.Text, btn);
                        }
                    }
                }
                btn = new UButton();
                // The Name holds the method's position in lstSettle, which btnSettle_Click passes
                // to AddSettle. Every lstSettle row has an htKey entry, because InitSettle adds
                // both together.
                btn.Name = i.ToString();
                string key = htKey[Tools.GetStringColumnValue(lstSettle[i]["fchrSettleID"])].ToString();
                btn.Text = Tools.GetStringColumnValue(lstSettle[i]["fchrSettleName"]) + "(" + key + ")";
                btn.Tag = key;
                btn.Font = new Font("微软雅黑", 10.5f, FontStyle.Bold, GraphicsUnit.Point, ((byte)(134)));
                btn.ForeColor = Color_Button_ForeColor;
                btn.Size = new Size(100, 50);
                btn.Margin = new Padding(1);
               
                btn.BackColor = Color_Button_BackColor;
                btn.BorderColor = Color_Button_BorderColor;
                btn.MouseDownBackColor = Color_Button_MouseDownBackColor;
                btn.HightLightBorderColor = Color.FromArgb(255, 144, 0);
                btn.IsRoundCorner = true;
                btn.TextWrap = false;


                btn.Click += new EventHandler(btnSettle_Click);
                SettleLayoutPanel.Controls.Add(btn);
                if (!settleButtons.ContainsKey(btn.Text))
                {
                    settleButtons.Add(btn.Text, btn);
                }

                // The next button is appended only when this slot is reached and the panel is not
                // already full for the page.
                if (i == index + ItemCount - RwoItemCount && SettleLayoutPanel.Controls.Count != ItemCount * RowCount)
                {
                    btn = new UButton();
                    btn.Name = i.ToString();
                    btn.Text = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0227;
                    btn.Font = new Font("微软雅黑", 10.5f, FontStyle.Bold, GraphicsUnit.Point, ((byte)(134)));
                    btn.ForeColor = Color_Button_ForeColor;
                    btn.Size = new Size(100, 50);
                    btn.Margin = new Padding(1);
                    btn.BackColor = Color.FromArgb(93, 201, 237);
                    btn.BorderColor = Color_Button_BorderColor;
                    btn.TextImageRelation = TextImageRelation.ImageBeforeText;
                    btn.IsRoundCorner = true;
                    btn.TextWrap = false;
                    btn.Click += new EventHandler(btnNext_Click);
                    SettleLayoutPanel.Controls.Add(btn);
                    if (!settleButtons.ContainsKey(btn.Text))
                    {
                        settleButtons.Add(btn.Text, btn);
                    }
                }
            }
        }

        private void btn_PreClick(object sender, EventArgs args)
        {
            try
            {
                int Index = 0;
                UButton btn = sender as UButton;
                // The start position of the previous page is derived from the previous button's
                // Name, which is the current start. On working areas at least 1024 wide: a name
                // above 30 steps back by the page size minus 2 (40 with 15 slots gives 27), 27
                // gives 14, and any other name gives 0. On narrower screens, 6 gives 0 and any
                // other name steps back 5. Errors are ignored.
                if (Screen.PrimaryScreen.WorkingArea.Width >= 1024)
                {
                    if (Tools.GetIntColumnValue(btn.Name) > 30)
                    {
                        Index = (Tools.GetIntColumnValue(btn.Name) - (iCurPageItemCount - 2));
                    }
                    else if (Tools.GetIntColumnValue(btn.Name) == 27)
                    {
                        Index = Tools.GetIntColumnValue(btn.Name) - 13;
                    }
                    else if (Tools.GetIntColumnValue(btn.Name) == 8)
                    {
                        Index = (Tools.GetIntColumnValue(btn.Name) - 8);
                    }
                    else if (Tools.GetIntColumnValue(btn.Name) == 7)
                    {
                        Index = (Tools.GetIntColumnValue(btn.Name) - 7);
                    }
                    else
                    {
                        Index = (Tools.GetIntColumnValue(btn.Name) - Tools.GetIntColumnValue(btn.Name));
                    }
                }
                else
                {
                    if (Tools.GetIntColumnValue(btn.Name) == 6)
                    {
                        Index = (Tools.GetIntColumnValue(btn.Name) - 6);
                    }
                    else
                    {
                        Index = (Tools.GetIntColumnValue(btn.Name) - 5);
                    }
                }
                CreateSettleControl(Index);
            }
            catch { }
        }

        private void btnSettle_Click(object sender, EventArgs args)
        {
            UButton btn = sender as UButton;

            //使用礼券结算时，给出提示信息，并退出方法
            if (btn.Text.Contains("礼券") && IsExistGiftTokeyItem)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0181);
                return;
            }

            // AddSettle leaves the current cell on the amount cell of the new or existing row for
            // this method, so CurrentRow below is that row.
            bool hasAdd = AddSettle(Tools.GetIntColumnValue(btn.Name));

            if (!hasAdd)
            {
                return;
            }

            DataGridViewRow row = this.myGridView.Rows[myGridView.CurrentRow.Index];

            DataTable table = myGridView.DataSource as DataTable;
            DataRow[] rows = table.Select(string.Format("fchrSettleID='{0}'", Tools.GetStringColumnValue(row.Cells["colSettleID"].Value)));
            // AddSettle has already run by this point. For a gift-token method on a bill that has
            // return items but is not a whole-bill return, this check shows a message and skips
            // the total and keyboard steps.
            if (rows != null && rows.Length > 0 && !this.IsAllBack && Tools.GetBoolColumnValue(rows[0]["fbitIsGiftToken"]) && this.IsExistBackItem)
            {
                RetailMessageBox.ShowInformation("非原单整单退货操作，不允许使用礼券结算！");
                return;
            }
            btnOwnMoney_Click(sender, args);

            // Setting TotalRealMoney to the grid's sum also recomputes the change label and
            // EffectMoneyValue.
            this.TotalRealMoney = this.myGridView.GetSumMoney();
            this.ShowDisplay(m_sReceiptType == "零售单" ? (int)ReceiptButtonVisible_Enum.LEFT : (int)ReceiptButtonVisible_Enum.RIGHT);

            if (!this.TopLevel)
            {
                if (SysPara.GetBoolean("IsTouchPanel"))
                {
                    // When embedded on a touch panel, the numeric keyboard opens below the current
                    // row, at 28 pixels per row with the row index capped at 6. Row 9 gives
                    // Location.Y + 168 + Height / 2.
                    int rowIndex = myGridView.CurrentCell.RowIndex;
                    if (rowIndex > 6)
                    {
                        rowIndex = 6;
                    }
                    Point p = this.Location;
                    KeyboardControl.OpenKeyboard(p.X, this.Location.Y + rowIndex * 28 + this.Height / 2, true, InputMode.Numeric, SysPara.GetBoolean("IspopVirtkeyboard"));
                    KeyboardControl.AddParentHandle(this.Handle);
                }
            }
        }

        /// <summary>
        /// 查找结算方式集合中 结算方式的位置
        /// </summary>
        /// <param name="settleID"></param>
        /// <returns></returns>
        public int GetSettleIndex(string settleID)
        {
            // Returns the position of the first lstSettle row whose settle ID matches, or -1 when
            // none matches or the ID is absent.
            foreach (DataRow row in lstSettle)
            {
                if (row.Table.Columns.Contains("fchrSettleID"))
                {
                    if (Tools.GetStringColumnValue(row["fchrSettleID"]) == settleID)
                    {
                        return lstSettle.IndexOf(row);
                    }
                }
            }

            return -1;
        }

        /// <summary>
        /// 添加结算方式
        /// </summary>
        /// <param name="index"></param>
        public bool AddSettle(int index)
        {
            // Out-of-range positions are rejected without a message.
            if (index < 0 || index > lstSettle.Count - 1)
            {
                return false;
            }

            bool isGiftToken = Tools.GetBoolColumnValue(lstSettle[index]["fbitIsGiftToken"]);
            bool isStoreCard = Tools.GetBoolColumnValue(lstSettle[index]["fbitIsStoredCard"]);
            DataTable table = myGridView.DataSource as DataTable;
            DataRow newRow = table.NewRow();
            // The new row takes every value of the lstSettle row, including the detail GUID
            // created by the query.
            newRow.ItemArray = lstSettle[index].ItemArray;  //克隆行数据

            // If the grid already holds a pay type 15, 16 or 17 method with a different ID, adding
            // any other method is refused, not only another of those types. For example, with a
            // type 16 row present, adding cash is blocked until that row is deleted.
            DataRow[] checkRows = table.Select("(fintPayType = 15 or fintPayType = 16 or fintPayType = 17) and fchrSettleID <> '"
                + Tools.GetStringColumnValue(newRow["fchrSettleID"]) + "'");
            if (checkRows != null && checkRows.Length > 0)
            {
                RetailMessageBox.ShowInformation("当前已经存在 " +
                    Tools.GetStringColumnValue(checkRows[0]["fchrSettleName"]) + " 结算方式，且只能使用一种银联商务结算方式。如果继续使用请先删除后再添加。");
                return false;
            }

            // A method that is already in the grid is not added a second time. Focus moves to its
            // amount cell and the result is still true.
            DataRow[] rows = table.Select(string.Format("fchrSettleID='{0}'", Tools.GetStringColumnValue(newRow["fchrSettleID"])));
            if (rows != null && rows.Length == 0)
            {
                // A gift token needs a retail bill ID and is refused in the credit-sale form, in
                // saving-card mode, when stored-value card items are sold, or when
                // isAllowGiftToken is 0.
                bool isAddGiftToken = Tools.GetBoolColumnValue(newRow["fbitIsGiftToken"]);
                if (isAddGiftToken)
                {
                    if (this is FormOWEPay)
                    {
                        RetailMessageBox.ShowInformation("赊销收款处不允许使用礼券或者储值卡进行结算，请选择其他付款方式！");
                        return false;
                    }
                    if (string.IsNullOrEmpty(this.m_sRetailVouchID))
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0099);
                        return false;
                    }
                    if (this.IsSavingCardMath)
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0100);
                        return false;
                    }
                    if (this.IsExistCardCordItem)
                    {
                        RetailMessageBox.ShowInformation("销售储值卡商品时，不能采取礼券收款方式！");
                        return false;
                    }
                    if (isAllowGiftToken == 0)
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0101);
                        return false;
                    }
                }

                // A stored-value card has the same restrictions, except that the last check
                // refuses it when gift tokens are being sold instead of card items.
                bool isAddStoreCard = Tools.GetBoolColumnValue(newRow["fbitIsStoredCard"]);
                if (isAddStoreCard)
                {
                    if (this is FormOWEPay)
                    {
                        RetailMessageBox.ShowInformation("赊销收款处不允许使用礼券或者储值卡进行结算，请选择其他付款方式！");
                        return false;
                    }
                    if (string.IsNullOrEmpty(this.m_sRetailVouchID))
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0099);
                        return false;
                    }
                    if (this.IsSavingCardMath)
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0102);
                        return false;
                    }
                    if (isAllowStoreCard == 0)
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0103);
                        return false;
                    }
                    if (IsExistGiftTokeyItemAddMoney)
                    {
                        RetailMessageBox.ShowInformation("销售礼券时，不能用储值卡结算！");
                        return false;
                    }
                }

                table.Rows.Add(newRow);

                // The row just added is taken to be the last grid row.
                DataGridViewRow row = this.myGridView.Rows[myGridView.Rows.Count - 1];
                // The amount of a gift-token or stored-card row cannot be typed in. Other rows
                // become editable only when something is owed; when the amount owed is zero, their
                // read-only state is left unchanged.
                if (isGiftToken)
                {
                    row.Cells["colBankName"].ReadOnly = true;
                    row.Cells["colBankCode"].ReadOnly = true;
                    row.Cells["colBillNo"].ReadOnly = true;
                    row.Cells["flotMoney"].ReadOnly = true;
                }
                else if (isStoreCard)
                {
                    row.Cells["colBankName"].ReadOnly = true;
                    row.Cells["colBankCode"].ReadOnly = true;
                    row.Cells["colBillNo"].ReadOnly = true;
                    row.Cells["flotMoney"].ReadOnly = true;
                }
                else if (TotalOweMoney != 0)
                {
                    row.Cells["colBankName"].ReadOnly = false;
                    row.Cells["colBankCode"].ReadOnly = false;
                    row.Cells["colBillNo"].ReadOnly = false;
                    row.Cells["flotMoney"].ReadOnly = false;
                }
                this.myGridView.Focus();
                myGridView.CurrentCell = row.Cells["flotMoney"];
            }
            else
            {
                // Every matching row becomes the current cell in turn, so the last match is left
                // focused.
                for (int i = 0; i < table.Rows.Count; i++)
                {
                    if (Tools.GetStringColumnValue(table.Rows[i]["fchrSettleID"]) == Tools.GetStringColumnValue(newRow["fchrSettleID"]))
                    {
                        DataGridViewRow row = this.myGridView.Rows[i];
                        myGridView.CurrentCell = row.Cells["flotMoney"];
                    }
                }
            }

            return true;
        }
    }
}
