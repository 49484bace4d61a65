/*
 * Turns a base row control into a drop-down row whose button picture raises OnDropDown on a mouse
 * click. When the name box is read-only, clicks on the child controls and on the row itself raise
 * OnDropDown too. LoadRow must run after construction, since it wires these click handlers and
 * creates an empty DataSources list. Navigation keys are caught and passed on through
 * OnRowNameTextBoxKeyDown instead of reaching the child controls.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

namespace UFIDA.Retail.ControlPanel
{
    public partial class RowDropDownUserControl : RowBaseUserControl
    {
        private List<object> dataSources;
        public List<object> DataSources
        {
            get { return dataSources; }
            set { dataSources = value; }
        }
        public override void LoadRow(RowTypeState state, LanguageType language)
        {
            base.LoadRow(state, language);
            this.RowName.SetFocus();
            if (this.RowName.ReadOnly )
            {
                 AddDropDownEvent();
            }
            RowButton.MouseClick+=new MouseEventHandler (Control_MouseClick);
            // This replaces any list assigned before, so DataSources must be set after LoadRow.
            DataSources = new List<object>();
        }
        public RowDropDownUserControl()
        {
            InitializeComponent();
            // The button background is taken from the shared row colour settings.
            RowButton.BackColor = EveryRowData.RowColor.BackGroundColor;
        }

        private void AddDropDownEvent()
        {
            foreach (Control control in this.GetControls())
            {
                // The type must match exactly. A TextInputBox gets its handlers on its inner label
                // and text box rather than on itself, so clicks on those parts are caught. A
                // subclass of TextInputBox falls to the else branch.
                if (control.GetType().Equals(typeof(UFIDA.Retail.ControlPanel.TextInputBox)))
                {
                    TextInputBox tib = (TextInputBox)control;
                    tib.RowNameLabel.MouseClick += new MouseEventHandler(Control_MouseClick);
                    tib.RowNameTextBox.MouseClick += new MouseEventHandler(Control_MouseClick);
                }
                else
                {
                    control.MouseClick += new MouseEventHandler(Control_MouseClick);
                }
            }
            this.MouseClick += new MouseEventHandler(Control_MouseClick);
        }
        private void Control_MouseClick(object sender, MouseEventArgs e)
        {
            if (OnDropDown != null)
            {
               OnDropDown(this,"下拉事件");
            }
        }
        protected override void AddMouseClickMeEvent()
        {
            base.AddMouseClickMeEvent();
            AddMouseClickMeInAControlEvent(RowButton);
        }
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {

            // Shift+Tab and Alt+Down are matched by the enum's combined-flag text, for example
            // "Tab, Shift". Returning true stops the key from reaching the focused child control.
            if (keyData.Equals(Keys.Tab)
                || keyData.Equals(Keys.Return)
                || keyData.ToString().Equals(Keys.Tab.ToString() + ", " + Keys.Shift.ToString())
                || keyData.Equals(Keys.Up)
                || keyData.Equals(Keys.Down)
                || keyData.ToString().Equals(Keys.Down.ToString() + ", " + Keys.Alt.ToString())
                || keyData.Equals(Keys.Escape)
                )
            {
                if (OnRowNameTextBoxKeyDown != null)
                {
                    OnRowNameTextBoxKeyDown(keyData);
                }
                return true;

            }

            return base.ProcessCmdKey(ref msg,keyData);
        }

       public event ComboBoxDropDown OnDropDown ;

        public event RowNameTextBoxKeyDown OnRowNameTextBoxKeyDown;
    }


}
