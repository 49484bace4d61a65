/*
 * First wizard page: a bold welcome heading and an introductory text, both taken from resources
 * after InitializeComponent sets its defaults. It has no inputs, so its load and reset methods are
 * empty and Configure always returns true.
 */
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.Configuration
{
    /// <summary>
    /// 配置向导的欢迎页：说明向导要配置的内容，本页没有设置。
    /// </summary>
    public class UCWizzardStart : UserControl, IConfigurationControl
    {
        private Label labelWelcome;
        private Label labelContent;

        public UCWizzardStart()
        {
            InitializeComponent();
            ApplyUIText();
        }

        private void InitializeComponent()
        {
            this.labelWelcome = new System.Windows.Forms.Label();
            this.labelContent = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // labelWelcome
            // 
            this.labelWelcome.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.labelWelcome.Location = new System.Drawing.Point(20, 20);
            this.labelWelcome.Name = "labelWelcome";
            this.labelWelcome.Size = new System.Drawing.Size(350, 24);
            this.labelWelcome.TabIndex = 0;
            this.labelWelcome.Text = "欢迎使用门店客户端配置向导";
            // 
            // labelContent
            // 
            this.labelContent.Location = new System.Drawing.Point(20, 60);
            this.labelContent.Name = "labelContent";
            this.labelContent.Size = new System.Drawing.Size(350, 180);
            this.labelContent.TabIndex = 1;
            this.labelContent.Text = "本向导将帮助您配置门店客户端：数据库、零售管理端服务器、门店Web服务、打印机和外设。\r\n\r\n请单击“下一步”继续。";
            // 
            // UCWizzardStart
            // 
            this.Controls.Add(this.labelContent);
            this.Controls.Add(this.labelWelcome);
            this.Name = "UCWizzardStart";
            this.Size = new System.Drawing.Size(389, 273);
            this.ResumeLayout(false);
        }

        private void ApplyUIText()
        {
            this.labelWelcome.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCWizzardStart_labelWelcome_Text;
            this.labelContent.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCWizzardStart_labelContent_Text;
        }

        #region IConfigurationControl 成员

        public string Title
        {
            get { return UFIDA_Retail_Configuration.RES_STR_INFO_0040; }
        }

        public string HelpText
        {
            get { return UFIDA_Retail_Configuration.RES_STR_INFO_0041; }
        }

        public void LoadConfiguration()
        {
        }

        public bool Configure()
        {
            // Always true, so this page never holds the wizard back.
            return true;
        }

        public void Reset()
        {
        }

        #endregion
    }
}
