/*
 * One page with a single button that sets up the store web service in the local IIS through
 * StoreWebServiceCreator. The button is enabled only when AppConfig reports a local database. The
 * page stores no settings: Configure always returns true, and Reset only works out the button
 * state again.
 */
using System;
using System.Windows.Forms;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Configuration
{
    /// <summary>
    /// 门店Web服务配置：在本机的 IIS 中创建或更新门店Web服务（StoreWS）的虚拟目录，
    /// 总部通过它查询本店的库存。
    /// </summary>
    public class UCStoreWebServiceConfiguration : UserControl, IConfigurationControl
    {
        private Label labelContent;
        private Button btnCreate;

        public UCStoreWebServiceConfiguration()
        {
            InitializeComponent();
            ApplyUIText();
        }

        private void InitializeComponent()
        {
            this.labelContent = new System.Windows.Forms.Label();
            this.btnCreate = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // labelContent
            // 
            this.labelContent.Location = new System.Drawing.Point(20, 20);
            this.labelContent.Name = "labelContent";
            this.labelContent.Size = new System.Drawing.Size(350, 80);
            this.labelContent.TabIndex = 0;
            this.labelContent.Text = "门店Web服务供零售管理端查询本门店的数据。单击“创建门店Web服务”在本机的 IIS 中创建虚拟目录 StoreWS。";
            // 
            // btnCreate
            // 
            this.btnCreate.Location = new System.Drawing.Point(20, 110);
            this.btnCreate.Name = "btnCreate";
            this.btnCreate.Size = new System.Drawing.Size(160, 24);
            this.btnCreate.TabIndex = 1;
            this.btnCreate.Text = "创建门店Web服务(&W)";
            this.btnCreate.Click += new System.EventHandler(this.btnCreate_Click);
            // 
            // UCStoreWebServiceConfiguration
            // 
            this.Controls.Add(this.btnCreate);
            this.Controls.Add(this.labelContent);
            this.Name = "UCStoreWebServiceConfiguration";
            this.Size = new System.Drawing.Size(389, 273);
            this.ResumeLayout(false);
        }

        private void ApplyUIText()
        {
            this.labelContent.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCStoreWebServiceConfiguration_labelContent_Text;
            this.btnCreate.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCStoreWebServiceConfiguration_btnCreate_Text;
        }

        private void btnCreate_Click(object sender, EventArgs e)
        {
            // Create shows its own messages for each outcome.
            StoreWebServiceCreator creator = new StoreWebServiceCreator();
            // A new creator is built on each click, so nothing carries over from one attempt to
            // the next.
            creator.Create();
        }

        #region IConfigurationControl 成员

        public string Title
        {
            get { return UFIDA_Retail_Configuration.RES_STR_INFO_0044; }
        }

        public string HelpText
        {
            get { return UFIDA_Retail_Configuration.RES_STR_INFO_0045; }
        }

        public void LoadConfiguration()
        {
            // The web service lives beside a local database only.
            this.btnCreate.Enabled = AppConfig.Instance.IsLocalDatabase();
        }

        public bool Configure()
        {
            // Nothing is stored or checked on this page, because the button acts at once, so this
            // page never stops the wizard.
            return true;
        }

        public void Reset()
        {
            LoadConfiguration();
        }

        #endregion
    }
}
