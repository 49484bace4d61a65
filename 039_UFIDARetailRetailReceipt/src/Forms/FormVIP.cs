/*
 * Borderless form with three docked tabs (member info, consumption list and notes); the last two
 * hold their user controls, and the tab titles come from resource strings once the controls exist.
 */
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.RetailReceipt.Forms
{
    /// <summary>
    /// 停靠式开单窗口的 VIP 信息区：会员信息、消费列表、备注三页。
    /// </summary>
    public class FormVIP : Form
    {
        private TabControl tabVip;
        private TabPage tabVipInfo;
        private TabPage tabVipList;
        private TabPage tabVipNote;
        private UControlVIPConsumeList uctList;
        private UControlVIPConsumerNote uctNote;

        public FormVIP()
        {
            InitializeComponent();
            // Must follow InitializeComponent, because the tab pages it labels are created there
            // and would still be null before it.
            ApplyUIText();
        }

        private void ApplyUIText()
        {
            this.tabVipInfo.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormVIP_tabVipInfo_Text;
            this.tabVipList.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormVIP_tabVipList_Text;
            this.tabVipNote.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormVIP_tabVipNote_Text;
        }

        private void InitializeComponent()
        {
            this.tabVip = new TabControl();
            this.tabVipInfo = new TabPage();
            this.tabVipList = new TabPage();
            this.tabVipNote = new TabPage();
            this.uctList = new UControlVIPConsumeList();
            this.uctNote = new UControlVIPConsumerNote();
            this.tabVip.SuspendLayout();
            this.SuspendLayout();
            this.uctList.Dock = DockStyle.Fill;
            this.uctList.Name = "uctList";
            this.uctNote.Dock = DockStyle.Fill;
            this.uctNote.Name = "uctNote";
            this.tabVipInfo.Name = "tabVipInfo";
            this.tabVipList.Name = "tabVipList";
            this.tabVipList.Controls.Add(this.uctList);
            this.tabVipNote.Name = "tabVipNote";
            this.tabVipNote.Controls.Add(this.uctNote);
            this.tabVip.Controls.Add(this.tabVipInfo);
            this.tabVip.Controls.Add(this.tabVipList);
            this.tabVip.Controls.Add(this.tabVipNote);
            this.tabVip.Dock = DockStyle.Fill;
            this.tabVip.Name = "tabVip";
            this.ClientSize = new Size(400, 220);
            this.Controls.Add(this.tabVip);
            this.FormBorderStyle = FormBorderStyle.None;
            this.Name = "FormVIP";
            this.tabVip.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
