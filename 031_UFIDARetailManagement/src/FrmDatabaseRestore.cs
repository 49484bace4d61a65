/*
 * Checks the store database, rebuilds every user table's indexes and then shrinks the database.
 * Each step's title and any error message appear in the list box. btnStart_Click drives the
 * sequence. RunStep runs one SQL statement and reports success, so a failing step is logged and
 * listed and the rest still run.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Management
{
    /// <summary>
    /// 数据库恢复：从备份索引中的一个备份（或选定的备份文件）恢复门店数据库；恢复成功时对话框返回 OK，
    /// 由打开它的主窗口在对话框关闭后重新启动程序。
    /// </summary>
    public class FrmDatabaseRestore : Form
    {
        private Label label1;
        private ListView listViewBackup;
        private ColumnHeader columnHeaderBackupName;
        private ColumnHeader columnHeaderBackupTime;
        private ColumnHeader columnHeaderBackupFilePath;
        private Label label4;
        private TextBox txtBackupFilePath;
        private Button btnBrowseBackupFile;
        private Button btnRestore;
        private Button btnCancel;
        private OpenFileDialog openFileDialogRestore;

        public FrmDatabaseRestore()
        {
            InitializeComponent();
            ApplyUIText();
            // A missing or unreadable index just leaves the list empty; browsing for a file still
            // works.
            LoadBackups();
        }

        private void InitializeComponent()
        {
            this.label1 = new System.Windows.Forms.Label();
            this.listViewBackup = new System.Windows.Forms.ListView();
            this.columnHeaderBackupName = new System.Windows.Forms.ColumnHeader();
            this.columnHeaderBackupTime = new System.Windows.Forms.ColumnHeader();
            this.columnHeaderBackupFilePath = new System.Windows.Forms.ColumnHeader();
            this.label4 = new System.Windows.Forms.Label();
            this.txtBackupFilePath = new System.Windows.Forms.TextBox();
            this.btnBrowseBackupFile = new System.Windows.Forms.Button();
            this.btnRestore = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.openFileDialogRestore = new System.Windows.Forms.OpenFileDialog();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(12, 10);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(400, 18);
            this.label1.Text = "选择要恢复的备份:";
            // 
            // listViewBackup
            // 
            this.columnHeaderBackupName.Text = "名称";
            this.columnHeaderBackupName.Width = 130;
            this.columnHeaderBackupTime.Text = "备份时间";
            this.columnHeaderBackupTime.Width = 130;
            this.columnHeaderBackupFilePath.Text = "文件";
            this.columnHeaderBackupFilePath.Width = 220;
            this.listViewBackup.Columns.AddRange(new ColumnHeader[] { this.columnHeaderBackupName, this.columnHeaderBackupTime, this.columnHeaderBackupFilePath });
            this.listViewBackup.FullRowSelect = true;
            this.listViewBackup.HideSelection = false;
            this.listViewBackup.Location = new System.Drawing.Point(12, 30);
            this.listViewBackup.MultiSelect = false;
            this.listViewBackup.Name = "listViewBackup";
            this.listViewBackup.Size = new System.Drawing.Size(490, 180);
            this.listViewBackup.TabIndex = 0;
            this.listViewBackup.View = System.Windows.Forms.View.Details;
            this.listViewBackup.SelectedIndexChanged += new System.EventHandler(this.listViewBackup_SelectedIndexChanged);
            // 
            // label4
            // 
            this.label4.Location = new System.Drawing.Point(12, 223);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(80, 20);
            this.label4.Text = "备份文件:";
            // 
            // txtBackupFilePath
            // 
            this.txtBackupFilePath.Location = new System.Drawing.Point(95, 220);
            this.txtBackupFilePath.Name = "txtBackupFilePath";
            this.txtBackupFilePath.Size = new System.Drawing.Size(370, 21);
            this.txtBackupFilePath.TabIndex = 1;
            // 
            // btnBrowseBackupFile
            // 
            this.btnBrowseBackupFile.Location = new System.Drawing.Point(470, 219);
            this.btnBrowseBackupFile.Name = "btnBrowseBackupFile";
            this.btnBrowseBackupFile.Size = new System.Drawing.Size(32, 23);
            this.btnBrowseBackupFile.TabIndex = 2;
            this.btnBrowseBackupFile.Text = "...";
            this.btnBrowseBackupFile.Click += new System.EventHandler(this.btnBrowseBackupFile_Click);
            // 
            // btnRestore
            // 
            this.btnRestore.Location = new System.Drawing.Point(346, 252);
            this.btnRestore.Name = "btnRestore";
            this.btnRestore.Size = new System.Drawing.Size(75, 24);
            this.btnRestore.TabIndex = 3;
            this.btnRestore.Text = "恢复(&R)";
            this.btnRestore.Click += new System.EventHandler(this.btnRestore_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(427, 252);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 24);
            this.btnCancel.TabIndex = 4;
            this.btnCancel.Text = "取消(&C)";
            // 
            // openFileDialogRestore
            // 
            this.openFileDialogRestore.Filter = "备份文件(*.bak)|*.bak|所有文件(*.*)|*.*";
            // 
            // FrmDatabaseRestore
            // 
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(514, 288);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.listViewBackup);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.txtBackupFilePath);
            this.Controls.Add(this.btnBrowseBackupFile);
            this.Controls.Add(this.btnRestore);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FrmDatabaseRestore";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "数据库恢复";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private void ApplyUIText()
        {
            this.btnBrowseBackupFile.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseRestore_btnBrowseBackupFile_Text;
            this.btnCancel.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseRestore_btnCancel_Text;
            this.btnRestore.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseRestore_btnRestore_Text;
            this.columnHeaderBackupFilePath.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseRestore_columnHeaderBackupFilePath_Text;
            this.columnHeaderBackupName.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseRestore_columnHeaderBackupName_Text;
            this.columnHeaderBackupTime.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseRestore_columnHeaderBackupTime_Text;
            this.label1.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseRestore_label1_Text;
            this.label4.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseRestore_label4_Text;
            this.openFileDialogRestore.Filter = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseRestore_openFileDialogRestore_Filter;
            this.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseRestore_Text;
        }

        /// <summary>The backups of the backup index, newest first.</summary>
        private void LoadBackups()
        {
            // Same folder in which FrmDatabaseBackup proposes backup files.
            string backupInfoFilePath = Path.Combine(Path.Combine(AppConfig.Instance.InstallDir, ApplicationConstraints.DatabaseBackupDirectory), ApplicationConstraints.DatabaseBackupInfoFileName);
            if (!File.Exists(backupInfoFilePath))
            {
                return;
            }
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(backupInfoFilePath);
                foreach (XmlElement node in doc.DocumentElement.SelectNodes("DatabaseBackup"))
                {
                    ListViewItem item = new ListViewItem(Tools.GetStringAttribute(node, "Name"));
                    item.SubItems.Add(Tools.GetStringAttribute(node, "BackupTime"));
                    item.SubItems.Add(Tools.GetStringAttribute(node, "FilePath"));
                    // Inserting each entry at index 0 reverses the file order, so the last entry
                    // in the index is shown first.
                    this.listViewBackup.Items.Insert(0, item);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }

        private void listViewBackup_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (this.listViewBackup.SelectedItems.Count > 0)
            {
                // SubItems[2] is the file column added third in LoadBackups.
                this.txtBackupFilePath.Text = this.listViewBackup.SelectedItems[0].SubItems[2].Text;
            }
        }

        private void btnBrowseBackupFile_Click(object sender, EventArgs e)
        {
            if (this.openFileDialogRestore.ShowDialog(this) == DialogResult.OK)
            {
                this.txtBackupFilePath.Text = this.openFileDialogRestore.FileName;
            }
        }

        private void btnRestore_Click(object sender, EventArgs e)
        {
            string backupFilePath = this.txtBackupFilePath.Text.Trim();
            // The path must name an existing file as seen from this machine.
            if (backupFilePath.Length == 0 || !File.Exists(backupFilePath))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0006);
                return;
            }
            // A restore replaces all current data, so it proceeds only on an explicit Yes.
            if (RetailMessageBox.ShowQuestion(UFIDA_Retail_Management.RES_STR_INFO_0007) != DialogResult.Yes)
            {
                return;
            }

            string databaseName = "[" + AppConfig.Instance.DatabaseName.Replace("]", "]]") + "]";
            CursorHelper.SetCursorWaiting();
            try
            {
                // The program's own pooled connections would keep the database in use.
                SqlConnection.ClearAllPools();
                // Runs against master because the target database cannot be in use during the
                // restore; ROLLBACK IMMEDIATE ends other sessions.
                SqlAccess.ExecuteNonQuery(AppConfig.Instance.GetMasterConnectionString(), CommandType.Text,
                    "ALTER DATABASE " + databaseName + " SET SINGLE_USER WITH ROLLBACK IMMEDIATE");
                try
                {
                    // The file path goes in as a parameter; REPLACE lets the backup overwrite the
                    // existing database.
                    SqlAccess.ExecuteNonQuery(AppConfig.Instance.GetMasterConnectionString(), CommandType.Text,
                        "RESTORE DATABASE " + databaseName + " FROM DISK = @file WITH REPLACE", new SqlParameter("@file", backupFilePath));
                }
                finally
                {
                    // In finally so the database returns to multi-user even when the restore
                    // throws.
                    SqlAccess.ExecuteNonQuery(AppConfig.Instance.GetMasterConnectionString(), CommandType.Text,
                        "ALTER DATABASE " + databaseName + " SET MULTI_USER");
                }
            }
            catch (Exception ex)
            {
                CursorHelper.RestoreCursor();
                Logger.WriteLine(ex.ToString());
                RetailMessageBox.ShowError(UFIDA_Retail_Management.RES_STR_INFO_0008 + ex.Message);
                return;
            }
            CursorHelper.RestoreCursor();

            RetailMessageBox.ShowInformation(UFIDA_Retail_Management.RES_STR_INFO_0009);
            // OK tells the opener that the restore succeeded.
            this.DialogResult = DialogResult.OK;
            this.Close();
        }
    }
}
