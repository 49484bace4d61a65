/*
 * A fixed 300×80 dialog, centred on screen, with no control box and no taskbar entry. It shows one
 * centred label while online work runs, and the caller must close it.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.Business.Common
{
    /// <summary>
    /// 等待框：联机操作在后台进行时显示的提示窗体，由调用者关闭
    /// </summary>
    public class FrmWaitting : Form
    {
        private Label label1;

        public FrmWaitting()
        {
            InitializeComponent();
        }

        /// <summary>
        /// 显示指定的提示信息
        /// </summary>
        /// <param name="message">提示信息</param>
        public FrmWaitting(string message)
            : this()
        {
            // A null or empty message keeps the label's default resource text.
            if (!string.IsNullOrEmpty(message))
            {
                this.label1.Text = message;
            }
        }

        private void InitializeComponent()
        {
            this.label1 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.label1.Font = new System.Drawing.Font("宋体", 10.5F);
            this.label1.Name = "label1";
            this.label1.Text = UFIDA_Retail_Business_Common.RES_STR_CONTROL_FrmWaitting_label1_Text;
            this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // FrmWaitting
            // 
            this.ClientSize = new System.Drawing.Size(300, 80);
            this.ControlBox = false;
            this.Controls.Add(this.label1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Name = "FrmWaitting";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = UFIDA_Retail_Business_Common.RES_STR_CONTROL_FrmWaitting_Text;
            this.ResumeLayout(false);
        }
    }
}
