/*
 * Edits the shared PosPrintConfig print settings in a modal dialog. The constructor builds the
 * controls, replaces their captions with resource strings, and then copies every setting from
 * PosPrintConfig.Instance into them. The chosen fonts live in the two FontDialog components, and
 * the read-only text boxes only show them. OK writes every value back and calls Save. Cancel
 * closes without writing anything. The mode field carries three specific print modes through the
 * dialog, bypassing the combo box.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.PosPrint.Common;
using UFIDA.Retail.PosPrint.Utility;

namespace UFIDA.Retail.PosPrint.Design
{
    public class OptionForm : Form
    {
        private IContainer components = null;
        private Button btnOK;
        private Button btnCancel;
        private Label label2;
        private Label label3;
        private NumericUpDown numericUpDownLetterWidth;
        private FontDialog fontDialogPrint;
        private TextBox txtPrintFont;
        private Button btnPrintFont;
        private Label label1;
        private Label label4;
        private NumericUpDown numericUpDownCommonLetterWidth;
        private TextBox txtCommonPrintFont;
        private Button btnCommonPrintFont;
        private FontDialog fontDialogCommonPrint;
        private Label label5;
        private TextBox txtCutCommand;
        private Label label6;
        private NumericUpDown numericUpDownLinesBeforeCut;
        private TextBox txtPaperHeight;
        private CheckBox checkBoxPaperHeight;
        private Label label7;
        private ComboBox comboBoxPrintMode;

        /// <summary>
        /// Holds the configured print mode only when it is CommonPrintMode, CommonEscPrintMode2 or
        /// CommonEscPrintMode3. btnOK_Click then writes it back unchanged and ignores the combo box
        /// selection.
        /// </summary>
        private PrintMode mode;

        /// <summary>
        /// Disposes the designer container when it is set, then lets the base form release the
        /// controls.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// The captions set here are overwritten by ApplyUIText and CustomApplyUIText. Both
        /// letter-width spinners have one decimal place, a step of 0.1 and a minimum of 1.
        /// </summary>
        private void InitializeComponent()
        {
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.label2 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.numericUpDownLetterWidth = new System.Windows.Forms.NumericUpDown();
            this.fontDialogPrint = new System.Windows.Forms.FontDialog();
            this.txtPrintFont = new System.Windows.Forms.TextBox();
            this.btnPrintFont = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.numericUpDownCommonLetterWidth = new System.Windows.Forms.NumericUpDown();
            this.txtCommonPrintFont = new System.Windows.Forms.TextBox();
            this.btnCommonPrintFont = new System.Windows.Forms.Button();
            this.fontDialogCommonPrint = new System.Windows.Forms.FontDialog();
            this.label5 = new System.Windows.Forms.Label();
            this.txtCutCommand = new System.Windows.Forms.TextBox();
            this.label6 = new System.Windows.Forms.Label();
            this.numericUpDownLinesBeforeCut = new System.Windows.Forms.NumericUpDown();
            this.txtPaperHeight = new System.Windows.Forms.TextBox();
            this.checkBoxPaperHeight = new System.Windows.Forms.CheckBox();
            this.label7 = new System.Windows.Forms.Label();
            this.comboBoxPrintMode = new System.Windows.Forms.ComboBox();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownLetterWidth)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownCommonLetterWidth)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownLinesBeforeCut)).BeginInit();
            this.SuspendLayout();
            // 
            // btnOK
            // 
            this.btnOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnOK.Location = new System.Drawing.Point(215, 251);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 25);
            this.btnOK.TabIndex = 0;
            this.btnOK.Text = "确定(&O)";
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnCancel.Location = new System.Drawing.Point(296, 251);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 25);
            this.btnCancel.TabIndex = 1;
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // label2
            // 
            this.label2.Location = new System.Drawing.Point(7, 41);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(161, 12);
            this.label2.TabIndex = 3;
            this.label2.Text = "POS打印字宽:";
            this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label3
            // 
            this.label3.Location = new System.Drawing.Point(3, 15);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(165, 12);
            this.label3.TabIndex = 4;
            this.label3.Text = "POS打印字体:";
            this.label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // numericUpDownLetterWidth
            // 
            this.numericUpDownLetterWidth.DecimalPlaces = 1;
            this.numericUpDownLetterWidth.Increment = new decimal(new int[] {
            1,
            0,
            0,
            65536});
            this.numericUpDownLetterWidth.Location = new System.Drawing.Point(174, 39);
            this.numericUpDownLetterWidth.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.numericUpDownLetterWidth.Name = "numericUpDownLetterWidth";
            this.numericUpDownLetterWidth.Size = new System.Drawing.Size(167, 21);
            this.numericUpDownLetterWidth.TabIndex = 5;
            this.numericUpDownLetterWidth.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.numericUpDownLetterWidth.Value = new decimal(new int[] {
            5,
            0,
            0,
            0});
            // 
            // fontDialogPrint
            // 
            this.fontDialogPrint.AllowScriptChange = false;
            this.fontDialogPrint.AllowSimulations = false;
            this.fontDialogPrint.AllowVerticalFonts = false;
            this.fontDialogPrint.ShowEffects = false;
            // 
            // txtPrintFont
            // 
            this.txtPrintFont.Location = new System.Drawing.Point(174, 12);
            this.txtPrintFont.Name = "txtPrintFont";
            this.txtPrintFont.ReadOnly = true;
            this.txtPrintFont.Size = new System.Drawing.Size(134, 21);
            this.txtPrintFont.TabIndex = 6;
            // 
            // btnPrintFont
            // 
            this.btnPrintFont.Location = new System.Drawing.Point(308, 10);
            this.btnPrintFont.Name = "btnPrintFont";
            this.btnPrintFont.Size = new System.Drawing.Size(33, 23);
            this.btnPrintFont.TabIndex = 7;
            this.btnPrintFont.Text = "...";
            this.btnPrintFont.UseVisualStyleBackColor = true;
            this.btnPrintFont.Click += new System.EventHandler(this.btnPrintFont_Click);
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(1, 97);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(167, 12);
            this.label1.TabIndex = 3;
            this.label1.Text = "普通打印字宽:";
            this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label4
            // 
            this.label4.Location = new System.Drawing.Point(1, 69);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(167, 12);
            this.label4.TabIndex = 4;
            this.label4.Text = "普通打印字体:";
            this.label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // numericUpDownCommonLetterWidth
            // 
            this.numericUpDownCommonLetterWidth.DecimalPlaces = 1;
            this.numericUpDownCommonLetterWidth.Increment = new decimal(new int[] {
            1,
            0,
            0,
            65536});
            this.numericUpDownCommonLetterWidth.Location = new System.Drawing.Point(174, 95);
            this.numericUpDownCommonLetterWidth.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.numericUpDownCommonLetterWidth.Name = "numericUpDownCommonLetterWidth";
            this.numericUpDownCommonLetterWidth.Size = new System.Drawing.Size(167, 21);
            this.numericUpDownCommonLetterWidth.TabIndex = 5;
            this.numericUpDownCommonLetterWidth.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.numericUpDownCommonLetterWidth.Value = new decimal(new int[] {
            8,
            0,
            0,
            0});
            // 
            // txtCommonPrintFont
            // 
            this.txtCommonPrintFont.Location = new System.Drawing.Point(174, 66);
            this.txtCommonPrintFont.Name = "txtCommonPrintFont";
            this.txtCommonPrintFont.ReadOnly = true;
            this.txtCommonPrintFont.Size = new System.Drawing.Size(134, 21);
            this.txtCommonPrintFont.TabIndex = 6;
            // 
            // btnCommonPrintFont
            // 
            this.btnCommonPrintFont.Location = new System.Drawing.Point(308, 66);
            this.btnCommonPrintFont.Name = "btnCommonPrintFont";
            this.btnCommonPrintFont.Size = new System.Drawing.Size(33, 23);
            this.btnCommonPrintFont.TabIndex = 7;
            this.btnCommonPrintFont.Text = "...";
            this.btnCommonPrintFont.UseVisualStyleBackColor = true;
            this.btnCommonPrintFont.Click += new System.EventHandler(this.btnCommonPrintFont_Click);
            // 
            // fontDialogCommonPrint
            // 
            this.fontDialogCommonPrint.AllowScriptChange = false;
            this.fontDialogCommonPrint.AllowSimulations = false;
            this.fontDialogCommonPrint.AllowVerticalFonts = false;
            this.fontDialogCommonPrint.ShowEffects = false;
            // 
            // label5
            // 
            this.label5.Location = new System.Drawing.Point(10, 125);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(158, 12);
            this.label5.TabIndex = 3;
            this.label5.Text = "切纸指令:";
            this.label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // txtCutCommand
            // 
            this.txtCutCommand.Location = new System.Drawing.Point(174, 122);
            this.txtCutCommand.Name = "txtCutCommand";
            this.txtCutCommand.Size = new System.Drawing.Size(167, 21);
            this.txtCutCommand.TabIndex = 8;
            // 
            // label6
            // 
            this.label6.Location = new System.Drawing.Point(3, 151);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(165, 12);
            this.label6.TabIndex = 3;
            this.label6.Text = "自动走纸行数:";
            this.label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // numericUpDownLinesBeforeCut
            // 
            this.numericUpDownLinesBeforeCut.Location = new System.Drawing.Point(174, 149);
            this.numericUpDownLinesBeforeCut.Name = "numericUpDownLinesBeforeCut";
            this.numericUpDownLinesBeforeCut.Size = new System.Drawing.Size(167, 21);
            this.numericUpDownLinesBeforeCut.TabIndex = 5;
            this.numericUpDownLinesBeforeCut.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.numericUpDownLinesBeforeCut.Value = new decimal(new int[] {
            1,
            0,
            0,
            0});
            // 
            // txtPaperHeight
            // 
            this.txtPaperHeight.Location = new System.Drawing.Point(174, 180);
            this.txtPaperHeight.Name = "txtPaperHeight";
            this.txtPaperHeight.ReadOnly = true;
            this.txtPaperHeight.Size = new System.Drawing.Size(167, 21);
            this.txtPaperHeight.TabIndex = 10;
            // 
            // checkBoxPaperHeight
            // 
            this.checkBoxPaperHeight.Location = new System.Drawing.Point(60, 182);
            this.checkBoxPaperHeight.Name = "checkBoxPaperHeight";
            this.checkBoxPaperHeight.Size = new System.Drawing.Size(108, 16);
            this.checkBoxPaperHeight.TabIndex = 9;
            this.checkBoxPaperHeight.Text = "纸张高度:";
            this.checkBoxPaperHeight.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.checkBoxPaperHeight.UseVisualStyleBackColor = true;
            this.checkBoxPaperHeight.CheckedChanged += new System.EventHandler(this.checkBoxPaperHeight_CheckedChanged);
            // 
            // label7
            // 
            this.label7.Location = new System.Drawing.Point(1, 213);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(167, 12);
            this.label7.TabIndex = 12;
            this.label7.Text = "打印模式:";
            this.label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // comboBoxPrintMode
            // 
            this.comboBoxPrintMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxPrintMode.FormattingEnabled = true;
            this.comboBoxPrintMode.Items.AddRange(new object[] {
            "图文模式",
            "图片模式",
            "ESC指令模式"});
            this.comboBoxPrintMode.Location = new System.Drawing.Point(174, 210);
            this.comboBoxPrintMode.Name = "comboBoxPrintMode";
            this.comboBoxPrintMode.Size = new System.Drawing.Size(167, 20);
            this.comboBoxPrintMode.TabIndex = 13;
            // 
            // OptionForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(411, 288);
            this.Controls.Add(this.comboBoxPrintMode);
            this.Controls.Add(this.label7);
            this.Controls.Add(this.checkBoxPaperHeight);
            this.Controls.Add(this.txtPaperHeight);
            this.Controls.Add(this.txtCutCommand);
            this.Controls.Add(this.btnCommonPrintFont);
            this.Controls.Add(this.btnPrintFont);
            this.Controls.Add(this.txtCommonPrintFont);
            this.Controls.Add(this.txtPrintFont);
            this.Controls.Add(this.numericUpDownLinesBeforeCut);
            this.Controls.Add(this.numericUpDownCommonLetterWidth);
            this.Controls.Add(this.numericUpDownLetterWidth);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.label6);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.label5);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOK);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "OptionForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "选项";
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownLetterWidth)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownCommonLetterWidth)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownLinesBeforeCut)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        /// <summary>
        /// Order matters here. The controls must exist before captions are applied. The combo items
        /// must also be refilled before LoadSetting sets SelectedIndex, so that indexes point at
        /// the final three entries.
        /// </summary>
        public OptionForm()
        {
            InitializeComponent();
            ApplyUIText();
            this.CustomApplyUIText();
            LoadSetting();
        }

        private void LoadSetting()
        {
            txtPrintFont.Text = GetFontText(PosPrintConfig.Instance.PrintFontFamily, PosPrintConfig.Instance.PrintFontSize);
            // The dialog's Font, not the text box, is what btnOK_Click saves.
            fontDialogPrint.Font = new Font(PosPrintConfig.Instance.PrintFontFamily, PosPrintConfig.Instance.PrintFontSize);
            // Setting Value throws if the stored number falls outside the spinner's Minimum and
            // Maximum, so stored widths must be at least 1.
            numericUpDownLetterWidth.Value = Convert.ToDecimal(PosPrintConfig.Instance.LetterWidth);

            txtCommonPrintFont.Text = GetFontText(PosPrintConfig.Instance.CommonPrintFontFamily, PosPrintConfig.Instance.CommonPrintFontSize);
            fontDialogCommonPrint.Font = new Font(PosPrintConfig.Instance.CommonPrintFontFamily, PosPrintConfig.Instance.CommonPrintFontSize);
            numericUpDownCommonLetterWidth.Value = Convert.ToDecimal(PosPrintConfig.Instance.CommonLetterWidth);

            txtCutCommand.Text = PosPrintConfig.Instance.CutCommand;
            numericUpDownLinesBeforeCut.Value = Convert.ToDecimal(PosPrintConfig.Instance.LinesBeforeCut);

            bool isUsePaperHeight = PosPrintConfig.Instance.IsUsePaperHeight;
            if (isUsePaperHeight)
            {
                // Setting Checked also raises CheckedChanged, which makes the box editable as
                // well.
                checkBoxPaperHeight.Checked = true;
                txtPaperHeight.ReadOnly = false;
            }
            // Filled even when the option is off, so the stored height shows read-only and is kept
            // if the box is later checked.
            txtPaperHeight.Text = PosPrintConfig.Instance.PaperHeight.ToString();

            // For these three modes the combo box is left with no selection. For any other mode,
            // the enum's integer value becomes the combo index, so item order must match enum
            // order.
            if (PosPrintConfig.Instance.PrintMode == PrintMode.CommonPrintMode
                || PosPrintConfig.Instance.PrintMode == PrintMode.CommonEscPrintMode2
                || PosPrintConfig.Instance.PrintMode == PrintMode.CommonEscPrintMode3)
            {
                this.mode = PosPrintConfig.Instance.PrintMode;
            }
            else 
            {
                comboBoxPrintMode.SelectedIndex = Convert.ToInt32(PosPrintConfig.Instance.PrintMode);
            }
        }

        /// <summary>
        /// Formats a family and size for display with one decimal place. For example, family "X" at
        /// size 9 gives "X, 9.0pt", and at 12.5 gives "X, 12.5pt".
        /// </summary>
        private string GetFontText(string printFontFamily, float printFontSize)
        {
            string fontText = string.Format("{0}, {1}pt", printFontFamily, printFontSize.ToString("#0.0"));
            return fontText;
        }

        /// <summary>
        /// Copies every control into PosPrintConfig.Instance before saving. The spinner decimals
        /// are converted to float or int.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            PosPrintConfig.Instance.PrintFontFamily = fontDialogPrint.Font.FontFamily.Name;
            PosPrintConfig.Instance.PrintFontSize = fontDialogPrint.Font.Size;
            PosPrintConfig.Instance.LetterWidth = Convert.ToSingle(numericUpDownLetterWidth.Value);

            PosPrintConfig.Instance.CommonPrintFontFamily = fontDialogCommonPrint.Font.FontFamily.Name;
            PosPrintConfig.Instance.CommonPrintFontSize = fontDialogCommonPrint.Font.Size;
            PosPrintConfig.Instance.CommonLetterWidth = Convert.ToSingle(numericUpDownCommonLetterWidth.Value);

            PosPrintConfig.Instance.CutCommand = txtCutCommand.Text;
            PosPrintConfig.Instance.LinesBeforeCut = Convert.ToInt32(numericUpDownLinesBeforeCut.Value);

            if (this.mode.Equals(PrintMode.CommonPrintMode)
                || this.mode.Equals(PrintMode.CommonEscPrintMode2)
                || this.mode.Equals(PrintMode.CommonEscPrintMode3))
            {
                PosPrintConfig.Instance.PrintMode = this.mode;
            }
            else
            {
                // Casting SelectedIndex back to PrintMode depends on the combo items staying in
                // enum order.
                PosPrintConfig.Instance.PrintMode = (PrintMode)(comboBoxPrintMode.SelectedIndex);
            }

            // The height text is converted only when the box is checked, and it must hold an
            // integer. When the box is unchecked, the stored PaperHeight is left as it was.
            if (checkBoxPaperHeight.Checked)
            {
                PosPrintConfig.Instance.IsUsePaperHeight = true;
                PosPrintConfig.Instance.PaperHeight = Convert.ToInt32(txtPaperHeight.Text.Trim());
            }
            else
            {
                PosPrintConfig.Instance.IsUsePaperHeight = false;
            }
            // If Save throws, the error is shown and the dialog stays open. The values already
            // assigned to PosPrintConfig.Instance remain in memory.
            try
            {
                PosPrintConfig.Instance.Save();
                Close();
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowError(ex.Message);
            }
        }

        /// <summary>
        /// Nothing reaches PosPrintConfig, because only btnOK_Click writes to it.
        /// </summary>
        private void btnCancel_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// The display text is refreshed only when the user confirms the font dialog.
        /// </summary>
        private void btnPrintFont_Click(object sender, EventArgs e)
        {
            DialogResult result = fontDialogPrint.ShowDialog();
            if (result == DialogResult.OK)
            {
                txtPrintFont.Text = GetFontText(fontDialogPrint.Font.FontFamily.Name, fontDialogPrint.Font.Size);
            }
        }

        private void btnCommonPrintFont_Click(object sender, EventArgs e)
        {
            DialogResult result = fontDialogCommonPrint.ShowDialog();
            if (result == DialogResult.OK)
            {
                txtCommonPrintFont.Text = GetFontText(fontDialogCommonPrint.Font.FontFamily.Name, fontDialogCommonPrint.Font.Size);
            }
        }


        /// <summary>
        /// The paper height can be typed only while the option is checked.
        /// </summary>
        private void checkBoxPaperHeight_CheckedChanged(object sender, EventArgs e)
        {
            if (checkBoxPaperHeight.Checked)
            {
                txtPaperHeight.ReadOnly = false;
            }
            else 
            {
                txtPaperHeight.ReadOnly = true;
            }
        }

        /// <summary>
        /// Replaces the designer's three items with resource strings. The count and order must stay
        /// aligned with the PrintMode values used in LoadSetting and btnOK_Click.
        /// </summary>
        private void CustomApplyUIText()
        {
            comboBoxPrintMode.Items.Clear();
            comboBoxPrintMode.Items.AddRange(new object[] { UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0051, UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0052, UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0054});
        }

        /// <summary>
        /// Swaps every designer caption, including the window title, for its resource string.
        /// </summary>
        private void ApplyUIText()
        {
            btnOK.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_OptionForm_btnOK_Text;
            btnCancel.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_OptionForm_btnCancel_Text;
            label2.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_OptionForm_label2_Text;
            label3.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_OptionForm_label3_Text;
            btnPrintFont.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_OptionForm_btnPrintFont_Text;
            label1.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_OptionForm_label1_Text;
            label4.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_OptionForm_label4_Text;
            btnCommonPrintFont.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_OptionForm_btnCommonPrintFont_Text;
            label5.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_OptionForm_label5_Text;
            label6.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_OptionForm_label6_Text;
            checkBoxPaperHeight.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_OptionForm_checkBoxPaperHeight_Text;
            label7.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_OptionForm_label7_Text;
            this.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_OptionForm_Text;
        }
    }
}
