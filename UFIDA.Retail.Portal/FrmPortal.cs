using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Portal
{
    /// <summary>
    /// The desk page of the main window: the store, the operator, the shift and the login time,
    /// and a button for each screen of the operator's menu (or, when the store has chosen them,
    /// the screens listed in Data\XML\Menu\MainQuickAccess.xml as &lt;Item title="..."/&gt;).
    /// A button opens its screen through the main window.
    /// </summary>
    public class FrmPortal : UserControl
    {
        private readonly IMainWindow mainWindow;

        private Label lblWelcome;
        private GroupBox groupInformation;
        private Label lblStore;
        private Label lblOperator;
        private Label lblSquad;
        private Label lblLoginDate;
        private GroupBox groupQuickAccess;
        private FlowLayoutPanel panelQuickAccess;

        public FrmPortal(IMainWindow mainWindow)
        {
            this.mainWindow = mainWindow;
            InitializeComponent();
            ApplyUIText();
            RefreshInformation();
            LoadQuickAccess();
        }

        private void InitializeComponent()
        {
            this.lblWelcome = new System.Windows.Forms.Label();
            this.groupInformation = new System.Windows.Forms.GroupBox();
            this.lblStore = new System.Windows.Forms.Label();
            this.lblOperator = new System.Windows.Forms.Label();
            this.lblSquad = new System.Windows.Forms.Label();
            this.lblLoginDate = new System.Windows.Forms.Label();
            this.groupQuickAccess = new System.Windows.Forms.GroupBox();
            this.panelQuickAccess = new System.Windows.Forms.FlowLayoutPanel();
            this.SuspendLayout();
            // 
            // lblWelcome
            // 
            this.lblWelcome.Font = new System.Drawing.Font("宋体", 14F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lblWelcome.ForeColor = System.Drawing.Color.FromArgb(17, 80, 128);
            this.lblWelcome.Location = new System.Drawing.Point(20, 16);
            this.lblWelcome.Name = "lblWelcome";
            this.lblWelcome.Size = new System.Drawing.Size(600, 30);
            // 
            // groupInformation
            // 
            this.groupInformation.Location = new System.Drawing.Point(20, 56);
            this.groupInformation.Name = "groupInformation";
            this.groupInformation.Size = new System.Drawing.Size(600, 80);
            Label[] labels = new Label[] { this.lblStore, this.lblOperator, this.lblSquad, this.lblLoginDate };
            for (int i = 0; i < labels.Length; i++)
            {
                labels[i].Location = new System.Drawing.Point(14 + (i % 2) * 290, 22 + (i / 2) * 26);
                labels[i].Size = new System.Drawing.Size(280, 20);
                this.groupInformation.Controls.Add(labels[i]);
            }
            this.lblStore.Name = "lblStore";
            this.lblOperator.Name = "lblOperator";
            this.lblSquad.Name = "lblSquad";
            this.lblLoginDate.Name = "lblLoginDate";
            // 
            // groupQuickAccess
            // 
            this.groupQuickAccess.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.groupQuickAccess.Controls.Add(this.panelQuickAccess);
            this.groupQuickAccess.Location = new System.Drawing.Point(20, 146);
            this.groupQuickAccess.Name = "groupQuickAccess";
            this.groupQuickAccess.Size = new System.Drawing.Size(600, 300);
            // 
            // panelQuickAccess
            // 
            this.panelQuickAccess.AutoScroll = true;
            this.panelQuickAccess.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelQuickAccess.Name = "panelQuickAccess";
            // 
            // FrmPortal
            // 
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.lblWelcome);
            this.Controls.Add(this.groupInformation);
            this.Controls.Add(this.groupQuickAccess);
            this.Name = "FrmPortal";
            this.Size = new System.Drawing.Size(640, 470);
            this.ResumeLayout(false);
        }

        private void ApplyUIText()
        {
            this.Text = UFIDA_Retail_Portal.RES_STR_CONTROL_FrmPortal_Text;
            this.lblWelcome.Text = UFIDA_Retail_Portal.RES_STR_CONTROL_FrmPortal_lblWelcome_Text;
            this.groupInformation.Text = UFIDA_Retail_Portal.RES_STR_CONTROL_FrmPortal_groupInformation_Text;
            this.groupQuickAccess.Text = UFIDA_Retail_Portal.RES_STR_CONTROL_FrmPortal_groupQuickAccess_Text;
        }

        /// <summary>Shows the store, operator, shift and login time as they stand now.</summary>
        public void RefreshInformation()
        {
            this.lblStore.Text = string.Format(UFIDA_Retail_Portal.RES_STR_INFO_0001, SysPara.GetString("StoreName"));
            this.lblOperator.Text = string.Format(UFIDA_Retail_Portal.RES_STR_INFO_0002, SysPara.GetString("OperatorName"));
            this.lblSquad.Text = string.Format(UFIDA_Retail_Portal.RES_STR_INFO_0003, SysPara.GetString("SquadName"));
            DateTime loginDate = SysPara.GetDateTime("LoginDate", DateTime.Now);
            this.lblLoginDate.Text = string.Format(UFIDA_Retail_Portal.RES_STR_INFO_0004, loginDate.ToString("yyyy-MM-dd HH:mm"));
        }

        /// <summary>Puts the focus on the first button.</summary>
        public void ActivateFirstControl()
        {
            if (this.panelQuickAccess.Controls.Count > 0)
            {
                this.panelQuickAccess.Controls[0].Focus();
            }
        }

        private void LoadQuickAccess()
        {
            this.panelQuickAccess.Controls.Clear();
            foreach (string title in GetQuickAccessTitles())
            {
                if (this.mainWindow == null || !this.mainWindow.IsMenuExist(title))
                {
                    continue;
                }
                Button button = new Button();
                button.Name = title;
                button.Text = title;
                button.Size = new Size(130, 48);
                button.Margin = new Padding(8);
                button.Click += new EventHandler(QuickAccessButton_Click);
                this.panelQuickAccess.Controls.Add(button);
            }
        }

        /// <summary>
        /// The screens the store chose, else every screen of the operator's menu (its names are
        /// "top-folder-screen").
        /// </summary>
        private IEnumerable<string> GetQuickAccessTitles()
        {
            List<string> titles = new List<string>();
            string path = Path.Combine(AppConfig.Instance.InstallDir, ApplicationConstraints.CustomMainQuickAccessFilePath);
            path = Tools.GetTemplateFileFullName(path);
            if (File.Exists(path))
            {
                try
                {
                    XmlDocument doc = new XmlDocument();
                    doc.XmlResolver = null;
                    doc.Load(path);
                    foreach (XmlElement item in doc.SelectNodes("//Item"))
                    {
                        titles.Add(item.GetAttribute("title"));
                    }
                    return titles;
                }
                catch (Exception ex)
                {
                    Logger.WriteLine("FrmPortal: " + ex.Message);
                }
            }
            if (this.mainWindow != null)
            {
                foreach (string name in this.mainWindow.GetAllMenuNameList())
                {
                    titles.Add(name.Substring(name.LastIndexOf('-') + 1));
                }
            }
            return titles;
        }

        private void QuickAccessButton_Click(object sender, EventArgs e)
        {
            this.mainWindow.RunMenu(((Control)sender).Text);
        }
    }
}
