/*
 * A modal dialog that shows stored-value card rows from a caller-supplied DataTable in a read-only
 * grid and lets the user pick one. The DataTable constructor adds a computed status text column
 * and maps a six-column table style onto the table by name. Confirming through the OK button, the
 * Enter key or a double-click copies the current row's fields into the public fields and closes
 * with DialogResult.OK, so callers should read those fields only after ShowDialog returns OK.
 */
using System;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using System.Data;

namespace UFIDA.Retail.GatheringReceipt
{
    public class FormCardSelect : System.Windows.Forms.Form
    {
        private System.Windows.Forms.Panel palSubShow;
        private System.Windows.Forms.TableLayoutPanel tablePanelShow;

        private System.Windows.Forms.Label labRealMoneyValue;
        private System.Windows.Forms.Label labRealMoneyText;

        public System.Windows.Forms.Label labEffectMoneyValue;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Timer timer1;
        private System.ComponentModel.IContainer components;
        private DataGrid gridDeposits;
        private Button btnOK;
        #region properties
        /// <summary>
        /// Output fields that btnOK_Click fills from the chosen row; until then they keep these
        /// empty or false defaults.
        /// </summary>
        public string cardID = "";
        public string cardCode = "";
        public string flotAmount = "";
        public string phone = "";
        public string customerName = "";
        public bool   isStop = false;
        public string scid = ""; 
        #endregion
        #region ctor

        /// <summary>
        /// Leaves the grid with no table style and no data source, so nothing is listed.
        /// </summary>
        public FormCardSelect()
        {
            InitializeComponent();
            this.ApplyUIText();
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            gridDeposits.Select();
            gridDeposits.Focus();
            
        }

        public FormCardSelect(DataTable dt)
        {
            InitializeComponent();
            this.ApplyUIText();
            // The style is built before binding so that it can be mapped to the table name below.
            InitGrid();
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            //绑定数据
            gridDeposits.DataSource = dt;
            // With a null table the grid is bound to nothing and the style mapping is skipped.
            if (dt != null)
            {
                if (dt.Columns.Contains("fbitIsStop"))
                {
                    DataColumn dcIsStopText = new DataColumn("fbitIsStopText", typeof(string));
                    // The DataTable expression engine computes this display text from fbitIsStop
                    // for each row. The column is added to the caller's own table, not to a copy.
                    dcIsStopText.Expression = @"IIF(fbitIsStop=true, '停用', '启用')";
                    dt.Columns.Add(dcIsStopText);
                }
            }
            gridDeposits.DataSource = dt;
            if (dt != null)
            {
                gridDeposits.TableStyles[0].MappingName = dt.TableName;
            }
            gridDeposits.Select();
            gridDeposits.Focus();
        }
        #endregion
        #region private method
        /// <summary>
        /// Column widths are fractions of the grid width at call time. With the designer width of
        /// 550, integer division gives 45 for the status column and 91 for each of the other five,
        /// 500 in total.
        /// </summary>
        private void InitGrid()
        {
            //绑定表格属性
            DataGridTableStyle myGridTableStyle = new DataGridTableStyle();
            // Sorting is disabled so the grid's row index keeps matching the DataTable row index
            // that btnOK_Click relies on.
            myGridTableStyle.AllowSorting = false;
            DataGridTextBoxColumn textBoxColumn = new DataGridTextBoxColumn();
            textBoxColumn.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0199;
            textBoxColumn.MappingName = "fbitIsStopText";
            textBoxColumn.NullText = "";
            textBoxColumn.Width = gridDeposits.Width / 12;
            myGridTableStyle.GridColumnStyles.Add(textBoxColumn);

            textBoxColumn = new DataGridTextBoxColumn();
            textBoxColumn.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_cardcode_HeaderText;
            textBoxColumn.NullText = "";
            textBoxColumn.MappingName = "fchrStoredCardCode";
            textBoxColumn.Width = gridDeposits.Width / 6;
            myGridTableStyle.GridColumnStyles.Add(textBoxColumn);

            textBoxColumn = new DataGridTextBoxColumn();
            textBoxColumn.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0200;
            textBoxColumn.NullText = "";
            textBoxColumn.MappingName = "fchrCustomerName";
            textBoxColumn.Width = gridDeposits.Width / 6;
            myGridTableStyle.GridColumnStyles.Add(textBoxColumn);

            textBoxColumn = new DataGridTextBoxColumn();
            textBoxColumn.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0201;
            textBoxColumn.NullText = "";
            textBoxColumn.MappingName = "fchrCustomerCode";
            textBoxColumn.Width = gridDeposits.Width / 6;
            myGridTableStyle.GridColumnStyles.Add(textBoxColumn);

            textBoxColumn = new DataGridTextBoxColumn();
            textBoxColumn.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0202;
            textBoxColumn.NullText = "";
            textBoxColumn.MappingName = "fchrCustomerPhone";
            textBoxColumn.Width = gridDeposits.Width / 6;
            myGridTableStyle.GridColumnStyles.Add(textBoxColumn);

            textBoxColumn = new DataGridTextBoxColumn();
            textBoxColumn.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0203;
            textBoxColumn.NullText = "";
            // The format only affects DateTime values; other types are shown as plain text.
            textBoxColumn.Format = "yyyy-MM-dd HH:mm:ss";
            textBoxColumn.MappingName = "fdtmCreatedDate";
            textBoxColumn.Width = gridDeposits.Width / 6;
            myGridTableStyle.GridColumnStyles.Add(textBoxColumn);

            gridDeposits.TableStyles.Add(myGridTableStyle);
        }


        #endregion
        
        /// <summary>
        /// Disposing the container also releases timer1, which was created inside it.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                if(components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        #region Windows Form Designer generated code
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.palSubShow = new System.Windows.Forms.Panel();
            this.tablePanelShow = new System.Windows.Forms.TableLayoutPanel();
            this.labRealMoneyValue = new System.Windows.Forms.Label();
            this.labRealMoneyText = new System.Windows.Forms.Label();
            this.labEffectMoneyValue = new System.Windows.Forms.Label();
            this.btnCancel = new System.Windows.Forms.Button();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.gridDeposits = new System.Windows.Forms.DataGrid();
            this.btnOK = new System.Windows.Forms.Button();
            this.tablePanelShow.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gridDeposits)).BeginInit();
            this.SuspendLayout();
            // 
            // palSubShow
            // 
            this.palSubShow.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.palSubShow.Location = new System.Drawing.Point(0, 0);
            this.palSubShow.Name = "palSubShow";
            this.palSubShow.Size = new System.Drawing.Size(200, 100);
            this.palSubShow.TabIndex = 0;
            // 
            // tablePanelShow
            // 
            this.tablePanelShow.BackColor = System.Drawing.SystemColors.ControlText;
            this.tablePanelShow.ColumnCount = 5;
            this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 150F));
            this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 15F));
            this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 150F));
            this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tablePanelShow.Controls.Add(this.labRealMoneyValue, 1, 1);
            this.tablePanelShow.Controls.Add(this.labRealMoneyText, 0, 1);
            this.tablePanelShow.Location = new System.Drawing.Point(0, 0);
            this.tablePanelShow.Name = "tablePanelShow";
            this.tablePanelShow.RowCount = 2;
            this.tablePanelShow.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tablePanelShow.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tablePanelShow.Size = new System.Drawing.Size(200, 100);
            this.tablePanelShow.TabIndex = 0;
            // 
            // labRealMoneyValue
            // 
            this.labRealMoneyValue.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labRealMoneyValue.Font = new System.Drawing.Font("Times New Roman", 24F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.labRealMoneyValue.Location = new System.Drawing.Point(153, 20);
            this.labRealMoneyValue.Name = "labRealMoneyValue";
            this.labRealMoneyValue.Size = new System.Drawing.Size(1, 80);
            this.labRealMoneyValue.TabIndex = 6;
            this.labRealMoneyValue.Text = "0.00";
            this.labRealMoneyValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // labRealMoneyText
            // 
            this.labRealMoneyText.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labRealMoneyText.Font = new System.Drawing.Font("宋体", 18F, System.Drawing.FontStyle.Bold);
            this.labRealMoneyText.Location = new System.Drawing.Point(3, 20);
            this.labRealMoneyText.Name = "labRealMoneyText";
            this.labRealMoneyText.Size = new System.Drawing.Size(144, 80);
            this.labRealMoneyText.TabIndex = 5;
            this.labRealMoneyText.Text = "实收金额：";
            this.labRealMoneyText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // labEffectMoneyValue
            // 
            this.labEffectMoneyValue.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labEffectMoneyValue.Font = new System.Drawing.Font("Times New Roman", 30F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.labEffectMoneyValue.Location = new System.Drawing.Point(542, 0);
            this.labEffectMoneyValue.Name = "labEffectMoneyValue";
            this.labEffectMoneyValue.Size = new System.Drawing.Size(219, 91);
            this.labEffectMoneyValue.TabIndex = 4;
            this.labEffectMoneyValue.Text = "0.00";
            this.labEffectMoneyValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // btnCancel
            // 
            this.btnCancel.BackColor = System.Drawing.Color.AliceBlue;
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(573, 318);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(80, 28);
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Text = "取消(Esc)";
            this.btnCancel.UseVisualStyleBackColor = false;
            // 
            // timer1
            // 
            this.timer1.Interval = 500;
            // 
            // gridDeposits
            // 
            this.gridDeposits.CaptionVisible = false;
            this.gridDeposits.DataMember = "";
            this.gridDeposits.HeaderForeColor = System.Drawing.SystemColors.ControlText;
            this.gridDeposits.Location = new System.Drawing.Point(12, 12);
            this.gridDeposits.Name = "gridDeposits";
            this.gridDeposits.ReadOnly = true;
            this.gridDeposits.Size = new System.Drawing.Size(550, 334);
            this.gridDeposits.TabIndex = 0;
            this.gridDeposits.DoubleClick += new System.EventHandler(this.gridDeposits_DataGridDoubleClick);
            // 
            // btnOK
            // 
            this.btnOK.BackColor = System.Drawing.Color.AliceBlue;
            this.btnOK.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnOK.Location = new System.Drawing.Point(573, 12);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(80, 28);
            this.btnOK.TabIndex = 1;
            this.btnOK.Text = "确定(Enter)";
            this.btnOK.UseVisualStyleBackColor = false;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // FormCardSelect
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(220)))), ((int)(((byte)(240)))), ((int)(((byte)(255)))));
            this.ClientSize = new System.Drawing.Size(660, 356);
            this.Controls.Add(this.gridDeposits);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.btnCancel);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormCardSelect";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "请选择一个卡号进行操作";
            this.tablePanelShow.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.gridDeposits)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private void btnOK_Click(object sender, EventArgs e)
        {
            // CurrentRowIndex is -1 when there is no current row, for example when the table is
            // empty.
            if (gridDeposits.CurrentRowIndex != -1)
            {
                // The table must also hold fchrStoredCardID, flotAmount, fbitIsStop and fchrSCID
                // even though they are not all displayed, because the DataRow indexer throws on a
                // missing column name.
                DataRow dataRow = (gridDeposits.DataSource as DataTable).Rows[gridDeposits.CurrentRowIndex];
                this.cardID = Tools.GetStringColumnValue(dataRow["fchrStoredCardID"]);
                this.cardCode = Tools.GetStringColumnValue(dataRow["fchrStoredCardCode"]);
                this.flotAmount = Tools.GetStringColumnValue(dataRow["flotAmount"]);
                this.phone = Tools.GetStringColumnValue(dataRow["fchrCustomerPhone"]);
                this.customerName = Tools.GetStringColumnValue(dataRow["fchrCustomerName"]);
                this.isStop = Tools.GetBoolColumnValue(dataRow["fbitIsStop"]);
                this.scid = Tools.GetStringColumnValue(dataRow["fchrSCID"]);
                // Setting OK here overrides the Cancel result that btnOK carries in the designer.
                DialogResult = DialogResult.OK;
                Close();
            }
            else
            {
                // After the warning the dialog closes without an OK result, so the caller sees the
                // default output fields.
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0057);
                Close();
            }
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        private void gridDeposits_DataGridDoubleClick(object sender, EventArgs e)
        {
            // The double-click takes the same path as OK; btnOK_Click ignores the null sender and
            // arguments.
            btnOK_Click(null, null);
        }
        //ESC返回
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // Enter and Escape are caught here, before the focused grid can handle them, so both
            // keys work from any control. The key is still passed on to the base class afterwards.
            Keys key = keyData;
            switch (key)
            {
                case Keys.Return:
                    btnOK.PerformClick();
                    break;
                case Keys.Escape:
                    this.btnCancel.PerformClick();
                    break;
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }
        /// <summary>
        /// Replaces the designer's literal texts with resource strings. Both constructors call it
        /// right after InitializeComponent so the designer text never shows.
        /// </summary>
        private void ApplyUIText()
        {
            this.labRealMoneyValue.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardSelect_labRealMoneyValue_Text;
            this.labRealMoneyText.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardSelect_labRealMoneyText_Text;
            this.labEffectMoneyValue.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardSelect_labEffectMoneyValue_Text;
            this.btnCancel.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardSelect_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardSelect_btnOK_Text;
            this.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardSelect_Text;
        }
    }
}
