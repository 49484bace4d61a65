/*
 * Shows a borderless, centred notice that data of a given task class is being received, and holds
 * the task table and decompression settings handed in by the caller. Both construction and
 * ReInitializeComponent go through uDTodo, which stores these inputs before building the controls.
 * FillProgress copies the stored task table into BatchSynedTskLst and closes the form, so callers
 * read that property after FillProgress.
 */
namespace UFIDA.Retail.DataExchange.Front
{
    using System;
    using System.Collections;
    using System.ComponentModel;
    using System.Data;
    using System.Drawing;
    using System.Runtime.InteropServices;
    using System.Windows.Forms;
    using UFIDA.Retail.Business.Proxy;
    using UFIDA.Retail.DataExchange.Common;
    using UFIDA.Retail.DataExchange.Compress;
    using UFIDA.Retail.DataExchange.WSProxy;

    internal class FormDownloadBig : Form
    {
        private bool batchCommitFlag;
        private Button btnOK;
        private IContainer components;
        private ArrayList compressedFileSynArray;
        private UFIDA.Retail.DataExchange.Compress.DeCompress deCompress;
        private Label texLabel;
        private DataTable tskLst;
        private DataTable tskLstSynced;
        /// <summary>
        /// Exposed as IsTaskNotifyOk; each uDTodo call resets it to false.
        /// </summary>
        private bool uploadSucceed;

        public FormDownloadBig(WSProxy wsProxy, string taskClass, string taskClsDscr, string connID, string targetDir, ArrayList compressedFileSynArray, DataTable tskLst, UFIDA.Retail.DataExchange.Compress.DeCompress deCompress, bool batchCmmtFlag)
        {
            this.uDTodo(compressedFileSynArray, tskLst, deCompress, batchCmmtFlag);
            this.texLabel.Text = "正在接收" + taskClsDscr + "数据";
        }

        private void button1_Click(object sender, EventArgs e)
        {
            // Setting DialogResult closes a form shown with ShowDialog and returns OK to its
            // caller.
            base.DialogResult = DialogResult.OK;
        }

        private void doSynedDblRecivTask(DataTable tsklst)
        {
            // Copy duplicates both structure and rows, so later changes to the caller's table do
            // not reach BatchSynedTskLst. A null table throws here, outside the try.
            this.tskLstSynced = tsklst.Copy();
            try
            {
                this.btnOK.Visible = true;
                this.btnOK.Enabled = true;
                base.Close();
            }
            catch (Exception exception)
            {
                new MsgBox("执行任务失败：" + exception.Message);
            }
        }

        protected internal virtual void InitializeComponent()
        {
            this.btnOK = new Button();
            this.texLabel = new Label();
            base.SuspendLayout();
            this.btnOK.Location = new Point(132, 50);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new Size(75, 24);
            this.btnOK.TabIndex = 0;
            this.btnOK.Text = "确定";
            this.btnOK.Click += new EventHandler(this.button1_Click);
            this.texLabel.Font = new Font("Tahoma", 10f, FontStyle.Bold, GraphicsUnit.Point, 0x86);
            this.texLabel.Location = new Point(0x10, 0x10);
            this.texLabel.Name = "texLabel";
            this.texLabel.Size = new Size(0xcc, 0x1c);
            this.texLabel.TabIndex = 8;
            this.texLabel.Text = "正在接收";
            this.texLabel.TextAlign = ContentAlignment.MiddleCenter;
            base.AutoScaleBaseSize = new Size(6, 14);
            base.ClientSize = new Size(0xfb, 0x4d);
            base.Controls.Add(this.texLabel);
            base.Controls.Add(this.btnOK);
            base.FormBorderStyle = FormBorderStyle.None;
            base.KeyPreview = true;
            base.MaximizeBox = false;
            base.MinimizeBox = false;
            base.Name = "FormDownloadBig";
            base.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "任务名称";
            base.ResumeLayout(false);
        }

        /// <summary>
        /// Unlike the constructor, this logs failures instead of throwing them.
        /// </summary>
        public void ReInitializeComponent(WSProxy wsProxy, string taskClass, string taskClsDscr, string connID, string targetDir, ArrayList compressedFileSynArray, DataTable tskLst, UFIDA.Retail.DataExchange.Compress.DeCompress deCompress, bool batchCmmtFlag)
        {
            try
            {
                this.uDTodo(compressedFileSynArray, tskLst, deCompress, batchCmmtFlag);
                this.texLabel.Text = "正在接收" + taskClsDscr + "数据";
            }
            catch (Exception exception)
            {
                Pos_Error.WriteLog("执行任务失败：", exception.ToString());
            }
        }

        private void uDTodo(ArrayList compressedFileSynArray, DataTable tskLst, UFIDA.Retail.DataExchange.Compress.DeCompress deCompress, bool batchCmmtFlag)
        {
            try
            {
                this.compressedFileSynArray = compressedFileSynArray;
                this.tskLst = tskLst;
                this.deCompress = deCompress;
                this.batchCommitFlag = batchCmmtFlag;
                this.InitializeComponent();
                // Reset on every call, so a reused form reports false until something sets it
                // again.
                this.uploadSucceed = false;
                string pathRoot = Pathes.GetPathRoot();
                base.StartPosition = FormStartPosition.CenterScreen;
                // FlashWindow reports whether the window was active before the call; only when it
                // was not is the form brought to the foreground.
                if (!FlashWindow(base.Handle, true))
                {
                    SetForegroundWindow(base.Handle);
                }
            }
            catch
            {
                throw;
            }
        }

        public void FillProgress()
        {
            // Forces batch-commit mode, then copies tskLst, the table last passed to the
            // constructor or to ReInitializeComponent.
            this.batchCommitFlag = true;
            this.doSynedDblRecivTask(this.tskLst);
        }

        [DllImport("user32.dll")]
        private static extern bool FlashWindow(IntPtr hwnd, bool bInvert);
        [DllImport("user32.dll")]
        private static extern bool SetForegroundWindow(IntPtr hWnd);

        public DataTable BatchSynedTskLst
        {
            get
            {
                // Null until FillProgress has run.
                return this.tskLstSynced;
            }
        }

        public bool IsTaskNotifyOk
        {
            get
            {
                return this.uploadSucceed;
            }
        }
    }
}
