/*
 * Last wizard page: shows a heading and a closing message, both replaced by resource strings after
 * the designer defaults are set. It holds no settings, so LoadConfiguration and Reset do nothing
 * and Configure always returns true.
 */
using System.Windows.Forms;

namespace UFIDA.Retail.Configuration
{
    /// <summary>
    /// 配置向导的完成页：单击“完成”保存所有页面的配置。
    /// </summary>
    public class UCWizzardFinish : UserControl, IConfigurationControl
    {
        private Label labelFinish;
        private Label labelContent;

        public UCWizzardFinish()
        {
            InitializeComponent();
            ApplyUIText();
        }

        private void InitializeComponent()
        {
            this.labelFinish = new System.Windows.Forms.Label();
            this.labelContent = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // labelFinish
            // 
            this.labelFinish.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.labelFinish.Location = new System.Drawing.Point(20, 20);
            this.labelFinish.Name = "labelFinish";
            this.labelFinish.Size = new System.Drawing.Size(350, 24);
            this.labelFinish.TabIndex = 0;
            this.labelFinish.Text = "配置完成";
            // 
            // labelContent
            // 
            this.labelContent.Location = new System.Drawing.Point(20, 60);
            this.labelContent.Name = "labelContent";
            this.labelContent.Size = new System.Drawing.Size(350, 180);
            this.labelContent.TabIndex = 1;
            this.labelContent.Text = "已完成所有配置。请单击“完成”保存配置。";
            // 
            // UCWizzardFinish
            // 
            this.Controls.Add(this.labelContent);
            this.Controls.Add(this.labelFinish);
            this.Name = "UCWizzardFinish";
            this.Size = new System.Drawing.Size(389, 273);
            this.ResumeLayout(false);
        }

        private void ApplyUIText()
        {
            this.labelFinish.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCWizzardFinish_labelFinish_Text;
            this.labelContent.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCWizzardFinish_labelContent_Text;
        }

        #region IConfigurationControl 成员

        public string Title
        {
            get { return UFIDA_Retail_Configuration.RES_STR_INFO_0052; }
        }

        public string HelpText
        {
            get { return UFIDA_Retail_Configuration.RES_STR_INFO_0053; }
        }

        public void LoadConfiguration()
        {
        }

        public bool Configure()
        {
            // Always true, since this page has no input that could fail a check.
            return true;
        }

        public void Reset()
        {
        }

        #endregion
    }
}
