/*
 * Exports, imports or resets the checked kinds of local settings. Each kind is a SettingManager.
 * Export and import use the folder named after the chosen .rss file and beside it. Run applies one
 * action to every checked manager in list order after giving it that folder. It stops at the first
 * exception and shows one error. After an export the .rss file is written with the captions of the
 * checked managers.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Management
{
    /// <summary>
    /// 设置管理：把本机的各项设置（开单商品属性列、收银机、小票打印模板、报表、开单界面、桌面）
    /// 导出到一个设置文件旁的同名目录，从那里导入到本机，或恢复为安装时的设置。
    /// </summary>
    public class FrmSettingManagement : Form
    {
        /// <summary>
        /// Item i of listSettings is managers[i]; CheckedManagers depends on that order.
        /// </summary>
        private readonly List<SettingManager> managers = new List<SettingManager>();

        private CheckedListBox listSettings;
        private Button btnExport;
        private Button btnImport;
        private Button btnRestore;
        private Button btnHelp;
        private Button btnClose;
        private SaveFileDialog saveFileDialogSetting;
        private OpenFileDialog openFileDialogSetting;

        public FrmSettingManagement()
        {
            InitializeComponent();
            ApplyUIText();
            managers.Add(new ItemSettingManager());
            managers.Add(new DeviceSettingManager());
            managers.Add(new PosPrintSettingManager());
            managers.Add(new ReportSettingManager());
            managers.Add(new RetailSettingManager());
            managers.Add(new StartPageSettingManager());
            foreach (SettingManager manager in managers)
            {
                // Every kind starts checked.
                this.listSettings.Items.Add(manager.Caption, true);
            }
        }

        private void InitializeComponent()
        {
            this.listSettings = new System.Windows.Forms.CheckedListBox();
            this.btnExport = new System.Windows.Forms.Button();
            this.btnImport = new System.Windows.Forms.Button();
            this.btnRestore = new System.Windows.Forms.Button();
            this.btnHelp = new System.Windows.Forms.Button();
            this.btnClose = new System.Windows.Forms.Button();
            this.saveFileDialogSetting = new System.Windows.Forms.SaveFileDialog();
            this.openFileDialogSetting = new System.Windows.Forms.OpenFileDialog();
            this.SuspendLayout();
            this.listSettings.CheckOnClick = true;
            this.listSettings.Location = new System.Drawing.Point(12, 12);
            this.listSettings.Name = "listSettings";
            this.listSettings.Size = new System.Drawing.Size(260, 180);
            Button[] buttons = new Button[] { this.btnExport, this.btnImport, this.btnRestore, this.btnHelp, this.btnClose };
            string[] names = new string[] { "btnExport", "btnImport", "btnRestore", "btnHelp", "btnClose" };
            for (int i = 0; i < buttons.Length; i++)
            {
                buttons[i].Location = new System.Drawing.Point(284, 12 + i * 32);
                buttons[i].Name = names[i];
                buttons[i].Size = new System.Drawing.Size(90, 24);
            }
            this.btnExport.Text = "导出(&E)...";
            this.btnExport.Click += new EventHandler(this.btnExport_Click);
            this.btnImport.Text = "导入(&I)...";
            this.btnImport.Click += new EventHandler(this.btnImport_Click);
            this.btnRestore.Text = "恢复(&R)";
            this.btnRestore.Click += new EventHandler(this.btnRestore_Click);
            this.btnHelp.Text = "帮助(&H)";
            this.btnHelp.Click += new EventHandler(this.btnHelp_Click);
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.Text = "关闭(&C)";
            this.saveFileDialogSetting.DefaultExt = "rss";
            this.saveFileDialogSetting.Filter = "设置文件(*.rss)|*.rss";
            this.openFileDialogSetting.Filter = "设置文件(*.rss)|*.rss";
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size(386, 206);
            this.Controls.Add(this.listSettings);
            this.Controls.AddRange(buttons);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FrmSettingManagement";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "设置管理";
            this.ResumeLayout(false);
        }

        private void ApplyUIText()
        {
            this.btnExport.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmSettingManagement_btnExport_Text;
            this.btnImport.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmSettingManagement_btnImport_Text;
            this.btnRestore.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmSettingManagement_btnRestore_Text;
            this.btnHelp.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmSettingManagement_btnHelp_Text;
            this.btnClose.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmSettingManagement_btnClose_Text;
            this.saveFileDialogSetting.Filter = UFIDA_Retail_Management.RES_STR_CONTROL_FrmSettingManagement_saveFileDialogSetting_Filter;
            this.openFileDialogSetting.Filter = UFIDA_Retail_Management.RES_STR_CONTROL_FrmSettingManagement_openFileDialogSetting_Filter;
            this.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmSettingManagement_Text;
        }

        private List<SettingManager> CheckedManagers()
        {
            List<SettingManager> result = new List<SettingManager>();
            // CheckedIndices come in ascending order, so managers run in the order they were
            // added.
            foreach (int index in this.listSettings.CheckedIndices)
            {
                result.Add(managers[index]);
            }
            return result;
        }

        /// <summary>The settings of a setting file are kept in the folder of its name beside it.</summary>
        private static string GetSettingDirectory(string settingFile)
        {
            // For example, C:\s\shop.rss gives C:\s\shop.
            return Path.Combine(Path.GetDirectoryName(settingFile), Path.GetFileNameWithoutExtension(settingFile));
        }

        private void btnExport_Click(object sender, EventArgs e)
        {
            if (this.saveFileDialogSetting.ShowDialog(this) != DialogResult.OK)
            {
                return;
            }
            string settingFile = this.saveFileDialogSetting.FileName;
            Run(delegate(SettingManager manager) { manager.Export(); }, GetSettingDirectory(settingFile));
            // The file lists what was exported.
            List<string> captions = new List<string>();
            foreach (SettingManager manager in CheckedManagers())
            {
                captions.Add(manager.Caption);
            }
            // One caption per line, overwriting any existing file.
            File.WriteAllLines(settingFile, captions.ToArray());
        }

        private void btnImport_Click(object sender, EventArgs e)
        {
            if (this.openFileDialogSetting.ShowDialog(this) != DialogResult.OK)
            {
                return;
            }
            // Only the chosen file's name matters here: its folder is read and the file's own
            // contents are not.
            Run(delegate(SettingManager manager) { manager.Import(); }, GetSettingDirectory(this.openFileDialogSetting.FileName));
        }

        private void btnRestore_Click(object sender, EventArgs e)
        {
            if (RetailMessageBox.ShowQuestion(UFIDA_Retail_Management.RES_STR_INFO_0116) != DialogResult.Yes)
            {
                return;
            }
            // No folder: each manager resets to its install-time settings.
            Run(delegate(SettingManager manager) { manager.Restore(); }, null);
        }

        private void Run(Action<SettingManager> action, string settingDirectory)
        {
            CursorHelper.SetCursorWaiting();
            try
            {
                foreach (SettingManager manager in CheckedManagers())
                {
                    // Set before every action because the same manager objects are reused by
                    // export, import and restore.
                    manager.SettingDirectoy = settingDirectory;
                    action(manager);
                }
            }
            catch (Exception ex)
            {
                CursorHelper.RestoreCursor();
                Logger.WriteLine(ex.ToString());
                RetailMessageBox.ShowError(UFIDA_Retail_Management.RES_STR_INFO_0117 + ex.Message);
                return;
            }
            CursorHelper.RestoreCursor();
            RetailMessageBox.ShowInformation(UFIDA_Retail_Management.RES_STR_INFO_0118);
        }

        private void btnHelp_Click(object sender, EventArgs e)
        {
            try
            {
                Help.ShowHelp(this, AppConfig.Instance.HelpPath);
            }
            catch (Exception ex)
            {
                // A missing or failing help file is only logged.
                Logger.WriteLine(ex.Message);
            }
        }
    }
}
