/*
 * Lets the user add, delete and edit the columns of one ReportDataSourceTable in a dialog, with a
 * list box showing the columns by their Text and a PropertyGrid editing whichever one is selected.
 * The caller must set DataSourcetables before the form loads. Load fills the list from the table's
 * Columns, and the add and delete buttons change the list box and the table together so the two
 * stay in step. Columns added during the session are recorded so Cancel can take them back out of
 * the table, while OK closes with DialogResult.Yes.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using UFIDA.Retail.PosPrint.Utility;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.PosPrint.DataSource
{
    public partial class SelectDataSourceColumnForPropertyGridForm : Form
    {
        /// <summary>
        /// Table being edited; the list box holds the same column objects as its Columns, so grid
        /// edits land in the table as they are made.
        /// </summary>
        ReportDataSourceTable dataSourcetables;
        public ReportDataSourceTable DataSourcetables
        {
            get { return dataSourcetables; }
            set { dataSourcetables = value; }
        }
        /// <summary>
        /// Columns created by the add button in this session, kept so Cancel can remove them from
        /// the table again.
        /// </summary>
        List<ReportDataSourceColumn> newColumn = new List<ReportDataSourceColumn>();
        public SelectDataSourceColumnForPropertyGridForm()
        {
            InitializeComponent();
            // Runs after InitializeComponent because it replaces the designer's literal captions
            // on controls that must already exist.
            ApplyUIText();
            //Form    

            this.Load += new EventHandler(SelectDataSourceColumnForPropertyGridForm_Load);
            this.lbDataSourceColumn.SelectedIndexChanged += new EventHandler(lbDataSourceColumn_SelectedIndexChanged);
            //PropertyGrid
            this.propertyGrid1.PropertyValueChanged += new PropertyValueChangedEventHandler(propertyGrid1_PropertyValueChanged);
            //Button
            this.btnAddDataTableColumn.Click += new EventHandler(btnAddDataTableColumne_Click);
            this.btnDelDataTableColumn.Click += new EventHandler(btnDelDataTableColumn_Click);
            this.btnCancel.Click += new EventHandler(btnCancel_Click);
            this.btnOk.Click += new EventHandler(btnOk_Click);


        }

        void btnOk_Click(object sender, EventArgs e)
        {
            // Callers see Yes, not OK, when the user confirms; the table already holds the
            // changes.
            this.DialogResult = System.Windows.Forms.DialogResult.Yes;
            this.Close();
        }
        void btnCancel_Click(object sender, EventArgs e)
        {
            // Takes out only the columns tracked in newColumn.
            foreach (ReportDataSourceColumn column in newColumn)
            {
                DataSourcetables.Columns.Remove(column);
            }
            this.Close();
        }
        void btnDelDataTableColumn_Click(object sender, EventArgs e)
        {
            // Removes the selected column from both the list box and the table, then selects the
            // first remaining column so the grid shows it.
            ReportDataSourceColumn obj = this.lbDataSourceColumn.SelectedItem as ReportDataSourceColumn;
            this.lbDataSourceColumn.Items.Remove(this.lbDataSourceColumn.SelectedItem);
            DataSourcetables.Columns.Remove(obj);
            if (this.lbDataSourceColumn.Items.Count > 0)
            {
               this.lbDataSourceColumn.SelectedIndex = 0;
            }
        }

        void btnAddDataTableColumne_Click(object sender, EventArgs e)
        {
            ReportDataSourceColumn dataTableColumn = new ReportDataSourceColumn();
            // The default name and caption are numbered from the list count: with two columns
            // listed, the new column gets "ReportDataSourceColumn3" and a caption ending in 3.
            dataTableColumn.Name = "ReportDataSourceColumn" + (this.lbDataSourceColumn.Items.Count + 1).ToString();
            dataTableColumn.Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_INFO_0005 + (this.lbDataSourceColumn.Items.Count + 1).ToString();
            this.lbDataSourceColumn.Items.Add(dataTableColumn);
            DataSourcetables.Columns.Add(dataTableColumn);
            if (this.lbDataSourceColumn.Items.Count > 0)
            {
                // Selecting the new last item fires SelectedIndexChanged, which puts the new
                // column into the grid.
                this.lbDataSourceColumn.SelectedIndex = this.lbDataSourceColumn.Items.Count - 1;
            }
            newColumn.Add(dataTableColumn);
        }

        void propertyGrid1_PropertyValueChanged(object s, PropertyValueChangedEventArgs e)
        {
            // The changed value is copied onto the selected column, chosen by the label the grid
            // shows for the property.
            ReportDataSourceColumn dataTableColumn = this.lbDataSourceColumn.SelectedItem as ReportDataSourceColumn;
            string label = e.ChangedItem.Label;
            switch (label)
            {
                case "名称":
                    // An empty value only raises a warning and returns early, skipping the
                    // reselect at the end.
                    if (e.ChangedItem.Value.ToString() == "")
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_PosPrint_DataSource.RES_STR_INFO_0003);
                        return;
                    }
                    dataTableColumn.Name = e.ChangedItem.Value.ToString();
                    break;
                case "文本":

                    if (e.ChangedItem.Value.ToString() == "")
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_PosPrint_DataSource.RES_STR_INFO_0003);
                        return;
                    }
                    dataTableColumn.Text = e.ChangedItem.Value.ToString();
                    // Removing and re-adding the item makes the list box redraw it with the new
                    // Text; the item moves to the end of the list.
                    this.lbDataSourceColumn.Items.Remove(this.lbDataSourceColumn.SelectedItem);
                    this.lbDataSourceColumn.Items.Add(dataTableColumn);
                    break;
                case "映射字段名称":
                    if (e.ChangedItem.Value.ToString() == "")
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_PosPrint_DataSource.RES_STR_INFO_0003);
                        return;
                    }
                    dataTableColumn.MappingName = e.ChangedItem.Value.ToString();
                    break;
                default:
                    break;
            }
            // Removing the item cleared the selection, so the column is selected again and put
            // back into the grid.
            this.lbDataSourceColumn.SelectedItem = dataTableColumn;
            this.propertyGrid1.SelectedObject = dataTableColumn;
        }
        void lbDataSourceColumn_SelectedIndexChanged(object sender, EventArgs e)
        {
            ReportDataSourceColumn obj = this.lbDataSourceColumn.SelectedItem as ReportDataSourceColumn;
            this.propertyGrid1.SelectedObject = obj;
        }
        void SelectDataSourceColumnForPropertyGridForm_Load(object sender, EventArgs e)
        {
            List<UFIDA.Retail.PosPrint.Interfaces.IReportDataSourceColumn> op = DataSourcetables.Columns;
            // A null Columns list is treated as empty; each column must be a
            // ReportDataSourceColumn or the foreach cast throws.
            if (op == null)
            {
                op = new List<UFIDA.Retail.PosPrint.Interfaces.IReportDataSourceColumn>();
            }
            foreach (ReportDataSourceColumn v in op)
            {
                this.lbDataSourceColumn.Items.Add(v);
            }
            this.lbDataSourceColumn.DisplayMember = "Text";
            if (this.lbDataSourceColumn.Items.Count > 0)
            {
                this.lbDataSourceColumn.SelectedIndex = 0;
                this.propertyGrid1.SelectedObject = this.lbDataSourceColumn.Items[0];
            }
        }
        private void ApplyUIText()
        {
            this.btnOk.Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_CONTROL_SelectDataSourceColumnForPropertyGridForm_btnOk_Text;
            this.btnCancel.Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_CONTROL_SelectDataSourceColumnForPropertyGridForm_btnCancel_Text;
            this.btnDelDataTableColumn.Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_CONTROL_SelectDataSourceColumnForPropertyGridForm_btnDelDataTableColumn_Text;
            this.btnAddDataTableColumn.Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_CONTROL_SelectDataSourceColumnForPropertyGridForm_btnAddDataTableColumn_Text;
            this.label1.Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_CONTROL_SelectDataSourceColumnForPropertyGridForm_label1_Text;
            this.Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_CONTROL_SelectDataSourceColumnForPropertyGridForm_Text;
        }
    }
}
