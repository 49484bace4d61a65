using System;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Management
{
    /// <summary>
    /// 数据库维护：检查门店数据库、重建各表的索引并收缩数据库，每一步的结果列在窗口中。
    /// </summary>
    public class FrmDatabaseMaintain : Form
    {
        private ListBox listBoxResult;
        private Button btnStart;
        private Button btnClose;

        public FrmDatabaseMaintain()
        {
            InitializeComponent();
            ApplyUIText();
        }

        private void InitializeComponent()
        {
            this.listBoxResult = new System.Windows.Forms.ListBox();
            this.btnStart = new System.Windows.Forms.Button();
            this.btnClose = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // listBoxResult
            // 
            this.listBoxResult.Location = new System.Drawing.Point(12, 12);
            this.listBoxResult.Name = "listBoxResult";
            this.listBoxResult.Size = new System.Drawing.Size(420, 196);
            this.listBoxResult.TabIndex = 0;
            // 
            // btnStart
            // 
            this.btnStart.Location = new System.Drawing.Point(276, 218);
            this.btnStart.Name = "btnStart";
            this.btnStart.Size = new System.Drawing.Size(75, 24);
            this.btnStart.TabIndex = 1;
            this.btnStart.Text = "开始(&S)";
            this.btnStart.Click += new System.EventHandler(this.btnStart_Click);
            // 
            // btnClose
            // 
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.Location = new System.Drawing.Point(357, 218);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(75, 24);
            this.btnClose.TabIndex = 2;
            this.btnClose.Text = "关闭(&C)";
            // 
            // FrmDatabaseMaintain
            // 
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size(444, 254);
            this.Controls.Add(this.listBoxResult);
            this.Controls.Add(this.btnStart);
            this.Controls.Add(this.btnClose);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FrmDatabaseMaintain";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "数据库维护";
            this.ResumeLayout(false);
        }

        private void ApplyUIText()
        {
            this.btnClose.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseMaintain_btnClose_Text;
            this.btnStart.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseMaintain_btnStart_Text;
            this.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmDatabaseMaintain_Text;
        }

        private void btnStart_Click(object sender, EventArgs e)
        {
            // Disabled while the steps run so a second click cannot start another pass; the
            // finally block re-enables it.
            this.btnStart.Enabled = false;
            this.listBoxResult.Items.Clear();
            CursorHelper.SetCursorWaiting();
            try
            {
                // Brackets quote the name and a closing bracket inside it is doubled, so a name
                // like a]b becomes [a]]b].
                string databaseName = "[" + AppConfig.Instance.DatabaseName.Replace("]", "]]") + "]";
                bool ok = RunStep(UFIDA_Retail_Management.RES_STR_INFO_0010, "DBCC CHECKDB");
                SQLServerAgent agent = new SQLServerAgent();
                foreach (string table in agent.GetUserTables(SysPara.ConnectionString))
                {
                    // &= keeps ok false once any step fails; every table is still processed.
                    ok &= RunStep(string.Format(UFIDA_Retail_Management.RES_STR_INFO_0011, table),
                        "ALTER INDEX ALL ON [" + table.Replace("]", "]]") + "] REBUILD");
                }
                ok &= RunStep(UFIDA_Retail_Management.RES_STR_INFO_0012, "DBCC SHRINKDATABASE(" + databaseName + ")");
                // One summary line: the success text only if every step returned true.
                this.listBoxResult.Items.Add(ok ? UFIDA_Retail_Management.RES_STR_INFO_0013 : UFIDA_Retail_Management.RES_STR_INFO_0014);
            }
            finally
            {
                CursorHelper.RestoreCursor();
                this.btnStart.Enabled = true;
            }
        }

        private bool RunStep(string title, string sql)
        {
            this.listBoxResult.Items.Add(title);
            // The SQL runs on the UI thread, so without Refresh the title would not show until the
            // step ended.
            this.listBoxResult.Refresh();
            try
            {
                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql);
                return true;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                this.listBoxResult.Items.Add("    " + ex.Message);
                return false;
            }
        }
    }
}
