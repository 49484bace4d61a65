using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.BarcodeInput
{
    /// <summary>
    /// The scan window of the stock documents (007 BaseProcess.AddByBarCode loads it by name): each
    /// barcode entered is parsed by the barcode rules, or else looked up in the item archive, checked,
    /// and added as a line of the document's grid.
    /// </summary>
    public class frmBarcodeInput : Form
    {
        private Label lblBarCode;
        private TextBox txtBarCode;
        private Label lblNumber;
        private TextBox txtNumber;
        private Label lblInfo;
        private BarcodeInputBase barcodeInput;

        public frmBarcodeInput()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The calling document's event handler and the AddByBarCode node with its vouchType.
        /// </summary>
        public ExternalMethodCallArgs ExternalMethodCall { get; set; }

        /// <summary>
        /// True for stock in/out documents; otherwise the document is a stock-count sheet.
        /// </summary>
        public bool IsInOutBill { get; set; }

        private void InitializeComponent()
        {
            lblBarCode = new Label();
            txtBarCode = new TextBox();
            lblNumber = new Label();
            txtNumber = new TextBox();
            lblInfo = new Label();
            SuspendLayout();
            lblBarCode.Location = new Point(12, 15);
            lblBarCode.Size = new Size(45, 20);
            lblBarCode.Text = UFIDA_Retail_BarcodeInput.RES_STR_CONTROL_frmBarcodeInput_lblBarCode_Text;
            txtBarCode.Location = new Point(60, 12);
            txtBarCode.Size = new Size(250, 21);
            txtBarCode.KeyDown += new KeyEventHandler(txtBarCode_KeyDown);
            lblNumber.Location = new Point(325, 15);
            lblNumber.Size = new Size(40, 20);
            lblNumber.Text = UFIDA_Retail_BarcodeInput.RES_STR_CONTROL_frmBarcodeInput_lblNumber_Text;
            txtNumber.Location = new Point(370, 12);
            txtNumber.Size = new Size(100, 21);
            txtNumber.Text = "1";
            lblInfo.Location = new Point(12, 45);
            lblInfo.Size = new Size(460, 40);
            lblInfo.ForeColor = Color.Red;
            ClientSize = new Size(484, 97);
            Controls.AddRange(new Control[] { lblBarCode, txtBarCode, lblNumber, txtNumber, lblInfo });
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            KeyPreview = true;
            Name = "frmBarcodeInput";
            StartPosition = FormStartPosition.CenterParent;
            Text = UFIDA_Retail_BarcodeInput.RES_STR_CONTROL_frmBarcodeInput_Text;
            KeyDown += new KeyEventHandler(frmBarcodeInput_KeyDown);
            ResumeLayout(false);
            PerformLayout();
        }

        private void frmBarcodeInput_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Escape)
            {
                Close();
            }
        }

        private void txtBarCode_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Enter)
            {
                e.SuppressKeyPress = true;
                lblInfo.Text = InputBarCode(txtBarCode.Text.Trim(), Tools.GetDblColumnValue(txtNumber.Text.Trim()));
                txtBarCode.SelectAll();
            }
        }

        /// <summary>
        /// Adds the item of one barcode to the grid, by the barcode rules first and by the item's
        /// own codes when no rule parses it; answers the message to show.
        /// </summary>
        public string InputBarCode(string barCode, double dblNumber)
        {
            if (barCode.Length == 0)
            {
                return UFIDA_Retail_BarcodeInput.RES_STR_INFO_0001;
            }
            if (dblNumber <= 0)
            {
                return UFIDA_Retail_BarcodeInput.RES_STR_INFO_0002;
            }
            string errInfo = "";
            try
            {
                if (barcodeInput == null)
                {
                    barcodeInput = IsInOutBill ? new BarcodeInputBase(ExternalMethodCall) : new BarcodeInputForRealStocks(ExternalMethodCall);
                }
                DataSet dsItems = null;
                int result = barcodeInput.StandardBarCode(barCode, dblNumber, ref dsItems, ref errInfo);
                bool added = false;
                if (result == 100)
                {
                    added = barcodeInput.BindGrid(dsItems, barCode, dblNumber, ref errInfo);
                }
                else if (result == -100)
                {
                    DataTable itemTable = null;
                    errInfo = "";
                    if (barcodeInput.ArchivesBarCode(barCode, dblNumber, ref itemTable, ref errInfo) == 100)
                    {
                        added = barcodeInput.BindGrid(itemTable, barCode, dblNumber, ref errInfo);
                    }
                }
                return added ? string.Format(UFIDA_Retail_BarcodeInput.RES_STR_INFO_0003, barCode) : errInfo;
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }
    }
}
