#pragma warning disable 1591

using System.Drawing;

namespace UFIDA.Retail.RetailReceipt.Forms
{
    public partial class FormGrid
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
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
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            this.myGridView = new UFIDA.Retail.RetailReceipt.UControlDataGrid();
            ((System.ComponentModel.ISupportInitialize)(this.myGridView)).BeginInit();
            this.SuspendLayout();
            // 
            // myGridView
            // 
            this.myGridView.AllowUserToAddRows = false;
            this.myGridView.AllowUserToDeleteRows = false;
            this.myGridView.AllowUserToOrderColumns = true;
            this.myGridView.AllowUserToResizeRows = false;
            dataGridViewCellStyle1.BackColor = System.Drawing.Color.Gainsboro;
            this.myGridView.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1;
            this.myGridView.BackgroundColor = System.Drawing.Color.White;
            this.myGridView.BorderStyle = System.Windows.Forms.BorderStyle.None;
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle2.BackColor = System.Drawing.Color.DarkBlue;
            dataGridViewCellStyle2.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Bold);
            dataGridViewCellStyle2.ForeColor = System.Drawing.Color.White;
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.myGridView.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle2;
            this.myGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle3.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.PaleTurquoise;
            dataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.Blue;
            dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.myGridView.DefaultCellStyle = dataGridViewCellStyle3;
            this.myGridView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.myGridView.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
            this.myGridView.GridColor = System.Drawing.Color.LightSteelBlue;
            this.myGridView.Location = new System.Drawing.Point(0, 0);
            this.myGridView.MultiSelect = false;
            this.myGridView.Name = "myGridView";
            this.myGridView.ReadOnly = true;
            dataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle4.BackColor = System.Drawing.Color.AliceBlue;
            dataGridViewCellStyle4.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            dataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.PaleTurquoise;
            dataGridViewCellStyle4.SelectionForeColor = System.Drawing.Color.Blue;
            dataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.myGridView.RowHeadersDefaultCellStyle = dataGridViewCellStyle4;
            this.myGridView.RowHeadersWidth = 40;
            this.myGridView.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.myGridView.RowTemplate.Height = 23;
            this.myGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.myGridView.Size = new System.Drawing.Size(292, 273);
            this.myGridView.TabIndex = 4;
            // 
            // FormGrid
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(292, 273);
            this.Controls.Add(this.myGridView);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "FormGrid";
            this.Text = "FormGrid";
            ((System.ComponentModel.ISupportInitialize)(this.myGridView)).EndInit();
            this.ResumeLayout(false);
        }

        #endregion

        #region 属性

        /// <summary>
        /// 获取或设置选定时背景颜色
        /// </summary>
        public Color SelectionBackColor
        {
            get
            {
                return this.myGridView.DefaultCellStyle.SelectionBackColor;
            }
            set
            {
                this.myGridView.DefaultCellStyle.SelectionBackColor = value;
                this.myGridView.RowHeadersDefaultCellStyle.SelectionBackColor = value;
            }
        }

        /// <summary>
        /// 获取或设置交替行背景颜色
        /// </summary>
        public Color AlternatingRowBackColor
        {
            get
            {
                return this.myGridView.AlternatingRowsDefaultCellStyle.BackColor;
            }
            set
            {
                this.myGridView.AlternatingRowsDefaultCellStyle.BackColor = value;
            }
        }


        /// <summary>
        /// 获取或设置默认行背景颜色
        /// </summary>
        public Color DefaultRowBackColor
        {
            get
            {
                return this.myGridView.RowsDefaultCellStyle.BackColor;
            }
            set
            {
                this.myGridView.RowsDefaultCellStyle.BackColor = value;
            }
        }

        /// <summary>
        /// 获取或设置选定时前景颜色
        /// </summary>
        public Color SelectionForeColor
        {
            get
            {
                return this.myGridView.DefaultCellStyle.SelectionForeColor;
            }
            set
            {
                this.myGridView.DefaultCellStyle.SelectionForeColor = value;
                this.myGridView.RowHeadersDefaultCellStyle.SelectionForeColor = value;
            }
        }
        /// <summary>
        /// 获取或设置交替行前景颜色
        /// </summary>
        public Color AlternatingRowForeColor
        {
            get
            {
                return this.myGridView.AlternatingRowsDefaultCellStyle.ForeColor;
            }
            set
            {
                this.myGridView.AlternatingRowsDefaultCellStyle.ForeColor = value;
            }
        }


        /// <summary>
        /// 获取或设置默认行前景颜色
        /// </summary>
        public Color DefaultRowForeColor
        {
            get
            {
                return this.myGridView.RowsDefaultCellStyle.ForeColor;
            }
            set
            {
                this.myGridView.RowsDefaultCellStyle.ForeColor = value;
            }
        }

        /// <summary>
        /// 获取或设置标题行背景颜色
        /// </summary>
        public Color CaptionBackColor
        {
            get
            {
                return this.myGridView.ColumnHeadersDefaultCellStyle.BackColor;
            }
            set
            {
                this.myGridView.ColumnHeadersDefaultCellStyle.BackColor = value;
            }
        }

        /// <summary>
        /// 获取或设置标题行前景颜色
        /// </summary>
        public Color CaptionForeColor
        {
            get
            {
                return this.myGridView.ColumnHeadersDefaultCellStyle.ForeColor;
            }
            set
            {
                this.myGridView.ColumnHeadersDefaultCellStyle.ForeColor = value;
            }
        }
        #endregion
    }
}

#pragma warning restore 1591
