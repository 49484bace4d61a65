namespace UFIDA.Retail.RetailReceipt
{
    partial class UControlInfo
    {
        /// <summary>
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region 组件设计器生成的代码

        /// <summary>
        /// 设计器支持所需的方法 - 不要
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.labInfo6 = new UFIDA.Retail.RetailReceipt.UControlLabelInfo();
            this.labInfo3 = new UFIDA.Retail.RetailReceipt.UControlLabelInfo();
            this.labInfo5 = new UFIDA.Retail.RetailReceipt.UControlLabelInfo();
            this.labInfo2 = new UFIDA.Retail.RetailReceipt.UControlLabelInfo();
            this.labInfo4 = new UFIDA.Retail.RetailReceipt.UControlLabelInfo();
            this.labInfo1 = new UFIDA.Retail.RetailReceipt.UControlLabelInfo();
            this.tableLayoutPanel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Single;
            this.tableLayoutPanel1.ColumnCount = 2;
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel1.Controls.Add(this.labInfo6, 1, 2);
            this.tableLayoutPanel1.Controls.Add(this.labInfo3, 0, 2);
            this.tableLayoutPanel1.Controls.Add(this.labInfo5, 1, 1);
            this.tableLayoutPanel1.Controls.Add(this.labInfo2, 0, 1);
            this.tableLayoutPanel1.Controls.Add(this.labInfo4, 1, 0);
            this.tableLayoutPanel1.Controls.Add(this.labInfo1, 0, 0);
            this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel1.Font = new System.Drawing.Font("宋体", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.tableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 3;
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 34F));
            this.tableLayoutPanel1.Size = new System.Drawing.Size(346, 95);
            this.tableLayoutPanel1.TabIndex = 0;
            // 
            // labInfo6
            // 
            this.labInfo6.Caption = "卡类折扣：";
            this.labInfo6.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labInfo6.Location = new System.Drawing.Point(176, 66);
            this.labInfo6.Name = "labInfo6";
            this.labInfo6.Size = new System.Drawing.Size(166, 25);
            this.labInfo6.TabIndex = 5;
            this.labInfo6.Value = "0.00";
            // 
            // labInfo3
            // 
            this.labInfo3.Caption = "抹零金额：";
            this.labInfo3.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labInfo3.Location = new System.Drawing.Point(4, 66);
            this.labInfo3.Name = "labInfo3";
            this.labInfo3.Size = new System.Drawing.Size(165, 25);
            this.labInfo3.TabIndex = 4;
            this.labInfo3.Value = "0.00";
            // 
            // labInfo5
            // 
            this.labInfo5.Caption = "现场折扣：";
            this.labInfo5.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labInfo5.Location = new System.Drawing.Point(176, 35);
            this.labInfo5.Name = "labInfo5";
            this.labInfo5.Size = new System.Drawing.Size(166, 24);
            this.labInfo5.TabIndex = 3;
            this.labInfo5.Value = "0.00";
            // 
            // labInfo2
            // 
            this.labInfo2.Caption = "折扣金额：";
            this.labInfo2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labInfo2.Location = new System.Drawing.Point(4, 35);
            this.labInfo2.Name = "labInfo2";
            this.labInfo2.Size = new System.Drawing.Size(165, 24);
            this.labInfo2.TabIndex = 2;
            this.labInfo2.Value = "0.00";
            // 
            // labInfo4
            // 
            this.labInfo4.Caption = "促销优惠：";
            this.labInfo4.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labInfo4.Location = new System.Drawing.Point(176, 4);
            this.labInfo4.Name = "labInfo4";
            this.labInfo4.Size = new System.Drawing.Size(166, 24);
            this.labInfo4.TabIndex = 1;
            this.labInfo4.Value = "0.00";
            // 
            // labInfo1
            // 
            this.labInfo1.Caption = "货款总额：";
            this.labInfo1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labInfo1.Location = new System.Drawing.Point(4, 4);
            this.labInfo1.Name = "labInfo1";
            this.labInfo1.Size = new System.Drawing.Size(165, 24);
            this.labInfo1.TabIndex = 0;
            this.labInfo1.Value = "0.00";
            // 
            // UControlInfo
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.tableLayoutPanel1);
            this.Name = "UControlInfo";
            this.Size = new System.Drawing.Size(346, 95);
            this.tableLayoutPanel1.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
        private UControlLabelInfo labInfo6;
        private UControlLabelInfo labInfo3;
        private UControlLabelInfo labInfo5;
        private UControlLabelInfo labInfo2;
        private UControlLabelInfo labInfo4;
        private UControlLabelInfo labInfo1;
    }
}
