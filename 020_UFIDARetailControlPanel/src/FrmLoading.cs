/*
 * A small fixed, centered box with no control box or taskbar entry, holding one bold label that
 * fills it.
 */
namespace UFIDA.Retail.ControlPanel
{
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// The box shown while the program loads its settings and checks the database.
    /// </summary>
    public class FrmLoading : Form
    {
        private Label label1;

        public FrmLoading()
        {
            InitializeComponent();
            // Must follow InitializeComponent, because it overwrites the designer texts with
            // resource strings.
            ApplyUIText();
        }

        private void InitializeComponent()
        {
            this.label1 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.label1.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label1.Name = "label1";
            this.label1.Text = "加载中…";
            this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // FrmLoading
            // 
            this.ClientSize = new System.Drawing.Size(320, 80);
            this.ControlBox = false;
            this.Controls.Add(this.label1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Name = "FrmLoading";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "启动中";
            this.ResumeLayout(false);
        }

        private void ApplyUIText()
        {
            this.label1.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FrmLoading_label1_Text;
            this.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FrmLoading_Text;
        }
    }
}
