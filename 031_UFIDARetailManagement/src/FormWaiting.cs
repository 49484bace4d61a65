/*
 * Shows a borderless, centred window with one bold message label, no close box and no taskbar
 * entry; the constructor lays it out and then puts a resource string in the label.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Utility;


namespace UFIDA.Retail.Management
{
    public partial class FormWaiting : Form
    {
        private System.ComponentModel.IContainer components;
        private Label label1;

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
            this.label1 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label1.ForeColor = System.Drawing.SystemColors.HotTrack;
            this.label1.Location = new System.Drawing.Point(51, 31);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(365, 16);
            this.label1.TabIndex = 1;
            this.label1.Text = "正在备份数据库，在窗口消失前不要关闭系统。";
            // 
            // FormWaiting
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(467, 74);
            this.ControlBox = false;
            this.Controls.Add(this.label1);
            this.DoubleBuffered = true;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "FormWaiting";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        public FormWaiting()
        {
            InitializeComponent();
            // Must follow InitializeComponent, which creates label1.
            ApplyUIText();
        }

        private void ApplyUIText()
        {
            this.label1.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FormWaiting_label1_Text;
        }
    }
}
