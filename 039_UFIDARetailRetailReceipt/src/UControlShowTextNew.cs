/*
 * Shows four bill totals (quantity, amount receivable, total and discount) as a grid of caption
 * and value labels. Each value setter stores its number and redraws all four texts through
 * ShowValues with the current format strings, and the format setters redraw the same way. The
 * colour, font and ForeColor properties restyle fixed groups of labels, treating the first two
 * rows and the last two rows separately.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 单据合计显示控件：数量、应收金额、合计金额、折扣金额
    /// </summary>
    public class UControlShowTextNew : UserControl
    {
        private double quantity;
        private double money;
        private double totalMoney;
        private double discountMoney;
        /// <summary>
        /// These are custom numeric formats. With "#0.00", a quantity of 3 shows as 3.00 and 0
        /// shows as 0.00.
        /// </summary>
        private string formateForQuantity = "#0.00";
        private string formateForMoney = "#0.00";
        /// <summary>
        /// Both colours start as white, but the labels change colour only when the setters run.
        /// </summary>
        private Color lightColor = Color.White;
        private Color darkColor = Color.White;

        private TableLayoutPanel tableLayout;
        private Label labQuantityName;
        private Label labQuantity;
        private Label labMoneyName;
        private Label labMoney;
        private Label label1;
        private Label labTotalMoney;
        private Label label2;
        private Label labDiscountMoney;

        public UControlShowTextNew()
        {
            // The labels must exist before ApplyUIText and ShowValues write into them.
            InitializeComponent();
            ApplyUIText();
            ShowValues();
        }

        /// <summary>
        /// 合计数量
        /// </summary>
        public double Quantity
        {
            get { return quantity; }
            // Every setter redraws all four values, not only its own.
            set { quantity = value; ShowValues(); }
        }

        /// <summary>
        /// 应收金额
        /// </summary>
        public double Money
        {
            get { return money; }
            set { money = value; ShowValues(); }
        }

        /// <summary>
        /// 合计金额
        /// </summary>
        public double TotalMoney
        {
            get { return totalMoney; }
            set { totalMoney = value; ShowValues(); }
        }

        /// <summary>
        /// 折扣金额
        /// </summary>
        public double DiscountMoney
        {
            get { return discountMoney; }
            set { discountMoney = value; ShowValues(); }
        }

        /// <summary>
        /// 数量显示格式
        /// </summary>
        [DefaultValue("#0.00")]
        public string FormateForQuantity
        {
            get { return formateForQuantity; }
            set { formateForQuantity = value; ShowValues(); }
        }

        /// <summary>
        /// 金额显示格式
        /// </summary>
        [DefaultValue("#0.00")]
        public string FormateForMoney
        {
            get { return formateForMoney; }
            set { formateForMoney = value; ShowValues(); }
        }

        /// <summary>
        /// 标题颜色
        /// </summary>
        public Color LightColor
        {
            get { return lightColor; }
            set
            {
                lightColor = value;
                // Only the captions of the quantity and receivable rows take this colour. Their
                // values follow ForeColor instead.
                labQuantityName.ForeColor = value;
                labMoneyName.ForeColor = value;
            }
        }

        /// <summary>
        /// 合计、折扣行的颜色
        /// </summary>
        public Color DarkColor
        {
            get { return darkColor; }
            set
            {
                darkColor = value;
                // Both the caption and the value of the total and discount rows take this colour.
                label1.ForeColor = value;
                label2.ForeColor = value;
                labTotalMoney.ForeColor = value;
                labDiscountMoney.ForeColor = value;
            }
        }

        /// <summary>
        /// 数量、应收金额的字体
        /// </summary>
        public Font TextFont
        {
            // The getter reads the receivable label's font, while the setter applies the font to
            // the quantity and receivable rows only.
            get { return labMoney.Font; }
            set
            {
                labQuantity.Font = value;
                labMoney.Font = value;
                labQuantityName.Font = value;
                labMoneyName.Font = value;
            }
        }

        protected override void OnForeColorChanged(System.EventArgs e)
        {
            base.OnForeColorChanged(e);
            // Keeps the first two values in step with ForeColor, while the total and discount
            // values keep DarkColor.
            labQuantity.ForeColor = this.ForeColor;
            labMoney.ForeColor = this.ForeColor;
        }

        private void ShowValues()
        {
            // Does nothing while the labels have not been created.
            if (labQuantity == null)
            {
                return;
            }
            // For example, 12.5 with "#0.00" shows as 12.50. The total and discount use the money
            // format.
            labQuantity.Text = quantity.ToString(formateForQuantity);
            labMoney.Text = money.ToString(formateForMoney);
            labTotalMoney.Text = totalMoney.ToString(formateForMoney);
            labDiscountMoney.Text = discountMoney.ToString(formateForMoney);
        }

        private void ApplyUIText()
        {
            labQuantityName.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UControlShowTextNew_labQuantityName_Text;
            labMoneyName.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UControlShowTextNew_labMoneyName_Text;
            label1.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UControlShowTextNew_label1_Text;
            label2.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UControlShowTextNew_label2_Text;
        }

        /// <summary>
        /// Builds a grid of four rows at 25% each and two columns at 40% and 60%. Row i holds
        /// names[i] in column 0 and values[i] in column 1, in the order quantity, receivable,
        /// total, discount.
        /// </summary>
        private void InitializeComponent()
        {
            this.tableLayout = new TableLayoutPanel();
            this.labQuantityName = new Label();
            this.labQuantity = new Label();
            this.labMoneyName = new Label();
            this.labMoney = new Label();
            this.label1 = new Label();
            this.labTotalMoney = new Label();
            this.label2 = new Label();
            this.labDiscountMoney = new Label();
            this.tableLayout.SuspendLayout();
            this.SuspendLayout();

            this.tableLayout.BackColor = Color.Transparent;
            this.tableLayout.ColumnCount = 2;
            this.tableLayout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 40F));
            this.tableLayout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 60F));
            this.tableLayout.RowCount = 4;
            for (int i = 0; i < 4; i++)
            {
                this.tableLayout.RowStyles.Add(new RowStyle(SizeType.Percent, 25F));
            }
            this.tableLayout.Dock = DockStyle.Fill;
            this.tableLayout.Margin = new Padding(0);
            this.tableLayout.Name = "tableLayout";

            Label[] names = new Label[] { labQuantityName, labMoneyName, label1, label2 };
            Label[] values = new Label[] { labQuantity, labMoney, labTotalMoney, labDiscountMoney };
            string[] ids = new string[] { "Quantity", "Money", "TotalMoney", "DiscountMoney" };
            for (int i = 0; i < 4; i++)
            {
                names[i].Dock = DockStyle.Fill;
                names[i].TextAlign = ContentAlignment.MiddleRight;
                names[i].BackColor = Color.Transparent;
                values[i].Dock = DockStyle.Fill;
                values[i].TextAlign = ContentAlignment.MiddleRight;
                values[i].BackColor = Color.Transparent;
                values[i].Name = "lab" + ids[i];
                this.tableLayout.Controls.Add(names[i], 0, i);
                this.tableLayout.Controls.Add(values[i], 1, i);
            }
            this.labQuantityName.Name = "labQuantityName";
            this.labMoneyName.Name = "labMoneyName";
            this.label1.Name = "label1";
            this.label2.Name = "label2";

            this.Controls.Add(this.tableLayout);
            this.Name = "UControlShowTextNew";
            this.Size = new Size(297, 127);
            this.tableLayout.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
