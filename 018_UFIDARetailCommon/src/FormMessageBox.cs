/*
 * Shows a small modal message dialog with an icon taken from explorer.exe, a text label and an OK
 * button, sized to fit the text. Either Show overload sizes the form through AdjustMySelf and
 * starts a timer that fades the dialog out and then clicks OK, so the call returns DialogResult.OK
 * whether the user clicked or the timer ran out.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.Common
{
    public class FormMessageBox : System.Windows.Forms.Form
    {
        [System.Runtime.InteropServices.DllImport("shell32.dll", EntryPoint = "ExtractIcon")]
        private static extern IntPtr ExtractIcon(IntPtr hInst, string lpszExeFileName, Int32 nIconIndex);

        private PictureBox picBoxInfo;
        Button btnOK;
        Timer myTimer;
        Label labInfo;

        /// <summary>
        /// Read once when the form is built. The fade step per tick is 0.4 divided by this value,
        /// and zero gives an infinite step under double division.
        /// </summary>
        int duration = SysPara.GetInteger("MessageBoxAutoCloseTime");

        /// <summary> 
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        public FormMessageBox()
        {
            //
            // Windows 窗体设计器支持所必需的
            //
            InitializeComponent();
            // Runs after InitializeComponent, so the resource strings replace the designer's
            // button and title text.
            ApplyUIText();
        }

        /// <summary> 
        /// 清理所有正在使用的资源。
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if(components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        #region Windows 窗体设计器生成的代码
        /// <summary>
        /// 设计器支持所需的方法 - 不要使用代码编辑器修改
        /// 此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.labInfo = new System.Windows.Forms.Label();
            this.picBoxInfo = new System.Windows.Forms.PictureBox();
            this.btnOK = new System.Windows.Forms.Button();
            this.myTimer = new System.Windows.Forms.Timer(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.picBoxInfo)).BeginInit();
            this.SuspendLayout();
            // 
            // labInfo
            // 
            this.labInfo.AutoSize = true;
            this.labInfo.Location = new System.Drawing.Point(64, 24);
            this.labInfo.Name = "labInfo";
            this.labInfo.Size = new System.Drawing.Size(0, 12);
            this.labInfo.TabIndex = 0;
            // 
            // picBoxInfo
            // 
            this.picBoxInfo.Location = new System.Drawing.Point(16, 16);
            this.picBoxInfo.Name = "picBoxInfo";
            this.picBoxInfo.Size = new System.Drawing.Size(32, 32);
            this.picBoxInfo.TabIndex = 1;
            this.picBoxInfo.TabStop = false;
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(140, 56);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.TabIndex = 2;
            this.btnOK.Text = "确定";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // myTimer
            // 
            this.myTimer.Interval = 1000;
            this.myTimer.Tick += new System.EventHandler(this.myTimer_Tick);
            // 
            // FormMessageBox
            // 
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(354, 87);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.picBoxInfo);
            this.Controls.Add(this.labInfo);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormMessageBox";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "宏远U8+连锁零售管理系统";
            this.TopMost = true;
            ((System.ComponentModel.ISupportInitialize)(this.picBoxInfo)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

        public void Show(string text)
        {
            AdjustMySelf(text);
            StartPosition = FormStartPosition.CenterScreen;
            ShowDialog();
        }

        public void Show(IWin32Window owner, string text)
        {
            AdjustMySelf(text);
            StartPosition = FormStartPosition.CenterParent;
            ShowDialog(owner);
        }

        private Icon GetInfomationIcon()
        {
            string sysDir = Environment.SystemDirectory;
            // Drops the last 8 characters of the system directory and looks for explorer.exe in
            // the folder that remains. Reading Handle forces the form's window handle to be
            // created.
            sysDir = sysDir.Substring(0, sysDir.Length - 8);
            string a = System.IO.Path.Combine(sysDir, "explorer.exe");
            IntPtr hIcon = ExtractIcon(Handle, a, 7);
            return Icon.FromHandle(hIcon);
        }

        private void AdjustMySelf(string text)
        {
            Icon icon = GetInfomationIcon();
            picBoxInfo.Image = icon.ToBitmap();
            labInfo.Text = text;

            // The label sits at x=64 and auto-sizes, so its width after Text is set gives the form
            // width plus a 16-pixel right margin. Text taller than the 32-pixel icon grows the
            // form and pushes the button down by the excess: a 48-pixel label gives height 128 and
            // moves the button down 16.
            int usableFormWidth = 64 + labInfo.Width + 16;
            int usableFormHeight = 112;

            if (labInfo.Height >= 32)
            {
                labInfo.Top = picBoxInfo.Top;
                usableFormHeight += (labInfo.Height - 32);
                btnOK.Top += (labInfo.Height - 32);
            }

            this.Width = usableFormWidth;
            this.Height = usableFormHeight;
            btnOK.Left = this.Width / 2 - btnOK.Width / 2;
            myTimer.Enabled = true;
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.OK;
            this.Close();
        }

        private void myTimer_Tick(object sender, EventArgs e)
        {
            // The first tick comes after the designer's 1000 ms and later ones every 100 ms. With
            // duration 4 each tick removes 0.1 opacity, so the form fades over about one more
            // second after that first tick.
            if (myTimer.Interval != 100)
            {
                myTimer.Interval = 100;
            }
            double d = 0.4 / duration;
            this.Opacity -= d;
            if (Opacity <= 0)
            {
                btnOK.PerformClick();
            }
        }

        private void ApplyUIText()
        {
            btnOK.Text = UFIDA_Retail_Common.RES_STR_CONTROL_FormMessageBox_btnOK_Text;
            Text = UFIDA_Retail_Common.RES_STR_CONTROL_FormMessageBox_Text;
        }
    }
}
