using System;
using System.Windows.Forms;
using System.Drawing;

namespace UFIDA.SecondDevelop.Controls
{
    public class FrmQuick : Form
    {
        private System.ComponentModel.IContainer components = null;
        private UCKeyBoard ucKeyBoard1;
        private Panel palMain;

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            palMain = new Panel();
            ucKeyBoard1 = new UCKeyBoard();
            palMain.SuspendLayout();
            SuspendLayout();
            // 
            // palMain
            // 
            palMain.BorderStyle = BorderStyle.FixedSingle;
            palMain.Controls.Add(ucKeyBoard1);
            palMain.Dock = DockStyle.Fill;
            palMain.Location = new Point(0, 0);
            palMain.Name = "palMain";
            palMain.Size = new Size(460, 160);
            palMain.TabIndex = 4;
            // 
            // ucKeyBoard1
            // 
            ucKeyBoard1.Location = new Point(1, 13);
            ucKeyBoard1.Name = "ucKeyBoard1";
            ucKeyBoard1.Size = new Size(457, 132);
            ucKeyBoard1.TabIndex = 0;
            // 
            // FrmQuick
            // 
            AutoScaleDimensions = new SizeF(6F, 12F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(460, 160);
            Controls.Add(palMain);
            FormBorderStyle = FormBorderStyle.None;
            Name = "FrmQuick";
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.Manual;
            Text = "FrmQuick";
            Load += FrmQuick_Load;
            palMain.ResumeLayout(false);
            ResumeLayout(false);
        }

        #region Code

        public FrmQuick()
        {
            InitializeComponent();
        }

        /// <summary>
        /// 键盘悬浮窗父控件,可供载入元件
        /// </summary>
        public Control ParentControl
        {
            get { return ucKeyBoard1.parentControl; }
            set { ucKeyBoard1.parentControl = value; }
        }

        /// <summary>
        /// 清除按钮功能
        /// </summary>
        private void btnClear_Click(object sender, EventArgs e)
        {
            ParentControl.Text = string.Empty;
        }
        /// <summary>
        /// 响应退出按钮
        /// </summary>
        private void btnReturn_Click(object sender, EventArgs e)
        {
            Close();
        }

        private void FrmQuick_Load(object sender, EventArgs e)
        {
        }

        #endregion
    }
}
