/*
 * Extends the base row control with a button beside the text box and a flag recording whether the
 * text was edited. LoadRow runs the base load, then clears the flag and calls SetPasswordChar on
 * the text box. Text changes after that set the flag again. A button click goes first to
 * MouseClickMe and then to the handlers attached through OnRowButtonMouseCLick.
 */
using System.Windows.Forms;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.ControlPanel {
    public partial class RowPasswordUserControl : RowBaseUserControl {

        private bool modified;
        private RowButtonMouseCLick rowButtonMouseCLick;

        public RowPasswordUserControl()
            : base() {
            InitializeComponent();
            this.UpdatePasswordButton.BackColor = EveryRowData.RowColor.BackGroundColor;

        }

        public void SetState(TextInputBoxState state)
        {
            RowName.SetState(state);
        }

        /// <summary>
        /// Drops leading and trailing whitespace, so "  ab " comes back as "ab".
        /// </summary>
        public override string GetText() {
            return base.GetText().Trim();
        }

        public override void LoadRow(RowTypeState state, LanguageType language) {
            base.LoadRow(state, language);
            this.UpdatePasswordButton.MouseClick += new MouseEventHandler(RowCheck_MouseClick);
            // This reset comes after base.LoadRow, so a text change raised while loading does not
            // leave the row marked modified.
            this.Modified = false;
            this.RowName.SetPasswordChar();
        }

        

        #region 控件事件

        private void RowCheck_MouseClick(object sender, MouseEventArgs e) {
            MouseClickMe(sender, e);
        }
        private void RowUpdatePasswordTextBox_MouseUp(object sender, MouseEventArgs e) {
            this.UpdatePasswordButton.Select();
        }

        #endregion

        #region 重写事件

        protected override void AddMouseClickMeEvent() {
            base.AddMouseClickMeEvent();
            UpdatePasswordButton.MouseClick += new MouseEventHandler(UpdatePasswordButton_MouseClick);
         }

        private void UpdatePasswordButton_MouseClick(object sender, MouseEventArgs e) {
            MouseClickMe(this.UpdatePasswordButton, e);
            // The delegate is called directly, so a handler must be attached through
            // OnRowButtonMouseCLick before the button is clicked; with none attached, this line
            // throws.
            this.rowButtonMouseCLick(this.UpdatePasswordButton, e);

        }

        protected override void RowName_TextChanged(object sender, System.EventArgs e) {
            base.RowName_TextChanged(sender, e);
            // The flag is cleared again only by LoadRow or by the Modified setter.
            this.Modified = true;
        }

        #endregion

        public void LoadLanguage()
        {
            UpdatePasswordButton.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FormNewLogin_btnChangePwd_Text;
        }

        public bool Modified {
            get { return modified; }
            set { modified = value; }
        }

        #region 重写方法

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData) {
            return base.ProcessCmdKey(ref msg, keyData);     
        }

        #endregion


        

        #region 自定义事件

        /// <summary>
        /// Wraps the private delegate as an event; its handlers run after MouseClickMe when the
        /// button is clicked.
        /// </summary>
        public event RowButtonMouseCLick OnRowButtonMouseCLick {
            add { this.rowButtonMouseCLick += value; }
            remove { this.rowButtonMouseCLick -= value; }
        }

        #endregion
    }
}
