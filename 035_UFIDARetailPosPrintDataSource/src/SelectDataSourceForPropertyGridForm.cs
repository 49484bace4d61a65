/*
 * Lets the user add and delete the ReportDataSource entries of a ReportMainDataSource in a dialog,
 * with a list box showing them by Text and a PropertyGrid editing the selected one directly. Load
 * fills the list, creating an empty main data source when none was set, and the add and delete
 * buttons change the list box and DataSources together. Sources added in this session are kept so
 * Cancel can remove them, while OK closes with DialogResult.Yes.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using UFIDA.Retail.PosPrint.Utility;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.PosPrint.DataSource
{
    public partial class SelectDataSourceForPropertyGridForm : Form
    {
        private ReportMainDataSource mainDataSource;
        public ReportMainDataSource MainDataSource
        {
            set
            {
                mainDataSource = value;
            }
            get
            {
                return mainDataSource;
            }
        }
        /// <summary>
        /// Data sources added in this session; Cancel removes exactly these from MainDataSource.
        /// </summary>
        List<ReportDataSource> newDsList = new List<ReportDataSource>();
        public SelectDataSourceForPropertyGridForm()
        {
            InitializeComponent();
            ApplyUIText();
            //Form    
            this.Load += new EventHandler(SelectDataSourceForPropertyGridForm_Load);

            //Button    
            this.btnOk.Click += new EventHandler(btnOk_Click);
            this.btnCancel.Click += new EventHandler(btnCancel_Click);
            this.btnAddDataSource.Click += new EventHandler(btnAddDataSource_Click);
            this.btnDelDataSource.Click += new EventHandler(btnDelDataSource_Click);
            //PropertyGrid
            this.propertyGrid1.PropertyValueChanged += new PropertyValueChangedEventHandler(propertyGrid1_PropertyValueChanged);
            //选中DataSource
            this.lbDataSource.SelectedIndexChanged += new EventHandler(lbDataSource_SelectedIndexChanged);
        }

        /// <summary>
        /// Keeps the grid on whatever source is selected, or empty when nothing is selected.
        /// </summary>
        void lbDataSource_SelectedIndexChanged(object sender, EventArgs e)
        {
            ReportDataSource obj = this.lbDataSource.SelectedItem as ReportDataSource;
            this.propertyGrid1.SelectedObject = obj;
        }
        /// <summary>
        /// The grid has already written the value onto the selected source; this handler only warns
        /// when a name or text is left empty and changes nothing itself.
        /// </summary>
        void propertyGrid1_PropertyValueChanged(object s, PropertyValueChangedEventArgs e)
        {
            string label = e.ChangedItem.Label;
            switch (label)
            {
                case "名称":
                    if (e.ChangedItem.Value.ToString() == "")
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_PosPrint_DataSource.RES_STR_INFO_0003);
                    }
                    break;
                case "文本":
                    if (e.ChangedItem.Value.ToString() == "")
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_PosPrint_DataSource.RES_STR_INFO_0003);
                    }
                    break;
                default:
                    break;
            }
             
        }
        void btnDelDataSource_Click(object sender, EventArgs e)
        {
            // Removes the selected source from the list box and from DataSources, then falls back
            // to the first remaining entry.
            UFIDA.Retail.PosPrint.Interfaces.IReportDataSource obj = this.lbDataSource.SelectedItem as UFIDA.Retail.PosPrint.Interfaces.IReportDataSource;
            this.lbDataSource.Items.Remove(this.lbDataSource.SelectedItem);
            MainDataSource.DataSources.Remove(obj);
            if (this.lbDataSource.Items.Count > 0)
            {
                this.lbDataSource.SelectedIndex = 0;
            }
        }

        void btnAddDataSource_Click(object sender, EventArgs e)
        {
            ReportDataSource dataSource = new ReportDataSource();
            // The defaults are numbered from the list count: with one source listed, the new one
            // is "ReportDataSource2" with a caption ending in 2.
            dataSource.Name = "ReportDataSource" + (this.lbDataSource.Items.Count + 1).ToString();
            dataSource.Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_INFO_0006 + (this.lbDataSource.Items.Count + 1).ToString();
            this.lbDataSource.Items.Add(dataSource);
            // The grid shows the new source at once; selecting it below repeats the same
            // assignment through SelectedIndexChanged.
            this.propertyGrid1.SelectedObject = dataSource;
            MainDataSource.DataSources.Add(dataSource);
            if (this.lbDataSource.Items.Count > 0)
            {
                this.lbDataSource.SelectedIndex = this.lbDataSource.Items.Count - 1;
            }
            newDsList.Add(dataSource);
        }

        void btnCancel_Click(object sender, EventArgs e)
        {
            // Removes only the sources added in this session from MainDataSource.
            foreach (ReportDataSource ds in newDsList)
            {
                MainDataSource.DataSources.Remove(ds);
            }
            this.Close();
        }

        void btnOk_Click(object sender, EventArgs e)
        {
            // Callers check for Yes; the changes are already in MainDataSource when the form
            // closes.
            this.DialogResult = System.Windows.Forms.DialogResult.Yes;
            this.Close();
        }

        void SelectDataSourceForPropertyGridForm_Load(object sender, EventArgs e)
        {
            // An empty main data source is created when none was set, and the handlers use it from
            // then on.
            if (MainDataSource == null)
            {
                MainDataSource = new  ReportMainDataSource();
            }
            // Each entry must be a ReportDataSource, or the foreach cast throws.
            foreach (ReportDataSource op in MainDataSource.DataSources)
            {
                this.lbDataSource.Items.Add(op);
            }

            // Set after filling, so every entry is listed by its Text property.
            this.lbDataSource.DisplayMember = "Text";
            if (MainDataSource.DataSources.Count > 0)
            {
                this.lbDataSource.SelectedIndex = 0;
                this.propertyGrid1.SelectedObject = this.lbDataSource.Items[0];
            }
        }
        private void ApplyUIText()
        {
            this.btnOk.Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_CONTROL_SelectDataSourceForPropertyGridForm_btnOk_Text;
            this.btnCancel.Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_CONTROL_SelectDataSourceForPropertyGridForm_btnCancel_Text;
            this.btnAddDataSource.Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_CONTROL_SelectDataSourceForPropertyGridForm_btnAddDataSource_Text;
            this.label1.Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_CONTROL_SelectDataSourceForPropertyGridForm_label1_Text;
            this.btnDelDataSource.Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_CONTROL_SelectDataSourceForPropertyGridForm_btnDelDataSource_Text;
            this.Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_CONTROL_SelectDataSourceForPropertyGridForm_Text;
        }
    }
}
