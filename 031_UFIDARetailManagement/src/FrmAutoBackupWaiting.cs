/*
 * A fixed dialog with no control box and a single bold label, so the user cannot close it while an
 * automatic backup runs.
 */
using System.Windows.Forms;

namespace UFIDA.Retail.Management
{
    /// <summary>
    /// 自动备份时显示的等待窗口，备份完成后由 DatabaseBackupManager 关闭。
    /// </summary>
    public class FrmAutoBackupWaiting : Form
    {
        private Label label1;

        public FrmAutoBackupWaiting()
        {
            InitializeComponent();
            // Runs after InitializeComponent so the resource strings replace the designer's
            // default texts.
            ApplyUIText();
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
            this.label1.Location = new System.Drawing.Point(40, 31);
            this.label1.Name = "label1";
            this.label1.TabIndex = 0;
            this.label1.Text = "正在自动备份数据库，请稍候...";
            // 
            // FrmAutoBackupWaiting
            // 
            this.ClientSize = new System.Drawing.Size(467, 74);
            this.ControlBox = false;
            this.Controls.Add(this.label1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Name = "FrmAutoBackupWaiting";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "自动备份";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private void ApplyUIText()
        {
            this.label1.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmAutoBackupWaiting_label1_Text;
            this.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmAutoBackupWaiting_Text;
        }
    }
}
