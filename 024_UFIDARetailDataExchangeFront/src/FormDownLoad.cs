/*
 * Shows a small prompt in the lower-right corner of the screen. Once the user confirms, it checks
 * the client version through the shared WSProxy. On a mismatch it fetches a bit-flag value from
 * the server and turns it into a list of file names. The constructor builds the layout and then
 * subscribes MeasageFromServer to the proxy's status events, so server progress moves the same bar
 * that button1_Click drives. LoadNewAgent exposes the mismatch result.
 */
namespace UFIDA.Retail.DataExchange.Front
{
    using System;
    using System.ComponentModel;
    using System.Data;
    using System.Drawing;
    using System.Runtime.InteropServices;
    using System.Windows.Forms;
    using UFIDA.Retail.DataExchange.Common;
    using UFIDA.Retail.DataExchange.WSProxy;

    public class FormDownLoad : Form
    {
        private Button button1;
        private Button button2;
        private IContainer components;
        /// <summary>
        /// Names produced by more on the last download; stays null if no download ran or the server
        /// returned no rows.
        /// </summary>
        private string[] filePathNames;
        private Label labelMessage;
        /// <summary>
        /// True when the proxy reported a version mismatch; readable and writable through
        /// LoadNewAgent.
        /// </summary>
        private bool NeedLoadAgent;
        private ProgressBarX obarStep;
        private Panel panel2;
        private Panel panelTop;
        private WSProxy proxy;

        public FormDownLoad(WSProxy proxy)
        {
            this.proxy = proxy;
            this.uDTodo();
            // Subscribed only after uDTodo has created obarStep, because the handler writes to it.
            this.proxy.AddStatusEventHandle(new Delegate4EntityStatus(this.MeasageFromServer));
        }

        private void button1_Click(object sender, EventArgs e)
        {
            try
            {
                // A mismatch triggers the download; when the versions match, the flag is set false
                // and the bar is left alone here.
                this.NeedLoadAgent = !this.proxy.VersionMatch();
                if (this.NeedLoadAgent)
                {
                    // The bar starts at 30 and ends at 100, the same range MeasageFromServer maps
                    // server progress into.
                    this.obarStep.Value = 30;
                    this.downLoadFile();
                    this.obarStep.Value = 100;
                }
            }
            catch (Exception exception)
            {
                // Any failure, including a non-numeric filePath in downLoadFile, is logged and
                // reported, and the UI steps below still run.
                Pos_Error.WriteLog("在线更新", exception.ToString());
                new MsgBox(UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0126).Show();
            }
            this.button1.Visible = false;
            this.button2.Visible = false;
            this.panelTop.Visible = true;
            // Steps the bar down from 100 to 61 (i = 0 gives 100, i = 39 gives 61), so it ends at
            // 61.
            for (int i = 0; i < 40; i++)
            {
                this.obarStep.Value = 100 - i;
            }
        }

        private void button2_Click(object sender, EventArgs e)
        {
            base.Close();
        }

        private void downLoadFile()
        {
            // Asks the server for the LocalClient entry; a null or empty table leaves
            // filePathNames unchanged.
            DataTable table = this.proxy.DownLoadBasicData("LocalClient", null, null);
            if ((table != null) && (table.Rows.Count != 0))
            {
                // Only the first row is read, and its filePath column must parse as a long,
                // otherwise long.Parse throws up to button1_Click.
                this.filePathNames = this.more(long.Parse(table.Rows[0]["filePath"].ToString()));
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
            this.panelTop = new Panel();
            this.labelMessage = new Label();
            this.button1 = new Button();
            this.panel2 = new Panel();
            this.button2 = new Button();
            this.obarStep = new ProgressBarX();
            this.panelTop.SuspendLayout();
            this.panel2.SuspendLayout();
            base.SuspendLayout();
            this.panelTop.BackColor = Color.Transparent;
            this.panelTop.BorderStyle = BorderStyle.FixedSingle;
            this.panelTop.Controls.Add(this.labelMessage);
            this.panelTop.Controls.Add(this.panel2);
            this.panelTop.Controls.Add(this.button1);
            this.panelTop.Controls.Add(this.button2);
            this.panelTop.Dock = DockStyle.Fill;
            this.panelTop.Location = new Point(0, 0);
            this.panelTop.Name = "panelTop";
            this.panelTop.Size = new Size(0x114, 0x6d);
            this.panelTop.TabIndex = 1;
            this.labelMessage.BackColor = Color.Transparent;
            this.labelMessage.Location = new Point(8, 8);
            this.labelMessage.Name = "labelMessage";
            this.labelMessage.Size = new Size(0xeb, 0x2c);
            this.labelMessage.TabIndex = 0;
            this.labelMessage.Text = UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_CONTROL_FormDownLoad_labelMessage_Text;
            this.labelMessage.TextAlign = ContentAlignment.MiddleCenter;
            this.button1.Location = new Point(16, 0x4c);
            this.button1.Name = "button1";
            this.button1.Size = new Size(60, 20);
            this.button1.TabIndex = 13;
            this.button1.Text = "确定";
            this.button1.Click += new EventHandler(this.button1_Click);
            this.panel2.BackColor = Color.Transparent;
            this.panel2.BorderStyle = BorderStyle.FixedSingle;
            this.panel2.Controls.Add(this.obarStep);
            this.panel2.Location = new Point(16, 40);
            this.panel2.Name = "panel2";
            this.panel2.Size = new Size(0xe9, 10);
            this.panel2.TabIndex = 12;
            this.button2.Location = new Point(0x85, 0x4c);
            this.button2.Name = "button2";
            this.button2.Size = new Size(60, 20);
            this.button2.TabIndex = 13;
            this.button2.Text = "取消";
            this.button2.Click += new EventHandler(this.button2_Click);
            this.obarStep.BackColor = Color.Transparent;
            this.obarStep.CantStop = false;
            this.obarStep.Dock = DockStyle.Fill;
            this.obarStep.Location = new Point(0, 0);
            this.obarStep.Name = "obarStep";
            this.obarStep.Size = new Size(0xe7, 8);
            this.obarStep.Step = 1;
            this.obarStep.TabIndex = 0;
            this.obarStep.Value = 0;
            base.AutoScaleBaseSize = new Size(5, 14);
            base.ClientSize = new Size(0x114, 0x6d);
            base.Controls.Add(this.panelTop);
            base.FormBorderStyle = FormBorderStyle.None;
            base.Name = "FormDownLoad";
            this.Text = UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_CONTROL_FormDownLoad_Text;
            this.panelTop.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            base.ResumeLayout(false);
        }

        private void MeasageFromServer(string entity, string status, int percent)
        {
            try
            {
                // Maps a server percent of 0–100 into the bar range 30–100 using integer math: 50
                // gives 30 + 3500/100 = 65. Any exception from setting the value is ignored.
                this.obarStep.Value = 0x1e + ((percent * 0x46) / 100);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Reads Flag as a bit field, most significant bit first, and returns one entry per bit: a
        /// file name where the bit is 1 and "none" where it is 0.
        /// </summary>
        private string[] more(long Flag)
        {
            string[] fileNames;
            try
            {
                string bits = Convert.ToString(Flag, 2);
                int length = bits.Length;
                // Left-pads the binary text to 16 digits but never truncates it, so the array can
                // have more than 16 entries. Flag 5 gives "0000000000000101", so entries 13 and 15
                // become Client14.install and Client16.install.
                for (int i = 0; i < (0x10 - length); i++)
                {
                    bits = "0" + bits;
                }
                string paddedBits = bits;
                int startIndex = 0;
                string[] array = new string[paddedBits.Length - startIndex];
                int upperBound = array.GetUpperBound(0);
                string flagBits = paddedBits.Substring(startIndex, paddedBits.Length - startIndex);
                for (int j = 0; j <= upperBound; j++)
                {
                    if (flagBits.Substring(j, 1) == "1")
                    {
                        // Positions 16 to 20 exist only when the binary text is longer than 16
                        // digits, that is, when Flag is at least 65536. Flag 65537 gives 17
                        // digits, with position 0 as Client1.install and position 16 as
                        // CenterBusiness.dll.
                        if (j == 0x10)
                        {
                            array[j] = "CenterBusiness.dll";
                        }
                        else if (j == 0x11)
                        {
                            array[j] = "DataExchange.dll";
                        }
                        else if (j == 0x12)
                        {
                            array[j] = "DataExchange.AgentCli.dll";
                        }
                        else if (j == 0x13)
                        {
                            array[j] = "DataExchange.Server.dll";
                        }
                        else if (j == 20)
                        {
                            array[j] = "DataExchange.Deploy.dll";
                        }
                        else
                        {
                            array[j] = "Client" + (j + 1) + ".install";
                        }
                    }
                    else
                    {
                        array[j] = "none";
                    }
                }
                fileNames = array;
            }
            catch
            {
                throw;
            }
            return fileNames;
        }

        [DllImport("user32.dll")]
        private static extern bool SetForegroundWindow(IntPtr hWnd);
        private void uDTodo()
        {
            try
            {
                this.InitializeComponent();
                // Overrides the designer size, then places the form 10 pixels from the right edge
                // and 40 from the bottom of the primary screen.
                this.ClientSize = new Size(240, 140);
                Screen primaryScreen = Screen.PrimaryScreen;
                this.StartPosition = FormStartPosition.Manual;
                this.Location = new Point((primaryScreen.Bounds.Width - this.Width) - 10, (primaryScreen.Bounds.Height - this.Height) - 40);
                this.panelTop.Visible = false;
                this.button1.Visible = true;
                this.button2.Visible = true;
                this.labelMessage.Text = UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0125;
                // FlashWindow reports whether the window was active before the call;
                // SetForegroundWindow is used only when it was not.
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

        public bool LoadNewAgent
        {
            get
            {
                return this.NeedLoadAgent;
            }
            set
            {
                this.NeedLoadAgent = value;
            }
        }
    }
}
