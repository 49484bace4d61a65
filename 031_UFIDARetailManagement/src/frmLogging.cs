/*
 * Shows the entries of the Logger's log file in a three-column list, newest first, and reloads
 * them from the context menu. The constructor builds the controls, swaps in localized texts and
 * then fills the list. LoadLog clears the list before filling it, so a refresh never duplicates
 * rows. The IDataWindow members expose the localized caption and the icon, and never block
 * closing.
 */
using System;
using System.IO;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Management
{
    /// <summary>
    /// 系统日志：Logger 写入的日志文件（LogFilePath）的各条，最新的在前；右键菜单刷新。
    /// </summary>
    public class frmLogging : Form, IDataWindow
    {
        private ListView listLog;
        private ColumnHeader columnHeader1;
        private ColumnHeader columnHeader2;
        private ColumnHeader columnHeader5;
        private ContextMenuStrip cm_Menu;
        private ToolStripMenuItem cm_Menu_Refresh;

        public frmLogging()
        {
            InitializeComponent();
            // Runs after InitializeComponent because it overwrites texts on controls that are
            // created there.
            ApplyUIText();
            LoadLog();
        }

        private void InitializeComponent()
        {
            this.listLog = new System.Windows.Forms.ListView();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader5 = new System.Windows.Forms.ColumnHeader();
            this.cm_Menu = new System.Windows.Forms.ContextMenuStrip();
            this.cm_Menu_Refresh = new System.Windows.Forms.ToolStripMenuItem();
            this.SuspendLayout();
            this.columnHeader1.Text = "时间";
            this.columnHeader1.Width = 140;
            this.columnHeader2.Text = "类型";
            this.columnHeader2.Width = 80;
            this.columnHeader5.Text = "内容";
            this.columnHeader5.Width = 500;
            this.cm_Menu_Refresh.Name = "cm_Menu_Refresh";
            this.cm_Menu_Refresh.Text = "刷新(&R)";
            this.cm_Menu_Refresh.Click += new EventHandler(this.cm_Menu_Refresh_Click);
            this.cm_Menu.Items.Add(this.cm_Menu_Refresh);
            this.listLog.Columns.AddRange(new ColumnHeader[] { this.columnHeader1, this.columnHeader2, this.columnHeader5 });
            this.listLog.ContextMenuStrip = this.cm_Menu;
            this.listLog.Dock = System.Windows.Forms.DockStyle.Fill;
            this.listLog.FullRowSelect = true;
            this.listLog.Name = "listLog";
            this.listLog.View = System.Windows.Forms.View.Details;
            this.ClientSize = new System.Drawing.Size(760, 420);
            this.Controls.Add(this.listLog);
            this.Name = "frmLogging";
            this.Text = "系统日志";
            this.ResumeLayout(false);
        }

        private void ApplyUIText()
        {
            this.columnHeader1.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmLogging_columnHeader1_Text;
            this.columnHeader2.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmLogging_columnHeader2_Text;
            this.columnHeader5.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmLogging_columnHeader5_Text;
            this.cm_Menu_Refresh.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmLogging_cm_Menu_Refresh_Text;
            this.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmLogging_Text;
        }

        private void LoadLog()
        {
            this.listLog.Items.Clear();
            try
            {
                // Logger writes each entry as a "[time]" line and then its message: read from the end, newest first.
                string[] lines = File.ReadAllLines(Logger.LogFilePath);
                string message = "";
                DateTime time;
                // Walks backwards and stops once 1000 entries are listed, so a long file shows
                // only its latest entries. Text above the first header line in the file is never
                // shown, because no header follows it in this walk.
                for (int i = lines.Length - 1; i >= 0 && this.listLog.Items.Count < 1000; i--)
                {
                    // A line counts as a header only if it starts with '[' and what is left after
                    // stripping the brackets parses as a date and time. The type column is left
                    // blank.
                    string head = lines[i].TrimStart('[').TrimEnd(']');
                    if (lines[i].StartsWith("[") && DateTime.TryParse(head, out time))
                    {
                        this.listLog.Items.Add(new ListViewItem(new string[] { head, "", message.Trim() }));
                        message = "";
                    }
                    else
                    {
                        // Lines met before their header are continuation lines, and each is
                        // prepended. For a header followed by lines A and B, the walk sees B, then
                        // A, and builds "A B ". The header then trims this to "A B".
                        message = lines[i] + " " + message;
                    }
                }
            }
            catch (Exception ex)
            {
                // A missing or unreadable file ends up here: the error is logged and shown, and
                // the list stays empty.
                Logger.WriteLine(ex.Message);
                RetailMessageBox.ShowError(UFIDA_Retail_Management.RES_STR_INFO_0119 + ex.Message);
            }
        }

        private void cm_Menu_Refresh_Click(object sender, EventArgs e)
        {
            LoadLog();
        }

        #region IDataWindow 成员

        public string Title
        {
            get { return this.Text; }
        }

        public string Description
        {
            get { return null; }
        }

        public Icon WindowIcon
        {
            get { return this.Icon; }
        }

        /// <summary>
        /// Closing is never refused.
        /// </summary>
        public bool CanClose()
        {
            return true;
        }

        #endregion
    }
}
