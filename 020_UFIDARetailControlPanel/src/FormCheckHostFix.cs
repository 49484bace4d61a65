/*
 * Shows a fixed-size dialog that reports the user's choice only through DialogResult: each button
 * closes it with its own result, Enter presses the first and Escape the third, and the caller acts
 * on the value returned.
 */
namespace UFIDA.Retail.ControlPanel
{
    using System.Windows.Forms;

    /// <summary>
    /// Asked at the start when the last security patch did not finish (its log ends with START):
    /// the first button (Yes) applies the patch to the database again, the second (Retry) fetches
    /// the patches again, the third (Cancel) ends the program.
    /// </summary>
    public class FormCheckHostFix : Form
    {
        private Label label1;
        private Button btn1;
        private Button btn2;
        private Button btn3;

        public FormCheckHostFix()
        {
            InitializeComponent();
            // Must follow InitializeComponent, which creates the controls; it replaces the literal
            // designer texts with resource strings.
            ApplyUIText();
        }

        private void InitializeComponent()
        {
            this.label1 = new System.Windows.Forms.Label();
            this.btn1 = new System.Windows.Forms.Button();
            this.btn2 = new System.Windows.Forms.Button();
            this.btn3 = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(12, 12);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(396, 80);
            this.label1.Text = "上一次安装安全补丁没有完成。";
            // 
            // btn1
            // 
            this.btn1.DialogResult = System.Windows.Forms.DialogResult.Yes;
            this.btn1.Location = new System.Drawing.Point(12, 100);
            this.btn1.Name = "btn1";
            this.btn1.Size = new System.Drawing.Size(128, 24);
            this.btn1.TabIndex = 0;
            this.btn1.Text = "确定(&O)";
            // 
            // btn2
            // 
            this.btn2.DialogResult = System.Windows.Forms.DialogResult.Retry;
            this.btn2.Location = new System.Drawing.Point(146, 100);
            this.btn2.Name = "btn2";
            this.btn2.Size = new System.Drawing.Size(128, 24);
            this.btn2.TabIndex = 1;
            this.btn2.Text = "重试(&R)";
            // 
            // btn3
            // 
            this.btn3.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btn3.Location = new System.Drawing.Point(280, 100);
            this.btn3.Name = "btn3";
            this.btn3.Size = new System.Drawing.Size(128, 24);
            this.btn3.TabIndex = 2;
            this.btn3.Text = "退出(&X)";
            // 
            // FormCheckHostFix
            // 
            this.AcceptButton = this.btn1;
            this.CancelButton = this.btn3;
            this.ClientSize = new System.Drawing.Size(420, 136);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.btn1);
            this.Controls.Add(this.btn2);
            this.Controls.Add(this.btn3);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormCheckHostFix";
            this.Text = "检查系统文件";
            this.ResumeLayout(false);
        }

        private void ApplyUIText()
        {
            this.label1.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FormCheckHostFix_label1_Text;
            this.btn1.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FormCheckHostFix_btn1_Text;
            this.btn2.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FormCheckHostFix_btn2_Text;
            this.btn3.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FormCheckHostFix_btn3_Text;
            this.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FormCheckHostFix_Text;
        }
    }
}
