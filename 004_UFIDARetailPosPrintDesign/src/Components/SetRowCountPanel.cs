/*
 * Last page of a wizard-style dialog: the panel sits directly on a Form, collects a title and a
 * row count, and either goes back to the previous page or closes the form with OK. Going back
 * builds a fresh AddSectionCondition, fills it with the template document, combo index, radio
 * buttons, title and row count held here, and makes it the form's content. Finishing copies the
 * text boxes into Title and RowCount, which the caller can read once the form returns OK.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.PosPrint.Common;

namespace UFIDA.Retail.PosPrint.Design.Components
{
    public partial class SetRowCountPanel : UserControl
    {
        #region define  param property
        /// <summary>
        /// Radio buttons from the previous page, kept so the back button can restore their checked
        /// state on the rebuilt page.
        /// </summary>
        private List<RadioButton> radioButtonList = new List<RadioButton>();
        public List<RadioButton> RadioButtonList
        {
            get { return radioButtonList; }
            set { radioButtonList = value; }
        }

        /// <summary>
        /// Combo box selection of the previous page, handed back through SetSelectIndexForComboBox
        /// when going back.
        /// </summary>
        private int index;
        public int Index
        {
            get { return index; }
            set { index = value; }
        }
        /// <summary>
        /// Written only by the finish button; an empty row-count box leaves the earlier value in
        /// place.
        /// </summary>
        private int rowCount;
        public int RowCount
        {
            get { return rowCount; }
            set { rowCount = value; }
        }
        private string dataSourctName;
        public string DataSourctName
        {
            get { return dataSourctName; }
            set { dataSourctName = value; }
        }
        private string title;
        public string Title
        {
            get { return title; }
            set { title = value; }
        }

        private TemplateDocument templateDocument;
        public TemplateDocument TemplateDocument
        {
            get
            {
                return templateDocument;
            }
            set
            {
                templateDocument = value;
            }
        }
        #endregion

        public SetRowCountPanel()
        {
            InitializeComponent();
            // Must run after InitializeComponent, which creates the controls; it overwrites the
            // designer texts, including the default row count, with resource strings.
            ApplyUIText();
        }

        /// <summary>
        /// Cancels every keystroke that is not a Unicode numeric character, so typed input reaching
        /// the row-count box is digits only.
        /// </summary>
        private void txtRowCount_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!char.IsNumber(e.KeyChar))
            {
                e.Handled = true;
            }
        }

        private void btnPre_Click(object sender, EventArgs e)
        {
            // The panel expects its parent to be the dialog Form itself.
            Form s = this.Parent as Form;
            s.Text = UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0017;
            foreach (Control c in s.Controls)
            {
                this.Parent.Controls.Remove(c);
            }
            // A new previous page is built instead of reused, so all of its state comes from the
            // values stored on this panel.
            AddSectionCondition addSectionCondition = new AddSectionCondition();
            addSectionCondition.TemplateDocument = this.TemplateDocument;
            s.Size = new Size(311, 417);

            addSectionCondition.Dock = DockStyle.Fill;
            addSectionCondition.BindDataSource();
            addSectionCondition.SetSelectIndexForComboBox(Index);
            addSectionCondition.SetCheckRadionButton(this.RadioButtonList);
            addSectionCondition.Title = this.txtTitle.Text;
            // An empty box skips the assignment, leaving the page's own RowCount as it was.
            if (this.txtRowCount.Text != "")
            {
                addSectionCondition.RowCount = Convert.ToInt32(this.txtRowCount.Text);
            }
            s.Controls.Add(addSectionCondition);
        }

        private void btnFinish_Click(object sender, EventArgs e)
        {
            Form s = this.Parent as Form;
            if (this.txtRowCount.Text != "")
            {
                RowCount = Convert.ToInt32(this.txtRowCount.Text);
            }
            Title = this.txtTitle.Text;
            // Setting DialogResult before Close lets the code that showed the form see OK and then
            // read RowCount and Title.
            s.DialogResult = DialogResult.OK;
            s.Close();
        }

        /// <summary>
        /// 设置行数。用于重新显示
        /// </summary>
        /// <param name="rowCount"></param>
        public void SetRowCount(int rowCount)
        {

            this.txtRowCount.Text = rowCount.ToString();
        }

        /// <summary>
        /// 设置打印的标题。用于重新显示
        /// </summary>
        /// <param name="title"></param>
        public void SetTitle(string title)
        {
            this.txtTitle.Text = title;
        }

        #region multilanguage
        private void ApplyUIText()
        {
            label1.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_SetRowCountPanel_label1_Text;
            btnFinish.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_SetRowCountPanel_btnFinish_Text;
            btnPre.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_SetRowCountPanel_btnPre_Text;
            txtRowCount.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_SetRowCountPanel_txtRowCount_Text;
            label2.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_SetRowCountPanel_label2_Text;
            txtTitle.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_SetRowCountPanel_txtTitle_Text;
        }
        #endregion
    }
}
