/*
 * Lets the user back up the store database to a chosen .bak file, then records that file in the
 * backup index. The constructor proposes a time-stamped path in the install directory's backup
 * folder. The browse button can replace that path. The backup button creates the missing folder,
 * runs the backup through SQLServerAgent and saves the index entry only on success.
 */
using System;
using System.IO;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Management
{
    /// <summary>
    /// 数据库备份：把门店数据库完整备份到选定的文件，并记入备份索引，恢复时可以选它。
    /// </summary>
    public class FrmDatabaseBackup : Form
    {
        private Label label1;
        private Label label3;
        private TextBox txtBackupFilePath;
        private Button btnBrowseBackupFile;
        private Button btnBackup;
        private Button btnCancel;
        private SaveFileDialog saveFileDialogBackup;

        public FrmDatabaseBackup()
        {
            InitializeComponent();
            ApplyUIText();
            // Must follow ApplyUIText, which overwrites label3 with the resource prefix that the
            // database name is appended to here.
            this.label3.Text = this.label3.Text + AppConfig.Instance.DatabaseName;
            string backupDirectory = Path.Combine(AppConfig.Instance.InstallDir, ApplicationConstraints.DatabaseBackupDirectory);
            // The 14-digit yyyyMMddHHmmss stamp gives each backup a distinct name, and names sort
            // by time.
            this.txtBackupFilePath.Text = Path.Combine(backupDirectory, DateTime.Now.ToString("yyyyMMddHHmmss") + ".bak");
        }

        private void InitializeComponent()
        {
            this.label1 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.txtBackupFilePath = new System.Windows.Forms.TextBox();
            this.btnBrowseBackupFile = new System.Windows.Forms.Button();
            this.btnBackup = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.saveFileDialogBackup = new System.Windows.Forms.SaveFileDialog();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(12, 18);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(90, 20);
            this.label1.Text = "备份到文件:";
            // 
            // label3
            // 
            this.label3.Location = new System.Drawing.Point(12, 48);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(390, 20);
            // 
            // txtBackupFilePath
            // 
            this.txtBackupFilePath.Location = new System.Drawing.Point(105, 15);
            this.txtBackupFilePath.Name = "txtBackupFilePath";
            this.txtBackupFilePath.Size = new System.Drawing.Size(260, 21);
            this.txtBackupFilePath.TabIndex = 0;
            // 
            // btnBrowseBackupFile
            // 
            this.btnBrowseBackupFile.Location = new System.Drawing.Point(370, 14);
            this.btnBrowseBackupFile.Name = "btnBrowseBackupFile";
            this.btnBrowseBackupFile.Size = new System.Drawing.Size(32, 23);
            this.btnBrowseBackupFile.TabIndex = 1;
            this.btnBrowseBackupFile.Text = "...";
            this.btnBrowseBackupFile.Click += new System.EventHandler(this.btnBrowseBackupFile_Click);
            // 
            // btnBackup
            // 
            this.btnBackup.Location = new System.Drawing.Point(246, 80);
            this.btnBackup.Name = "btnBackup";
            this.btnBackup.Size = new System.Drawing.Size(75, 24);
            this.btnBackup.TabIndex = 2;
            this.btnBackup.Text = "备份(&B)";
            this.btnBackup.Click += new System.EventHandler(this.btnBackup_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(327, 80);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 24);
            this.btnCancel.TabIndex = 3;
            this.btnCancel.Text = "取消(&C)";
            // 
            // saveFileDialogBackup
            // 
            this.saveFileDialogBackup.DefaultExt = "bak";
            this.saveFileDialogBackup.Filter = "备份文件(*.bak)|*.bak|所有文件(*.*)|*.*";
            // 
            // FrmDatabaseBackup
            // 
            this.AcceptButton = this.btnBackup;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(414, 116);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.txtBackupFilePath);
            this.Controls.Add(this.btnBrowseBackupFile);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.btnBackup);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FrmDatabaseBackup";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "数据库备份";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private void ApplyUIText()
        {
            this.btnBackup.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseBackup_btnBackup_Text;
            this.btnBrowseBackupFile.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseBackup_btnBrowseBackupFile_Text;
            this.btnCancel.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseBackup_btnCancel_Text;
            this.label1.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseBackup_label1_Text;
            this.label3.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseBackup_label3_Text;
            this.saveFileDialogBackup.Filter = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseBackup_saveFileDialogBackup_Filter;
            this.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseBackup_Text;
        }

        private void btnBrowseBackupFile_Click(object sender, EventArgs e)
        {
            // Seeds the dialog with the current path so it opens on the proposed folder and name.
            this.saveFileDialogBackup.FileName = this.txtBackupFilePath.Text;
            if (this.saveFileDialogBackup.ShowDialog(this) == DialogResult.OK)
            {
                this.txtBackupFilePath.Text = this.saveFileDialogBackup.FileName;
            }
        }

        private void btnBackup_Click(object sender, EventArgs e)
        {
            string backupFilePath = this.txtBackupFilePath.Text.Trim();
            if (backupFilePath.Length == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0004);
                this.txtBackupFilePath.Focus();
                return;
            }
            // GetFullPath resolves a relative entry against the current directory, so
            // GetDirectoryName gets a real folder to create.
            string directory = Path.GetDirectoryName(Path.GetFullPath(backupFilePath));
            if (!Directory.Exists(directory))
            {
                Directory.CreateDirectory(directory);
            }

            string databaseName = AppConfig.Instance.DatabaseName;
            SQLServerAgent agent = new SQLServerAgent();
            CursorHelper.SetCursorWaiting();
            // Failure comes back as false with the reason in agent.ErrorMessage, not as an
            // exception.
            bool isSuccess = agent.BackupDatabase(SysPara.ConnectionString, databaseName, backupFilePath, AppConfig.Instance.BackupConnectionTimeout);
            CursorHelper.RestoreCursor();
            if (!isSuccess)
            {
                RetailMessageBox.ShowError(UFIDA_Retail_Management.RES_STR_INFO_0005 + agent.ErrorMessage);
                return;
            }
            // Only a successful backup is indexed, and FrmDatabaseRestore lists it from that
            // index.
            new DatabaseBackupManager().SaveBackupInfo(databaseName, backupFilePath);
            RetailMessageBox.ShowInformation(UFIDA_Retail_Management.RES_STR_INFO_0003 + backupFilePath);
            this.DialogResult = DialogResult.OK;
            this.Close();
        }
    }
}
