/*
 * Shows the gift-token DataTable passed to the constructor in a read-only, full-row-select grid
 * inside a padded panel, with a Close button docked below that also answers Escape.
 */
using System.Data;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 会员的线上礼券：显示联网查到的礼券（VIPOnlineOperater.LoadUYLGiftToken 的结果）。
    /// </summary>
    public class FormUYLGiftToken : Form
    {
        private Panel panelMain;
        private DataGridView dgvToken;
        private Button btnClose;

        public FormUYLGiftToken(DataTable giftTokens)
        {
            InitializeComponent();
            dgvToken.DataSource = giftTokens;
        }

        /// <summary>
        /// 礼券列表四周的留白
        /// </summary>
        public int PanelMargin
        {
            // Reads only the left padding, but the setter pads all four sides equally, so the
            // value read back matches the last one set (8 by default).
            get { return panelMain.Padding.Left; }
            set { panelMain.Padding = new Padding(value); }
        }

        private void InitializeComponent()
        {
            this.panelMain = new Panel();
            this.dgvToken = new DataGridView();
            this.btnClose = new Button();
            ((System.ComponentModel.ISupportInitialize)(this.dgvToken)).BeginInit();
            this.panelMain.SuspendLayout();
            this.SuspendLayout();
            this.dgvToken.AllowUserToAddRows = false;
            this.dgvToken.AllowUserToDeleteRows = false;
            this.dgvToken.BackgroundColor = Color.White;
            this.dgvToken.Dock = DockStyle.Fill;
            this.dgvToken.ReadOnly = true;
            this.dgvToken.RowHeadersVisible = false;
            this.dgvToken.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            this.dgvToken.Name = "dgvToken";
            this.panelMain.Controls.Add(this.dgvToken);
            this.panelMain.Dock = DockStyle.Fill;
            this.panelMain.Padding = new Padding(8);
            this.panelMain.Name = "panelMain";
            this.btnClose.Dock = DockStyle.Bottom;
            this.btnClose.Height = 32;
            this.btnClose.Name = "btnClose";
            this.btnClose.Text = "关闭";
            this.btnClose.DialogResult = DialogResult.Cancel;
            this.CancelButton = this.btnClose;
            this.ClientSize = new Size(640, 400);
            this.Controls.Add(this.panelMain);
            this.Controls.Add(this.btnClose);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormUYLGiftToken";
            this.ShowInTaskbar = false;
            this.Text = "线上礼券";
            ((System.ComponentModel.ISupportInitialize)(this.dgvToken)).EndInit();
            this.panelMain.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
