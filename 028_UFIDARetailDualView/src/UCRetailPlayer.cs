/*
 * User control that shows the current sale line. Its four value labels are filled by BindData, and
 * a panel holds them beside their captions. The panel is visible only while the base class reports
 * retail data or design mode. Both overridden setters recompute that visibility, so it follows
 * whichever of the two changes.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.DualView
{
    /// <summary>
    /// 双屏的销售面板：显示正在销售的商品、单价、数量和金额；没有零售数据时只显示欢迎背景。
    /// </summary>
    public class UCRetailPlayer : UCDesignBase
    {
        private TableLayoutPanel tableLayoutPanel;
        private Label label1;
        private Label label2;
        private Label label3;
        private Label label4;
        private Label lblItemName;
        private Label lblPrice;
        private Label lblQuantity;
        private Label lblAmount;

        public UCRetailPlayer()
        {
            InitializeComponent();
            ApplyUIText();
        }

        public override bool DesignModel
        {
            get { return base.DesignModel; }
            set
            {
                base.DesignModel = value;
                // Called after the base setter so the visibility check reads the new value.
                ShowSale();
            }
        }

        public override bool IsRetail
        {
            get { return base.IsRetail; }
            set
            {
                base.IsRetail = value;
                ShowSale();
            }
        }

        /// <summary>
        /// 绑定当前销售行：ItemName、Price、Quantity、FactSellMoney；没有数据时清空。
        /// </summary>
        public void BindData(Dictionary<string, object> dcData)
        {
            lblItemName.Text = GetValue(dcData, "ItemName");
            lblPrice.Text = GetValue(dcData, "Price");
            lblQuantity.Text = GetValue(dcData, "Quantity");
            lblAmount.Text = GetValue(dcData, "FactSellMoney");
        }

        /// <summary>
        /// Returns an empty string for a null dictionary or a missing key, so BindData(null) clears
        /// all four labels. Other values are converted by Tools.GetStringColumnValue.
        /// </summary>
        private static string GetValue(Dictionary<string, object> dcData, string key)
        {
            object value;
            if (dcData == null || !dcData.TryGetValue(key, out value))
            {
                return string.Empty;
            }
            return Tools.GetStringColumnValue(value);
        }

        private void ShowSale()
        {
            // Until the panel exists there is nothing to show or hide, so the call does nothing.
            if (tableLayoutPanel != null)
            {
                tableLayoutPanel.Visible = IsRetail || DesignModel;
            }
        }

        /// <summary>
        /// Builds a 6-column, 2-row table: caption columns take 12% each and value columns 21–22%.
        /// The item name spans the five columns after its caption.
        /// </summary>
        private void InitializeComponent()
        {
            this.tableLayoutPanel = new TableLayoutPanel();
            this.label1 = new Label();
            this.label2 = new Label();
            this.label3 = new Label();
            this.label4 = new Label();
            this.lblItemName = new Label();
            this.lblPrice = new Label();
            this.lblQuantity = new Label();
            this.lblAmount = new Label();
            this.tableLayoutPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // tableLayoutPanel：第一行商品名称，第二行单价、数量、金额
            // 
            this.tableLayoutPanel.BackColor = Color.Transparent;
            this.tableLayoutPanel.ColumnCount = 6;
            this.tableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 12F));
            this.tableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 21F));
            this.tableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 12F));
            this.tableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 21F));
            this.tableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 12F));
            this.tableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 22F));
            this.tableLayoutPanel.Controls.Add(this.label1, 0, 0);
            this.tableLayoutPanel.Controls.Add(this.lblItemName, 1, 0);
            this.tableLayoutPanel.SetColumnSpan(this.lblItemName, 5);
            this.tableLayoutPanel.Controls.Add(this.label2, 0, 1);
            this.tableLayoutPanel.Controls.Add(this.lblPrice, 1, 1);
            this.tableLayoutPanel.Controls.Add(this.label3, 2, 1);
            this.tableLayoutPanel.Controls.Add(this.lblQuantity, 3, 1);
            this.tableLayoutPanel.Controls.Add(this.label4, 4, 1);
            this.tableLayoutPanel.Controls.Add(this.lblAmount, 5, 1);
            this.tableLayoutPanel.Dock = DockStyle.Fill;
            this.tableLayoutPanel.Name = "tableLayoutPanel";
            this.tableLayoutPanel.RowCount = 2;
            this.tableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            this.tableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            this.tableLayoutPanel.TabIndex = 0;
            foreach (Label label in new Label[] { label1, label2, label3, label4, lblItemName, lblPrice, lblQuantity, lblAmount })
            {
                label.AutoSize = false;
                label.BackColor = Color.Transparent;
                label.Dock = DockStyle.Fill;
                label.TextAlign = ContentAlignment.MiddleLeft;
            }
            this.label1.Name = "label1";
            this.label1.Text = "商品：";
            this.label2.Name = "label2";
            this.label2.Text = "单价：";
            this.label3.Name = "label3";
            this.label3.Text = "数量：";
            this.label4.Name = "label4";
            this.label4.Text = "金额：";
            this.lblItemName.Name = "lblItemName";
            this.lblPrice.Name = "lblPrice";
            this.lblQuantity.Name = "lblQuantity";
            this.lblAmount.Name = "lblAmount";
            // 
            // UCRetailPlayer
            // 
            this.Controls.Add(this.tableLayoutPanel);
            this.Name = "UCRetailPlayer";
            this.Size = new Size(879, 152);
            this.tableLayoutPanel.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Runs after InitializeComponent, so these resource strings replace the literal captions
        /// set there.
        /// </summary>
        private void ApplyUIText()
        {
            label1.Text = UFIDA_Retail_DualView.RES_STR_CONTROL_UCRetailPlayer_label1_Text;
            label2.Text = UFIDA_Retail_DualView.RES_STR_CONTROL_UCRetailPlayer_label2_Text;
            label3.Text = UFIDA_Retail_DualView.RES_STR_CONTROL_UCRetailPlayer_label3_Text;
            label4.Text = UFIDA_Retail_DualView.RES_STR_CONTROL_UCRetailPlayer_label4_Text;
        }
    }
}
