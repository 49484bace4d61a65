/*
 * Drives the payment form's screen-side behaviour: when it is first shown and later re-shown, it
 * prepares the settlement grid and lays out its panels, placing and sizing them differently for
 * the direct-collection pay type "直接收款" than for other pay types. The grid's DataTable holds one
 * row per settlement method, and the handlers here delete or re-price those rows, keep the current
 * row in view, and route Ctrl+letter shortcuts to the settlement buttons whose Tag matches. On
 * touch-panel setups the on-screen numeric keyboard is opened next to the form and its window
 * handle is registered with it, then unregistered on close. isFirstLoad is the shared gate:
 * FormPay_Shown clears it at its end, and only after that does FormPay_VisibleChanged reset the
 * grid on each re-show. Print-template names, localized captions and the gift-token code table's
 * columns are also prepared here.
 */
using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Components;
using UFIDA.Retail.Interfaces;
using System.Collections.Generic;
using Crownwood.DotNetMagic.Controls;
using UFIDA.Retail.TouchKeys;
using Hashtable = System.Collections.Hashtable;
using IButtonControl = System.Windows.Forms.IButtonControl;
using Label = System.Windows.Forms.Label;

namespace UFIDA.Retail.GatheringReceipt
{
    public partial class FormPay : UFormBaseNew, ICheckableForm
    {
        /// <summary>
        /// Runs once when the form first appears. For direct collection it makes the whole grid
        /// read-only if nothing is owed; otherwise it puts the first row's flotMoney cell into edit
        /// with the amount due. For any other pay type it only focuses the retail-voucher
        /// reference. It then sizes the panels and finally clears isFirstLoad.
        /// </summary>
        protected virtual void FormPay_Shown(object sender, EventArgs e)
        {
            if (m_sPayType == "直接收款")
            {
	            if (TotalOweMoney == 0)
                {
					myGridView.ReadOnly = true;

					myGridView.Focus();//焦点置于应付款圈

				}
                else
                {
                    myGridView.Select();
                    if (myGridView.Rows.Count > 0)
                    {
                        // The amount cell is made current, so that entering it starts the edit
                        // that EndEdit below commits and totals into the amount received.
                        myGridView.CurrentCell = myGridView["flotMoney", 0];
                        myGridView["flotMoney", 0].Selected = true;
	                    // For an owe sale the first settlement row starts at 0 and the grid's
	                    // OweMoney is 0, so nothing is pre-filled as collected; otherwise OweMoney
	                    // is the full TotalOweMoney.
	                    if (IsOweSale)
	                    {
		                    myGridView.OweMoney = 0;
		                    myGridView.CurrentCell.Value = 0;
	                    }
	                    else
	                    {
		                    myGridView.OweMoney = TotalOweMoney;
	                    }

                        myGridView.Focus();
                        // EndEdit commits whatever the cell holds, and BeginEdit(true) reopens it
                        // with its content selected, so the first keystroke replaces the amount
                        // instead of appending to it.
                        myGridView.EndEdit();
                        myGridView.BeginEdit(true);
                        myGridView["flotMoney", 0].Selected = true;
                    }
                }
            }
            else
            {
                refRetailVouch.Focus();
            }
            // ShowDisplay is passed 1 for the retail slip "零售单" and 3 for every other receipt
            // type; the same choice is repeated after each grid change in CellContentClick.
            ShowDisplay(m_sReceiptType == "零售单" ? 1 : 3);
            LoadMemo();
            if (m_sPayType == "直接收款" && !_isSavingCardMath)
            {
                // Keeps the current left edge and width, but stretches the form from the top to
                // the bottom of the primary screen's working area.
                this.Bounds = new Rectangle(this.Left, System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Top, this.Width, System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height);//从屏幕顶部到底部
                //根据结算方式选择按钮数量设置结算panel大小
                if (SettleLayoutPanel.Controls.Count > 10)
                {
                    this.SettlePanel.Size = new Size(547, 170);
                }
                else if (SettleLayoutPanel.Controls.Count > 5 && SettleLayoutPanel.Controls.Count <= 10)
                {
                    this.SettlePanel.Size = new Size(547, 120);
                }
                else
                {
                    this.SettlePanel.Size = new Size(547, 70);
                }
                SettleLayoutPanel.Location = new Point(10, 0);
                SettleLayoutPanel.Size = new Size(SettlePanel.Width - 10, SettlePanel.Height);
                this.palHead.Size = new Size(547, 54);
                this.txtMemo.Size = new Size(222, 35);
                this.BottomPanel.Size = new Size(800, 180);
                this.MainPanel.Size = new Size(547, this.Height - BottomPanel.Height);
                this.myGridView.Location = new Point(10, 0);
                this.myGridView.Height = this.palGrid.Height - 50;
                this.myGridView.Width = this.palGrid.Width - 20;
                // Halves whatever height the designer gave this label, using integer division.
                this.labEffectMoneyValue.Height = labEffectMoneyValue.Height / 2;
            }
            else
            {
                SettleLayoutPanel.Location = new Point(10, 0);
                SettleLayoutPanel.Size = new Size(SettlePanel.Width - 10, SettlePanel.Height);
                this.BottomPanel.Size = new Size(800, 150);
                this.MainPanel.Size = new Size(790, this.Height - BottomPanel.Height);
                // Centres the form horizontally and places its top at two thirds of the spare
                // vertical space. For example, a 1040-pixel working area and a 600-pixel form give
                // (1040 - 600) * 2 / 3 = 293 in integer arithmetic.
                this.Location =new System.Drawing.Point((System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width - this.Width) / 2,(System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - this.Height) * 2 / 3);
                this.myGridView.Location = new Point(10, 0);
                this.myGridView.Height = this.palGrid.Height - 50;
                this.myGridView.Width = this.palGrid.Width - 10;
            }
			this.txtShipmentDate.Size = this.txtMemo.Size;
			this.txtGatheringMoney.Size = this.txtMemo.Size;
            this.btnClose.Location = new Point(this.Width - this.btnClose.Width - 2, 2);
            // From here on FormPay_VisibleChanged reacts to the form being shown again; before
            // this point it ignores visibility changes, so the first show is handled only by this
            // method.
            isFirstLoad = false;
            this.txtGatheringMoney.TextBox.Font = new Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Regular);
            this.txtAllFactSellMoney.TextBox.Font = new Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Regular);
            this.txtPlanShipmentDateTiem.TextBox.Font = new Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Regular);
            this.txtShipmentDate.TextBox.Font = new Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Regular);
            this.btnClose.BackgroundImage = UFIDA.Retail.GatheringReceipt.Properties.Resources.btnClose;
            // Only when the form is embedded (not top-level) on a touch panel does it open the
            // numeric keyboard, at the form's left edge and halfway down, and register the form's
            // handle with it. Form_FormClosed unregisters that handle.
            if (!this.TopLevel && SysPara.GetBoolean("IsTouchPanel"))
            {
                Point Loc = this.Location;
                KeyboardControl.OpenKeyboard(Loc.X, this.Location.Y + (this.Height) / 2, true, InputMode.Numeric, SysPara.GetBoolean("IspopVirtkeyboard"));
                KeyboardControl.AddParentHandle(this.Handle);
            }
        }

        /// <summary>
        /// Handles every re-show after the first. For direct collection with an amount owed, it
        /// cuts the settlement table back to its first row and reopens that row's amount for
        /// editing with OweMoney reset to the total owed. With nothing owed, only the flotMoney
        /// column is made read-only.
        /// </summary>
        private void FormPay_VisibleChanged(object sender, System.EventArgs e)
        {
            if (!this.isFirstLoad)
            {
                if (this.Visible)
                {
                    if (m_sPayType == "直接收款")
                    {
                        if (this.TotalOweMoney == 0)
                        {
                            this.myGridView.Columns["flotMoney"].ReadOnly = true;
                        }
                        else
                        {
                            myGridView.Select();
                            if (myGridView.Rows.Count > 0)
                            {
                                DataTable dt = myGridView.DataSource as DataTable;

                                // Walks backwards from the last row down to index 1, so that each
                                // removal does not shift rows still to be visited. Row 0 is always
                                // kept, and rows already in the Deleted state are skipped. For
                                // example, 4 live rows lose indices 3, 2 and 1.
                                for (int i = dt.Rows.Count - 1; i >= 1; i--)
                                {
                                    if (dt.Rows[i].RowState != DataRowState.Deleted)
                                    {
                                        dt.Rows.Remove(dt.Rows[i]);
                                    }
                                }

                                myGridView.DataSource = dt;

                                this.myGridView.Columns["flotMoney"].ReadOnly = false;
                                myGridView["flotMoney", 0].Selected = true;
                                myGridView.OweMoney = TotalOweMoney;
                                myGridView.EndEdit();
                                myGridView.BeginEdit(true);
                                myGridView.Focus();
                                myGridView.Select();
                                myGridView["flotMoney", 0].Selected = true;
                            }
                        }
                    }
                    else
                    {
                        this.refRetailVouch.Focus();
                    }
                    // An embedded form restyles the cancel button: flat background colours, no
                    // background image, bold font, rounded corners and a fixed 80 x 40 size.
                    if (!this.TopLevel)
                    {
                        this.btnCancel.BackColor = Color.FromArgb(233, 248, 249);
                        this.btnCancel.BackgroundImage = null;
                        this.btnCancel.BorderColor = Color.FromArgb(96, 195, 235);
                        this.btnCancel.Font = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
                        this.btnCancel.ForeColor = Color.FromArgb(132, 209, 238);
                        this.btnCancel.HightLightFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
                        this.btnCancel.HightLightForeColor = Color.FromArgb(132, 209, 238);
                        this.btnCancel.IsRoundCorner = true;
                        this.btnCancel.IsLinearGradientBack = true;
                        this.btnCancel.Size = new Size(80, 40);
                    }
                }
            }
        }

        /// <summary>
        /// Depth-first search of f's control tree for the first Crownwood TabControl. Each child's
        /// subtree is searched before the next sibling, and null comes back when none exists.
        /// </summary>
        private Control GetControl(Control f)
        {
            Control control = null;
            foreach (Control c in f.Controls)
            {
                if (c is Crownwood.DotNetMagic.Controls.TabControl)
                {
                    return c;
                }
                else
                {
                    //递归查找
                    control = GetControl(c);
                    if (control != null)
                    {
                        return control;
                    }
                }
            }
            return control;
        }

        /// <summary>
        /// Returns false and shows a warning when canOpened is false. Otherwise the answer comes
        /// entirely from the settlement-style check in CommonForRMOperator.
        /// </summary>
        public bool CanOpen()
        {
            if (!this.canOpened)
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0110);
                return this.canOpened;
            }

            CommonForRMOperator comForRm = new CommonForRMOperator();
            return comForRm.SettleStyleCheckable();
        }

        /// <summary>
        /// Chooses print-template names. On the old-bill path only the back-item receipt template
        /// is set and ItemReceiptTemplate keeps its prior value; otherwise both back-item and item
        /// templates are set. Any exception is swallowed, which leaves whatever was assigned before
        /// it was thrown.
        /// </summary>
        private void SetPrintTemplate()
        {
            try
            {
                string sPrinterType = Tools.GetStringSysPara("PrinterType");

                if (this.IsOldBillOrNotOldBillBack)
                {
                    objGathPrintTemplate.BackItemReceiptTemplate = "LSDBackPrintReceipt";
                }
                else
                {
                    objGathPrintTemplate.BackItemReceiptTemplate = "LSDBackPrintPayment";
                    objGathPrintTemplate.ItemReceiptTemplate = "LSDPrintPayment";
                }
                // PrinterType "1" appends "_C" to both template names, including an
                // ItemReceiptTemplate that this method did not set on the old-bill path.
                if (sPrinterType == "1")
                {
                    objGathPrintTemplate.BackItemReceiptTemplate = objGathPrintTemplate.BackItemReceiptTemplate + "_C";
                    objGathPrintTemplate.ItemReceiptTemplate = objGathPrintTemplate.ItemReceiptTemplate + "_C";
                }

            }
            catch
            {
            }
        }

        /// <summary>
        /// Exposes the gathering print template object that SetPrintTemplate fills in.
        /// </summary>
        public MdlPrintTemplate GathPrintTemplate
        {
            get
            {
                return this.objGathPrintTemplate;
            }
            set
            {
                this.objGathPrintTemplate = value;
            }
        }

        public MdlPrintTemplate RetailPrintTemplate
        {
            get
            {
                return this.objRetailPrintTemplate;
            }
            set
            {
                this.objRetailPrintTemplate = value;
            }
        }

        /// <summary>
        /// Unregisters the form's handle from the touch keyboard whenever the touch-panel option is
        /// on.
        /// </summary>
        protected virtual void Form_FormClosed(object sender, FormClosedEventArgs e)
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                KeyboardControl.RemoveParentHandle(this.Handle);
            }
        }

        protected virtual void FormPay_Activated(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Keeps the current row in view. When it lies below the first displayed row, it is
        /// scrolled to the top. Otherwise two rows above it are shown as context, clamped at 0:
        /// current row 5 with row 8 at the top gives 3, and current row 1 gives 0.
        /// </summary>
        private void myGridView_CurrentCellChanged(object sender, EventArgs e)
        {
            if (this.myGridView.CurrentCell != null)
            {
                int rowIndex = this.myGridView.CurrentCell.RowIndex;
                if (this.myGridView.FirstDisplayedScrollingRowIndex < rowIndex)
                {
                    if (rowIndex <= this.myGridView.Rows.Count - 1)
                    {
                        this.myGridView.FirstDisplayedScrollingRowIndex = rowIndex;
                    }
                    else
                    {
                        this.myGridView.FirstDisplayedScrollingRowIndex = this.myGridView.Rows.Count - 1;
                    }
                }
                else
                {
                    if (rowIndex - 2 >= 0)
                    {
                        this.myGridView.FirstDisplayedScrollingRowIndex = rowIndex - 2;
                    }
                    else
                    {
                        this.myGridView.FirstDisplayedScrollingRowIndex = 0;
                    }
                }

            }
        }

        /// <summary>
        /// The shipment-date, presell and owe-customer panels all call ResizeForm when their
        /// visibility changes.
        /// </summary>
        private void PlShipmentDateTime_VisibleChanged(object sender, EventArgs e)
        {
            this.ResizeForm();
        }

        private void plPresell_VisibleChanged(object sender, EventArgs e)
        {
            this.ResizeForm();
        }

        /// <summary>
        /// Copies localized strings from the resource class into captions, tooltips, default
        /// control values, grid column headers, button texts and the form title. txtGatheringMoney
        /// gets its value and caption from two separate resource entries.
        /// </summary>
        private void ApplyUIText()
        {
            //控件显示文本
            this.txtMemo.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_label2_Text;
            this.txtMemo.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_label2_Text;
            this.refRetailVouch.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_refRetailVouch_Caption;
            this.refRetailVouch.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_refRetailVouch_ToolTips;
            this.txtGatheringMoney.ControlValue = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_txtGatheringMoney_Text;
            this.txtAllFactSellMoney.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_label5_Text;
            this.txtAllFactSellMoney.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_label5_Text;
            this.txtAllFactSellMoney.ControlValue = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_txtAllFactSellMoney_Text;
            this.txtGatheringMoney.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_label4_Text;
            this.txtPlanShipmentDateTiem.ControlValue = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_txtPlanShipmentDateTiem_Text;
            this.txtPlanShipmentDateTiem.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_label7_Text;
            this.txtPlanShipmentDateTiem.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_label7_Text;
            this.txtShipmentDate.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_label6_Text;
            this.txtShipmentDate.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_label6_Text;
            this.labRealMoneyValue.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_labRealMoneyValue_Text;
            this.labRealMoneyText.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_labRealMoneyText_Text;
            this.labEffectMoneyValue.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_labEffectMoneyValue_Text;
            this.labEffectMoneyText.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_labEffectMoneyText_Text;
            this.labOwnMoneyValue.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_labOwnMoneyValue_Text;
            this.labOwnMoneyText.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_labOwnMoneyText_Text;
            this.btnCancel.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_btnOK_Text;
            this.btnOwnMoney.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_btnOwnMoney_Text;
            this.refOweCustomer.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_refOweCustomer_Caption;
            this.refOweCustomer.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_refOweCustomer_ToolTips;

            this.fbitVipNoPoint.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_fbitVipNoPoint_HeaderText;
            this.fbitIsStoredCard.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_fbitIsStoredCard_HeaderText;
            this.fchrGatheringVouchDetailID.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_fchrGatheringVouchDetailID_HeaderText;
            this.colSettleID.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_colSettleID_HeaderText;
            this.fbitIsGiftToken.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_fbitIsGiftToken_HeaderText;
            this.colCash.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_colCash_HeaderText;
            this.colDefault.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_colDefault_HeaderText;
            this.colUserInterface.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_colUserInterface_HeaderText;
            this.colStyleName.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_colStyleName_HeaderText;
            this.colBankName.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_colBankName_HeaderText;
            this.colBankCode.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_colBankCode_HeaderText;
            this.colBillNo.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_colBillNo_HeaderText;
            this.flotMoney.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_flotMoney_HeaderText;
            this.flotOverflowMoney.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_flotOverflowMoney_HeaderText;
            this.fbitBank.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_fbitBank_HeaderText;
            this.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_Text;
            this.btnBank.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_btnBank_Text;
        }

        private void palOweCustomer_VisibleChanged(object sender, EventArgs e)
        {
            this.ResizeForm();
        }

        /// <summary>
        /// 创建删除列
        /// </summary>
        protected void CreateDeleteColumn()
        {
            // Builds a read-only, fixed-width, unsortable image column with the delete picture,
            // named colDelete so CellContentClick can recognise clicks on it.
            DataGridViewImageColumn dgCol = new DataGridViewImageColumn();
            dgCol.HeaderText = string.Empty;
            dgCol.Name = "colDelete";
            dgCol.ReadOnly = true;
            dgCol.Resizable = DataGridViewTriState.False;
            dgCol.SortMode = DataGridViewColumnSortMode.NotSortable;
            dgCol.Width = 76;
            System.Drawing.Image image = getImage("btnDel.png");
            dgCol.Image = image;
            dgCol.ImageLayout = DataGridViewImageCellLayout.Normal;
            // Inserted immediately after colModifyMoney, so CreateModifyMoneyColumn must run
            // first; otherwise Columns["colModifyMoney"] is null and this line throws.
            this.myGridView.Columns.Insert(myGridView.Columns["colModifyMoney"].Index + 1, dgCol);
        }

        /// <summary>
        /// 创建修改金额列
        /// </summary>
        protected void CreateModifyMoneyColumn()
        {
            DataGridViewImageColumn dgCol = new DataGridViewImageColumn();
            dgCol.HeaderText = string.Empty;
            dgCol.Name = "colModifyMoney";
            dgCol.ReadOnly = true;
            dgCol.Resizable = DataGridViewTriState.False;
            dgCol.SortMode = DataGridViewColumnSortMode.NotSortable;
            dgCol.Width = 90;
            System.Drawing.Image image = getImage("btnMoney.png");
            dgCol.Image = image;
            dgCol.ImageLayout = DataGridViewImageCellLayout.Normal;
            // The modify-amount column goes 3 positions after colStyleName when flotOverflowMoney
            // is visible, and 4 positions after it otherwise.
            if (this.myGridView.Columns["flotOverflowMoney"].Visible)
            {
                this.myGridView.Columns.Insert(this.myGridView.Columns["colStyleName"].Index + 3, dgCol);
            }
            else
            {
                this.myGridView.Columns.Insert(this.myGridView.Columns["colStyleName"].Index + 4, dgCol);
            }
        }

        /// <summary>
        /// Edits the bank name, bank code and bill number of the current settlement row in a dialog
        /// pre-filled from its cells. The values are written back only when the dialog returns OK,
        /// and with no current row only a warning is shown.
        /// </summary>
        private void btnBank_Click(object sender, EventArgs e)
        {
            if (this.myGridView.CurrentRow == null)
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0225);
                return;
            }

            FormBankInfo frmBank = new FormBankInfo();
            frmBank.BankName = Tools.GetStringColumnValue(this.myGridView.CurrentRow.Cells["colBankName"].Value);
            frmBank.BankCode = Tools.GetStringColumnValue(this.myGridView.CurrentRow.Cells["colBankCode"].Value);
            frmBank.BillNo = Tools.GetStringColumnValue(this.myGridView.CurrentRow.Cells["colBillNo"].Value);
            if (frmBank.ShowDialog() == DialogResult.OK)
            {
                this.myGridView.CurrentRow.Cells["colBankName"].Value = frmBank.BankName;
                this.myGridView.CurrentRow.Cells["colBankCode"].Value = frmBank.BankCode;
                this.myGridView.CurrentRow.Cells["colBillNo"].Value = frmBank.BillNo;
            }
        }

        /// <summary>
        /// Cancels opening the retail-voucher selector while the settlement grid has no rows.
        /// </summary>
        private void refRetailVouch_SelectFormOpenning(object sender, gerenalEventAgrs e)
        {
            if (this.myGridView.Rows.Count == 0)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0225);
                e.Cancel = true;
            }
        }

        /// <summary>
        /// Draws a one-pixel border one pixel inside the grid's width and height, so that its right
        /// and bottom edges stay within the visible area.
        /// </summary>
        private void myGridView_Paint(object sender, PaintEventArgs e)
        {
            System.Drawing.Pen pen = new Pen(new SolidBrush(this.Color_Grid_BorderColor), 1);
            e.Graphics.DrawRectangle(pen, new Rectangle(0, 0, this.myGridView.Width - 1, this.myGridView.Height - 1));
        }

        /// <summary>
        /// On an embedded touch-panel form, the keyboard opens lower for lower rows: 28 pixels per
        /// row index, capped at 6. For example, row 9 is capped to 6 and gives 168 pixels below the
        /// form's vertical middle.
        /// </summary>
        private void myGridView_CellBeginEdit(object sender, DataGridViewCellCancelEventArgs e)
        {
            if (!this.TopLevel && SysPara.GetBoolean("IsTouchPanel"))
            {
                int rowIndex = myGridView.CurrentCell.RowIndex;
                if (rowIndex > 6)
                {
                    rowIndex = 6;
                }
                Point Loc = this.Location;
                KeyboardControl.OpenKeyboard(Loc.X, this.Location.Y + rowIndex * 28 + (this.Height) / 2, true, InputMode.Numeric, SysPara.GetBoolean("IspopVirtkeyboard"));
                KeyboardControl.AddParentHandle(this.Handle);
            }
        }

        /// <summary>
        /// Acts on clicks in the two image columns. Both paths first find the settlement DataRow
        /// whose fchrSettleID equals the clicked row's colSettleID. Header clicks (row -1) are
        /// ignored.
        /// </summary>
        protected virtual void myGridView_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            if (e.RowIndex != -1)
            {
                DataGridViewRow row = myGridView.Rows[e.RowIndex];
                DataTable dtSettle = myGridView.DataSource as DataTable;
                DataRow[] rows = dtSettle.Select(string.Format("fchrSettleID='{0}'",
                    Tools.GetStringColumnValue(row.Cells["colSettleID"].Value)));
                #region 删除结算方式
                // Deleting a row also clears the data tied to it: a stored-card settlement is
                // removed from ObjSavingCardForm. For a gift token, the per-settlement extended
                // property is cleared and its code rows are dropped from GiftTokenCodeData, unless
                // a UYL gift token is in use, in which case the whole click is abandoned.
                if (e.ColumnIndex == this.myGridView.Columns["colDelete"].Index && e.RowIndex > -1)
                {
                    if (null != rows && rows.Length > 0)
                    {
                        if (Tools.GetBoolColumnValue(rows[0]["fbitIsStoredCard"]))
                        {
                            ObjSavingCardForm.Remove(
                               Tools.GetStringColumnValue(row.Cells["colSettleID"].Value));
                        }
                        if (Tools.GetBoolColumnValue(rows[0]["fbitIsGiftToken"]))
                        {
                            //使用了优利卡的时候为鼠标操作删除礼券取消
                            if (IsExistsUYLGiftToken()) return;

                            (myGridView.DataSource as DataTable).ExtendedProperties[
                                Tools.GetStringColumnValue(row.Cells["colSettleID"].Value)] = null;
                            if ((myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] != null)
                            {
                                DataTable giftTokenCodeData =  (myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] as DataTable;
                                DataRow[] _rows = giftTokenCodeData.Select(string.Format("fchrSettleID='{0}'",
                                Tools.GetStringColumnValue(row.Cells["colSettleID"].Value)));
                                if (_rows != null)
                                {
                                    // Select returns a separate array, so removing its rows from
                                    // giftTokenCodeData does not disturb this loop.
                                    foreach (DataRow item in _rows)
                                    {
                                        giftTokenCodeData.Rows.Remove(item);
                                    }
                                }
                            }
                        }
                        // Only the first matching settlement row is removed.
                        dtSettle.Rows.Remove(rows[0]);
                    }
                    // The total received is recomputed from the grid and the display refreshed
                    // even when no matching row was found.
                    this.TotalRealMoney = myGridView.GetSumMoney();
                    ShowDisplay(m_sReceiptType == "零售单" ? 1 : 3);
                }
                #endregion

                #region 修改结算方式金额
                if (e.ColumnIndex == this.myGridView.Columns["colModifyMoney"].Index && e.RowIndex > -1)
                {
                    // A gift-token row cannot be re-priced when the return is not a whole-bill
                    // return and a returned item is present. The message says gift-token
                    // settlement is not allowed for anything other than a whole return of the
                    // original bill.
                    if (null != rows && rows.Length > 0 && !IsAllBack && Tools.GetBoolColumnValue(rows[0]["fbitIsGiftToken"])&&IsExistBackItem)
                    {
                        RetailMessageBox.ShowInformation("非原单整单退货操作，不允许使用礼券结算！");
                        return;
                    }
                    // Re-pricing reuses the owe-money button's handler and then recomputes the
                    // total received from the grid.
                    this.btnOwnMoney_Click(sender, e);
                    this.TotalRealMoney = myGridView.GetSumMoney();
                    ShowDisplay(m_sReceiptType == "零售单" ? 1 : 3);
                }
                #endregion
            }
        }

        /// <summary>
        /// On a touch panel, the form and 184 pixels below it are treated as one block. If the
        /// block fits the working area, the form is moved so the block is vertically centred. For
        /// example, a 500-pixel form on a 1040-pixel area gives sum 684 and a top of 178. The
        /// keyboard then opens right under the form's bottom edge.
        /// </summary>
        private void FormPay_SizeChanged(object sender, EventArgs e)
        {
            if (this.Visible && SysPara.GetBoolean("IsTouchPanel"))
            {
                int sum = this.Height + 184;
                int screenHeight = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height;
                //如果窗口大且居于底部，则往上调整
                if (sum <= screenHeight)
                {
                    this.Location = new Point(this.Location.X, (screenHeight - sum) / 2);
                }

                Point Loc = this.Location;
                KeyboardControl.OpenKeyboard(Loc.X, this.Location.Y + this.Height, true, InputMode.Numeric, SysPara.GetBoolean("IspopVirtkeyboard"));
            }
        }

        private void ResizeForm()
        {
        }

        /// <summary>
        /// Turns Ctrl+letter into a settlement shortcut. Keys.ToString for Ctrl+B yields "B,
        /// Control", and splitting on ',' gives two parts whose first part, "B", is one character
        /// long. Combinations with more modifiers give three parts, and keys such as D1 give a
        /// longer first part, so both are ignored.
        /// </summary>
        private void FormPay_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            string keys = e.KeyData.ToString();
            string eventlabel = "";
            //处理形如 Alt,Shift,Down格式的按键
            if (keys.Contains("Control"))
            {
                if (keys.Split(",".ToCharArray())[0].Length.Equals(1) && keys.Split(",".ToCharArray()).Length == 2)
                {
                    eventlabel = keys.Split(",".ToCharArray())[0];
                }
            }

            if (eventlabel.Length == 1 && eventlabel[0] >= 'A')
            {
                // Any amount being typed is committed before a settlement button fires, so the
                // settlement sees the edited value.
                if (myGridView.CurrentCell != null && myGridView.CurrentCell.IsInEditMode)
                {
                    myGridView.EndEdit();
                }
                //根据单元格文本提交事件
                foreach (var item in settleButtons.Values)
                {
                    var button = item as UButton;
                    // Every settle button whose Tag matches the letter, ignoring case, is clicked,
                    // not just the first match.
                    if (button != null && button.Tag != null && button.Tag.ToString().ToLower() == eventlabel.ToLower())
                    {
                        btnSettle_Click(button, null);
                     }
                 }
            }

        }

        private void myGridView_KeyPress(object sender, KeyPressEventArgs e)
        {

            string keys = e.KeyChar.ToString();
            string eventlabel = "";
            //处理形如 Alt,Shift,Down格式的按键
            if (keys.Contains("Control"))
            {
                if (keys.Split(",".ToCharArray())[0].Length.Equals(1) && keys.Split(",".ToCharArray()).Length == 2)
                {
                    eventlabel = keys.Split(",".ToCharArray())[0];
                }
            }

            if (eventlabel.Length == 1 && eventlabel[0] >= 'A')
            {
                if (myGridView.CurrentCell != null && myGridView.CurrentCell.IsInEditMode)
                {
                    myGridView.EndEdit();
                }
                //根据单元格文本提交事件
                foreach (var item in settleButtons.Values)
                {
                    var button = item as UButton;
                    if (button != null && button.Tag != null && button.Tag.ToString().ToLower() == eventlabel.ToLower())
                    {
                        btnSettle_Click(button, null);
                    }
                }
            }
        }

        /// <summary>
        /// Draws a grey border around the panel, two pixels short at the bottom, then a white line
        /// along its left edge. Both pens are disposed by the using blocks.
        /// </summary>
        private void tablePanelShow_Paint(object sender, PaintEventArgs e)
        {
            Pen viewwayPen;
            using (viewwayPen = new Pen(Color.FromArgb(181, 181, 181)))
            {
                e.Graphics.DrawRectangle(viewwayPen, new Rectangle(0, 0, this.tablePanelShow.Width - 1, this.tablePanelShow.Height - 2));
            }
            using (viewwayPen = new Pen(Color.White))
            {
                e.Graphics.DrawLine(viewwayPen, new Point(0, 0), new Point(1, this.tablePanelShow.Height * 2));
            }
        }

        /// <summary>
        /// 由parent add child Field 构造表
        /// </summary>
        /// <param name="dtCodes"></param>
        /// <returns></returns>
        private DataTable GetTable(DataTable dtCodes)
        {
            if (dtCodes != null)
            {
                if (!dtCodes.Columns.Contains("fbitSN"))
                {
                    dtCodes.Columns.Add("fbitSN", System.Type.GetType("System.Int32"));
                }
                if (!dtCodes.Columns.Contains("fbitElecGift"))
                {
                    dtCodes.Columns.Add("fbitElecGift", System.Type.GetType("System.Int32"));
                }
                if (!dtCodes.Columns.Contains("fchrFailed"))
                {
                    dtCodes.Columns.Add("fchrFailed", System.Type.GetType("System.String"));
                }
                if (!dtCodes.Columns.Contains("fchrItemName"))
                {
                    dtCodes.Columns.Add("fchrItemName", System.Type.GetType("System.String"));
                }
                if (!dtCodes.Columns.Contains("fbitIsUYL"))
                {
                    dtCodes.Columns.Add("fbitIsUYL", System.Type.GetType("System.Int32"));
                }
                if (!dtCodes.Columns.Contains("fintUYLType"))
                {
                    dtCodes.Columns.Add("fintUYLType", System.Type.GetType("System.Int32"));
                }
                if (!dtCodes.Columns.Contains("fintUYLQuantity"))
                {
                    dtCodes.Columns.Add("fintUYLQuantity", System.Type.GetType("System.Double"));
                }
                if (!dtCodes.Columns.Contains("fchrICouponID"))
                {
                    dtCodes.Columns.Add("fchrICouponID", System.Type.GetType("System.String"));
                }
                if (!dtCodes.Columns.Contains("ts"))
                {
                    dtCodes.Columns.Add("ts", System.Type.GetType("System.String"));
                }
                if (!dtCodes.Columns.Contains("flotQuotePrice"))
                {
                    dtCodes.Columns.Add("flotQuotePrice", System.Type.GetType("System.Double"));
                }
                if (!dtCodes.Columns.Contains("flotQuantity"))
                {
                    dtCodes.Columns.Add("flotQuantity", System.Type.GetType("System.Double"));
                }
                if (!dtCodes.Columns.Contains("flotMoney"))
                {
                    dtCodes.Columns.Add("flotMoney", System.Type.GetType("System.Double"));
                }
                if (!dtCodes.Columns.Contains("fintBackRule"))
                {
                    dtCodes.Columns.Add("fintBackRule", System.Type.GetType("System.Int32"));
                }
                if (!dtCodes.Columns.Contains("fchrSql"))
                {
                    dtCodes.Columns.Add("fchrSql", System.Type.GetType("System.String"));
                }
                if (!dtCodes.Columns.Contains("fchrSN"))
                {
                    dtCodes.Columns.Add("fchrSN", System.Type.GetType("System.String"));
                }
                if (!dtCodes.Columns.Contains("fchrGTNO"))
                {
                    dtCodes.Columns.Add("fchrGTNO", System.Type.GetType("System.String"));
                }
                if (!dtCodes.Columns.Contains("fchrReceiptDetailID"))
                {
                    dtCodes.Columns.Add("fchrReceiptDetailID", System.Type.GetType("System.String"));
                }
            }
            return dtCodes;
        }

        /// <summary>
        /// Mirrors the e-invoice checkbox into isToeInvoice on every change.
        /// </summary>
        private void chbxEInvoice_CheckedChanged(object sender, EventArgs e)
        {
            isToeInvoice = chbxEInvoice.Checked;
        }

        /// <summary>
        /// Disposes the designer's component container, when there is one, on an explicit dispose,
        /// then lets the base form release the rest.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
