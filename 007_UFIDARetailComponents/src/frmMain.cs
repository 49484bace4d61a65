using System.Windows.Forms;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 单据主窗体：按 DataPath\xml\Receipt\模板.xml 建立的单据录入窗体（FrmVoucher）。
    /// 模板的窗体事件在 /Data/Events/frmMain 下，控件事件按 MainControl 查找。
    /// </summary>
    public class frmMain : FrmVoucher
    {
        public frmMain(Form parentForm, string templateID)
            : base(parentForm, templateID)
        {
        }

        /// <summary>
        /// 单据引擎
        /// </summary>
        public Init init
        {
            get { return this.Init; }
        }

        /// <summary>
        /// 单据模板号
        /// </summary>
        public string GetTemplateID
        {
            get { return this.sTemplateID; }
        }
    }
}
