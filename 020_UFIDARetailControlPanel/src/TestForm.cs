/*
 * Lists the machine's serial port names and checks that a chosen port can be opened with settings
 * typed as "baud,parity,data bits,stop bits". Get Ports fills the drop-down and selects the first
 * name, which Set Port then reads back as the port to open. The OK and Cancel buttons only close
 * the dialog through their DialogResult.
 */
namespace UFIDA.Retail.ControlPanel
{
    using System;
    using System.IO.Ports;
    using System.Windows.Forms;
    using UFIDA.Retail.Common;

    /// <summary>
    /// Function test of the terminal's serial ports (the devices hang on them): lists the ports
    /// and opens the chosen one with the given settings to see that it answers.
    /// </summary>
    public class TestForm : Form
    {
        private ComboBox cboPort;
        private TextBox txtSettings;
        private Button btnGet;
        private Button btnSet;
        private Button btnOK;
        private Button btnCancel;

        public TestForm()
        {
            InitializeComponent();
            // Runs after InitializeComponent so the resource strings replace the designer's texts.
            ApplyUIText();
        }

        private void InitializeComponent()
        {
            this.cboPort = new System.Windows.Forms.ComboBox();
            this.txtSettings = new System.Windows.Forms.TextBox();
            this.btnGet = new System.Windows.Forms.Button();
            this.btnSet = new System.Windows.Forms.Button();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            this.cboPort.Location = new System.Drawing.Point(12, 14);
            this.cboPort.Name = "cboPort";
            this.cboPort.Size = new System.Drawing.Size(150, 20);
            this.txtSettings.Location = new System.Drawing.Point(170, 14);
            this.txtSettings.Name = "txtSettings";
            this.txtSettings.Size = new System.Drawing.Size(150, 21);
            this.txtSettings.Text = "9600,n,8,1";
            this.btnGet.Location = new System.Drawing.Point(12, 46);
            this.btnGet.Name = "btnGet";
            this.btnGet.Size = new System.Drawing.Size(150, 24);
            this.btnGet.Text = "获取串口(&G)";
            this.btnGet.Click += new EventHandler(this.btnGet_Click);
            this.btnSet.Location = new System.Drawing.Point(170, 46);
            this.btnSet.Name = "btnSet";
            this.btnSet.Size = new System.Drawing.Size(150, 24);
            this.btnSet.Text = "设置串口(&S)";
            this.btnSet.Click += new EventHandler(this.btnSet_Click);
            this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnOK.Location = new System.Drawing.Point(164, 84);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 24);
            this.btnOK.Text = "确定(&O)";
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(245, 84);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 24);
            this.btnCancel.Text = "取消(&C)";
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(334, 120);
            this.Controls.AddRange(new Control[] { this.cboPort, this.txtSettings, this.btnGet, this.btnSet, this.btnOK, this.btnCancel });
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "TestForm";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "功能测试";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private void ApplyUIText()
        {
            this.btnGet.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_TestForm_btnGet_Text;
            this.btnSet.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_TestForm_btnSet_Text;
            this.btnOK.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_TestForm_btnOK_Text;
            this.btnCancel.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_TestForm_btnCancel_Text;
            this.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_TestForm_Text;
        }

        private void btnGet_Click(object sender, EventArgs e)
        {
            this.cboPort.Items.Clear();
            // Clearing first keeps a second click from listing the ports twice, and selecting
            // index 0 gives Set Port a port name without further input.
            this.cboPort.Items.AddRange(SerialPort.GetPortNames());
            if (this.cboPort.Items.Count > 0)
            {
                this.cboPort.SelectedIndex = 0;
            }
        }

        /// <summary>Opens the chosen port with "baud,parity,data bits,stop bits" and closes it again.</summary>
        private void btnSet_Click(object sender, EventArgs e)
        {
            try
            {
                // The default "9600,n,8,1" splits into 9600 baud, no parity, 8 data bits and one
                // stop bit. Only the baud is required; an empty or non-numeric first field throws
                // and is reported in the catch below.
                string[] settings = this.txtSettings.Text.Split(',');
                using (SerialPort port = new SerialPort(this.cboPort.Text, Convert.ToInt32(settings[0])))
                {
                    // Any parity letter other than e or o falls back to None, and any stop-bit
                    // value other than 2 falls back to One.
                    switch (settings.Length > 1 ? settings[1].Trim().ToLower() : "n")
                    {
                        case "e": port.Parity = Parity.Even; break;
                        case "o": port.Parity = Parity.Odd; break;
                        default: port.Parity = Parity.None; break;
                    }
                    if (settings.Length > 2) port.DataBits = Convert.ToInt32(settings[2]);
                    if (settings.Length > 3) port.StopBits = settings[3].Trim() == "2" ? StopBits.Two : StopBits.One;
                    // Success means only that the port opened with these settings; nothing is
                    // written or read before it is closed.
                    port.Open();
                    port.Close();
                }
                RetailMessageBox.ShowInformation(UFIDA_Retail_ControlPanel.RES_STR_INFO_0009);
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowError(ex.Message);
            }
        }
    }
}
