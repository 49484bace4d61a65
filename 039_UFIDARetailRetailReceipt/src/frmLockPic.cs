/*
 * Covers the working area with a borderless, semi-transparent form and, once that form is shown,
 * opens a frmLocked dialog owned by it. The cover closes itself unless the dialog returns OK, in
 * which case it stays open. The Load and Activated handlers are wired but do nothing.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 锁定遮罩
    /// </summary>
    public class frmLockPic : Form
    {
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// 锁定遮罩窗体
        /// </summary>
        public frmLockPic()
        {
            InitializeComponent();
            // Sizes the form to the primary screen's working area; the Location of 0,0 holds
            // because InitializeComponent sets a Manual start position.
            this.Width = SystemInformation.WorkingArea.Width;
            this.Height = SystemInformation.WorkingArea.Height;

            Location = new Point(0,0);  
           
        }

        /// <summary>
        /// 加载
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void frmLockPic_Load(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// 激活加锁窗体
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void frmLockPic_Activated(object sender, EventArgs e)
        {
        }

        private void frmLockPic_Shown(object sender, EventArgs e)
        {
            frmLocked frmD = new frmLocked();
            // Shown fires after the cover is visible, so the dialog opens above it; any result
            // other than OK closes the cover as well.
            if (DialogResult.OK != frmD.ShowDialog(this))
            {
                Close();
            }

            frmD = null;
        }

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
            this.SuspendLayout();
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.LightCyan;
            this.ClientSize = new System.Drawing.Size(292, 273);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "frmLockPic";
            this.Opacity = 0.8;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "frmLockPic";
            this.Shown += new System.EventHandler(this.frmLockPic_Shown);
            this.Activated += new System.EventHandler(this.frmLockPic_Activated);
            this.Load += new System.EventHandler(this.frmLockPic_Load);
            this.ResumeLayout(false);
        }
    }

    
}
