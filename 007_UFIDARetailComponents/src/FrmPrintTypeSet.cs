/*
 * Lets the user choose which installed printer a print type uses, and saves the choice in
 * PrintTypeToPrinter. The constructor lists the local printers and shows the currently stored
 * name; OK replaces the stored row.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Drawing.Printing;
using System.Windows.Forms;

using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 打印分类设置：为一个打印分类指定本机的打印机（表 PrintTypeToPrinter）
    /// </summary>
    public class FrmPrintTypeSet : Form
    {
        private readonly string printTypeID;
        private Label lblCode;
        private Label lblName;
        private Label lblPrinter;
        private ComboBox cboPrinter;
        private Button btnOK;
        private Button btnCancel;

        public FrmPrintTypeSet(string printTypeCode, string printTypeName, string printTypeID)
        {
            this.printTypeID = printTypeID;
            InitializeComponent();
            this.lblCode.Text = "打印分类编码：" + printTypeCode;
            this.lblName.Text = "打印分类名称：" + printTypeName;
            foreach (string printer in PrinterSettings.InstalledPrinters)
            {
                this.cboPrinter.Items.Add(printer);
            }
            object current = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text,
                "SELECT fchrPrinterName FROM PrintTypeToPrinter WHERE fchrPrintTypeID = @fchrPrintTypeID",
                new SqlParameter("@fchrPrintTypeID", printTypeID));
            // The stored name is set as free text, so it appears even when that printer is not
            // installed on this machine; no row or NULL shows an empty box.
            this.cboPrinter.Text = current == null || current == DBNull.Value ? string.Empty : current.ToString();
        }

        private void InitializeComponent()
        {
            this.lblCode = new Label();
            this.lblName = new Label();
            this.lblPrinter = new Label();
            this.cboPrinter = new ComboBox();
            this.btnOK = new Button();
            this.btnCancel = new Button();
            this.SuspendLayout();
            this.lblCode.Location = new Point(16, 16);
            this.lblCode.Size = new Size(320, 20);
            this.lblName.Location = new Point(16, 44);
            this.lblName.Size = new Size(320, 20);
            this.lblPrinter.Location = new Point(16, 76);
            this.lblPrinter.Size = new Size(70, 20);
            this.lblPrinter.Text = "打印机：";
            this.cboPrinter.Location = new Point(90, 72);
            this.cboPrinter.Size = new Size(246, 21);
            this.cboPrinter.Name = "cboPrinter";
            this.btnOK.Location = new Point(180, 112);
            this.btnOK.Size = new Size(75, 26);
            this.btnOK.Text = "确定";
            this.btnOK.Click += new EventHandler(btnOK_Click);
            this.btnCancel.Location = new Point(261, 112);
            this.btnCancel.Size = new Size(75, 26);
            this.btnCancel.Text = "取消";
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(352, 152);
            this.Controls.AddRange(new Control[] { this.lblCode, this.lblName, this.lblPrinter, this.cboPrinter, this.btnOK, this.btnCancel });
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FrmPrintTypeSet";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "打印分类设置";
            this.ResumeLayout(false);
        }

        /// <summary>
        /// 保存打印分类对应的打印机；打印机为空时取消对应
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            // Deleting first and inserting in the same batch leaves at most one row per print type
            // from this form. A blank or whitespace name only deletes, which removes the mapping.
            string sql = "DELETE FROM PrintTypeToPrinter WHERE fchrPrintTypeID = @fchrPrintTypeID";
            if (this.cboPrinter.Text.Trim().Length > 0)
            {
                sql += ";INSERT INTO PrintTypeToPrinter(fchrPrintTypeID, fchrPrinterName) VALUES(@fchrPrintTypeID, @fchrPrinterName)";
            }
            SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql,
                new SqlParameter("@fchrPrintTypeID", this.printTypeID), new SqlParameter("@fchrPrinterName", this.cboPrinter.Text.Trim()));
            this.DialogResult = DialogResult.OK;
            this.Close();
        }
    }
}
