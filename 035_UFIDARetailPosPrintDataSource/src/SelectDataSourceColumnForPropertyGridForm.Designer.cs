namespace UFIDA.Retail.PosPrint.DataSource
{
    partial class SelectDataSourceColumnForPropertyGridForm
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SelectDataSourceColumnForPropertyGridForm));
            this.btnOk = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.propertyGrid1 = new System.Windows.Forms.PropertyGrid();
            this.btnDelDataTableColumn = new System.Windows.Forms.Button();
            this.btnAddDataTableColumn = new System.Windows.Forms.Button();
            this.lbDataSourceColumn = new System.Windows.Forms.ListBox();
            this.label1 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // btnOk
            // 
            this.btnOk.Location = new System.Drawing.Point(346, 331);
            this.btnOk.Name = "btnOk";
            this.btnOk.Size = new System.Drawing.Size(75, 25);
            this.btnOk.TabIndex = 15;
            this.btnOk.Text = "确定";
            this.btnOk.UseVisualStyleBackColor = true;
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(427, 331);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 25);
            this.btnCancel.TabIndex = 14;
            this.btnCancel.Text = "取消";
            this.btnCancel.UseVisualStyleBackColor = true;
            // 
            // propertyGrid1
            // 
            this.propertyGrid1.Location = new System.Drawing.Point(231, 42);
            this.propertyGrid1.Name = "propertyGrid1";
            this.propertyGrid1.Size = new System.Drawing.Size(271, 263);
            this.propertyGrid1.TabIndex = 13;
            // 
            // btnDelDataTableColumn
            // 
            this.btnDelDataTableColumn.Location = new System.Drawing.Point(120, 282);
            this.btnDelDataTableColumn.Name = "btnDelDataTableColumn";
            this.btnDelDataTableColumn.Size = new System.Drawing.Size(75, 25);
            this.btnDelDataTableColumn.TabIndex = 12;
            this.btnDelDataTableColumn.Text = "删除";
            this.btnDelDataTableColumn.UseVisualStyleBackColor = true;
            // 
            // btnAddDataTableColumn
            // 
            this.btnAddDataTableColumn.Location = new System.Drawing.Point(14, 282);
            this.btnAddDataTableColumn.Name = "btnAddDataTableColumn";
            this.btnAddDataTableColumn.Size = new System.Drawing.Size(75, 25);
            this.btnAddDataTableColumn.TabIndex = 11;
            this.btnAddDataTableColumn.Text = "添加";
            this.btnAddDataTableColumn.UseVisualStyleBackColor = true;
            // 
            // lbDataSourceColumn
            // 
            this.lbDataSourceColumn.FormattingEnabled = true;
            this.lbDataSourceColumn.ItemHeight = 12;
            this.lbDataSourceColumn.Location = new System.Drawing.Point(12, 42);
            this.lbDataSourceColumn.Name = "lbDataSourceColumn";
            this.lbDataSourceColumn.Size = new System.Drawing.Size(183, 220);
            this.lbDataSourceColumn.TabIndex = 10;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(12, 18);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(53, 12);
            this.label1.TabIndex = 9;
            this.label1.Text = "成员(&M):";
            // 
            // SelectDataSourceColumnForPropertyGridForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoScroll = true;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(523, 366);
            this.Controls.Add(this.btnOk);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.propertyGrid1);
            this.Controls.Add(this.btnDelDataTableColumn);
            this.Controls.Add(this.btnAddDataTableColumn);
            this.Controls.Add(this.lbDataSourceColumn);
            this.Controls.Add(this.label1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(531, 400);
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(531, 400);
            this.Name = "SelectDataSourceColumnForPropertyGridForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "添加数据列";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.Button btnOk;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.PropertyGrid propertyGrid1;
        private System.Windows.Forms.Button btnDelDataTableColumn;
        private System.Windows.Forms.Button btnAddDataTableColumn;
        private System.Windows.Forms.ListBox lbDataSourceColumn;
        private System.Windows.Forms.Label label1;
    }
}
