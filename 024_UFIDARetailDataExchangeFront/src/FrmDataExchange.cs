/*
 * Builds a small serial-port panel in the lower-right of the screen, lists the COM ports that
 * respond, and opens a session on the shared WSProxy as soon as it is constructed. isWorkReady
 * ties the parts together. StartWork sets it from the session outcome, and panelTop_DragEnter uses
 * it to allow or refuse dropped files. panelTop_DragDrop collects those files by full path in
 * hsUploadFiles. StopWork closes the session when one is open.
 */
namespace UFIDA.Retail.DataExchange.Front
{
    using System;
    using System.Collections;
    using System.ComponentModel;
    using System.Data;
    using System.Drawing;
    using System.IO;
    using System.Runtime.InteropServices;
    using System.Threading;
    using System.Windows.Forms;
    using UFIDA.Retail.DataExchange.Common;
    using UFIDA.Retail.DataExchange.WSProxy;

    public class FrmDataExchange : Form
    {
        private ComboBox cmbComPort;
        private ComboBox cmbSpeed;
        private ColumnHeader colHDesc;
        private ColumnHeader colHMode;
        private ColumnHeader colHTitle;
        private ColumnHeader colStatus;
        private IContainer components;
        private WSProxy dataProxy;
        private DataSet dstTasks;
        /// <summary>
        /// Keyed and valued by full file path, so a file dropped twice is kept only once.
        /// </summary>
        private Hashtable hsUploadFiles = new Hashtable();
        /// <summary>
        /// Gates drag-and-drop. It is true after a session start that succeeded or hit a remoting
        /// failure, and false when StartWork catches an error.
        /// </summary>
        private bool isWorkReady;
        private Label label1;
        private Label label2;
        private ContextMenu mnuDataExchange;
        private ProgressBarX oBarStep;
        private Panel panelTop;
        private System.Windows.Forms.Timer pgbTimer;

        public FrmDataExchange()
        {
            this.uDTodo();
        }

        public void StartWork()
        {
            try
            {
                // Opens a session only when none is open, so repeated calls do not reopen it.
                if (!this.dataProxy.SessionOpened)
                {
                    this.initSession();
                }
                // Also reached when initSession swallows a RemotingExceptionEx, so being ready
                // does not guarantee an open session.
                this.isWorkReady = true;
            }
            catch (Exception exception)
            {
                Pos_Error.WriteLog("初始化会话失败", exception.ToString());
                this.isWorkReady = false;
            }
        }

        public void StopWork()
        {
            if (this.dataProxy.SessionOpened)
            {
                this.dataProxy.CloseSession();
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        [DllImport("user32.dll")]
        private static extern bool FlashWindow(IntPtr hwnd, bool bInvert);
        protected internal virtual void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.panelTop = new Panel();
            this.oBarStep = new ProgressBarX();
            this.label2 = new Label();
            this.cmbSpeed = new ComboBox();
            this.cmbComPort = new ComboBox();
            this.label1 = new Label();
            this.mnuDataExchange = new ContextMenu();
            this.pgbTimer = new System.Windows.Forms.Timer(this.components);
            this.colStatus = new ColumnHeader();
            this.colHTitle = new ColumnHeader();
            this.colHDesc = new ColumnHeader();
            this.colHMode = new ColumnHeader();
            this.panelTop.SuspendLayout();
            base.SuspendLayout();
            this.panelTop.AllowDrop = true;
            this.panelTop.AutoScroll = true;
            this.panelTop.BackColor = Color.Transparent;
            this.panelTop.BorderStyle = BorderStyle.FixedSingle;
            this.panelTop.Controls.Add(this.oBarStep);
            this.panelTop.Controls.Add(this.label2);
            this.panelTop.Controls.Add(this.cmbSpeed);
            this.panelTop.Controls.Add(this.cmbComPort);
            this.panelTop.Controls.Add(this.label1);
            this.panelTop.Dock = DockStyle.Fill;
            this.panelTop.Location = new Point(0, 0);
            this.panelTop.Name = "panelTop";
            this.panelTop.Size = new Size(0x45a, 0xd2);
            this.panelTop.TabIndex = 1;
            this.panelTop.DragEnter += new DragEventHandler(this.panelTop_DragEnter);
            this.panelTop.DragDrop += new DragEventHandler(this.panelTop_DragDrop);
            this.oBarStep.BackColor = Color.Transparent;
            this.oBarStep.CantStop = false;
            this.oBarStep.Location = new Point(0x11, 160);
            this.oBarStep.Name = "oBarStep";
            this.oBarStep.Size = new Size(0x449, 15);
            this.oBarStep.Step = 1;
            this.oBarStep.TabIndex = 0;
            this.oBarStep.Value = 0;
            this.label2.BackColor = Color.Transparent;
            this.label2.Location = new Point(0x10, 8);
            this.label2.Name = "label2";
            this.label2.Size = new Size(120, 0x10);
            this.label2.TabIndex = 0;
            this.label2.Text = "选择串口";
            this.cmbSpeed.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cmbSpeed.Items.AddRange(new object[] { "2400", "4800", "9600", "19200", "38400", "115200" });
            this.cmbSpeed.Location = new Point(280, 32);
            this.cmbSpeed.MaxDropDownItems = 3;
            this.cmbSpeed.Name = "cmbSpeed";
            this.cmbSpeed.Size = new Size(0x80, 0x16);
            this.cmbSpeed.TabIndex = 5;
            this.cmbComPort.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cmbComPort.Location = new Point(0x10, 0x20);
            this.cmbComPort.MaxDropDownItems = 4;
            this.cmbComPort.Name = "cmbComPort";
            this.cmbComPort.Size = new Size(120, 0x16);
            this.cmbComPort.TabIndex = 4;
            this.label1.BackColor = Color.Transparent;
            this.label1.Location = new Point(280, 8);
            this.label1.Name = "label1";
            this.label1.Size = new Size(120, 0x10);
            this.label1.TabIndex = 3;
            this.label1.Text = "选择波特率";
            this.pgbTimer.Interval = 1;
            this.pgbTimer.Tick += new EventHandler(this.pgbTimer_Tick);
            this.colStatus.Text = "状态";
            this.colStatus.Width = 0x5e;
            this.colHTitle.Text = "任务名称";
            this.colHTitle.Width = 180;
            this.colHDesc.Text = "任务原因";
            this.colHDesc.Width = 0x162;
            this.colHMode.Text = "数据更新时间";
            this.colHMode.Width = 140;
            this.AllowDrop = true;
            base.AutoScaleBaseSize = new Size(5, 14);
            base.ClientSize = new Size(0x45c, 210);
            base.Controls.Add(this.panelTop);
            base.FormBorderStyle = FormBorderStyle.None;
            base.MaximizeBox = false;
            base.MinimizeBox = false;
            base.Name = "FrmDataExchange";
            base.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "数据交换";
            this.panelTop.ResumeLayout(false);
            base.ResumeLayout(false);
        }

        private void initSession()
        {
            try
            {
                if (!this.dataProxy.OpenSession())
                {
                    new MsgBox(UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0132).Show();
                    // Thrown after the message box so that StartWork logs it and clears
                    // isWorkReady.
                    throw new Exception("无法连接前置服务器");
                }
                Thread.Sleep(10);
            }
            catch (RemotingExceptionEx)
            {
                return;
            }
        }

        public void InitUI()
        {
            this.InitializeComponent();
            this.ClientSize = new Size(220, 210);
            Screen primaryScreen = Screen.PrimaryScreen;
            base.StartPosition = FormStartPosition.Manual;
            base.Location = new Point((primaryScreen.Bounds.Width - base.Width) - 10, (primaryScreen.Bounds.Height - base.Height) - 40);
            // Probes COM1 to COM8; a port that throws is logged and skipped, and the rest are
            // still tested.
            for (int i = 0; i < 8; i++)
            {
                try
                {
                    if (SerialHelper.TestPort(i + 1))
                    {
                        this.cmbComPort.Items.Add("COM" + (i + 1));
                    }
                }
                catch (Exception exception)
                {
                    Pos_Error.WriteLog("FrmDataExchange.InitUI", UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0133 + exception.ToString());
                }
            }
            if (this.cmbComPort.Items.Count >= 1)
            {
                // Selects the first responding port; with none, the box stays empty with no
                // selection.
                this.cmbComPort.SelectedIndex = 0;
            }
            // Index 2 is "9600" in the list filled by InitializeComponent.
            this.cmbSpeed.SelectedIndex = 2;
            if (!FlashWindow(base.Handle, true))
            {
                SetForegroundWindow(base.Handle);
            }
        }

        private void panelTop_DragDrop(object sender, DragEventArgs e)
        {
            try
            {
                // Accepts only a payload whose runtime type is exactly DataObject and that carries
                // a file list; other drops are ignored.
                if (e.Data.GetType().FullName.Equals("System.Windows.Forms.DataObject") && e.Data.GetDataPresent(DataFormats.FileDrop))
                {
                    foreach (string fileName in (Array) e.Data.GetData(DataFormats.FileDrop))
                    {
                        FileInfo info = new FileInfo(fileName);
                        // FullName gives the absolute path, so relative and absolute names of one
                        // file share a key. An invalid path throws, and the remaining files of
                        // that drop are skipped.
                        if (this.hsUploadFiles.ContainsKey(info.FullName))
                        {
                            this.hsUploadFiles[info.FullName] = info.FullName;
                        }
                        else
                        {
                            this.hsUploadFiles.Add(info.FullName, info.FullName);
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                Pos_Error.WriteLog("FrmDataExchange.panelTop_DragDrop", UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0134 + exception.ToString());
            }
        }

        private void panelTop_DragEnter(object sender, DragEventArgs e)
        {
            e.Effect = this.isWorkReady ? DragDropEffects.Copy : DragDropEffects.None;
        }

        private void pgbTimer_Tick(object sender, EventArgs e)
        {
            // The timer is stopped while the bar runs 0, 10, … 50 and restarted afterwards; each
            // tick leaves the value at 50.
            this.pgbTimer.Enabled = false;
            this.oBarStep.Value = 0;
            while (this.oBarStep.Value < 50)
            {
                this.oBarStep.Value += 10;
            }
            this.pgbTimer.Enabled = true;
        }

        [DllImport("user32.dll")]
        private static extern bool SetForegroundWindow(IntPtr hWnd);
        private void uDTodo()
        {
            try
            {
                // Set true before StartWork, which may clear it. InitUI runs first so the controls
                // exist before any session handling.
                this.isWorkReady = true;
                this.InitUI();
                // StartWork reads dataProxy, so the proxy must be fetched before it runs.
                this.dataProxy = WSProxy.GetInstance();
                this.StartWork();
            }
            catch
            {
                throw;
            }
        }
    }
}
