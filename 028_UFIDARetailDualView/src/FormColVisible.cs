/*
 * Dialog that toggles the retail grid as a whole and each of its columns. The caller must assign
 * DataGrid and VideoConfig before showing it. Load adds one list entry per column, checked by its
 * current Visible value. OK writes every check back to its column and to the config's
 * ColumnVisible table. Cancel leaves both untouched.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.DualView
{
    /// <summary>
    /// 零售信息表格的列设置：是否显示表格，以及每一列是否可见。确定后写入表格和配置。
    /// </summary>
    public class FormColVisible : Form
    {
        private CheckBox chkGridVisible;
        private CheckedListBox lstColumns;
        private Button btnOk;
        private Button btnCancel;
        private DataGridView dataGrid;
        private UCVideoConfig videoConfig;

        public FormColVisible()
        {
            InitializeComponent();
        }

        public DataGridView DataGrid
        {
            get { return dataGrid; }
            set { dataGrid = value; }
        }

        public UCVideoConfig VideoConfig
        {
            get { return videoConfig; }
            set { videoConfig = value; }
        }

        private void FormColVisible_Load(object sender, EventArgs e)
        {
            chkGridVisible.Checked = videoConfig.GridVisible;
            foreach (DataGridViewColumn column in dataGrid.Columns)
            {
                lstColumns.Items.Add(new ColumnItem(column), column.Visible);
            }
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            videoConfig.GridVisible = chkGridVisible.Checked;
            // A config with no column settings yet has a null table, so the table is created on
            // the first OK.
            if (videoConfig.ColumnVisible == null)
            {
                videoConfig.ColumnVisible = new Hashtable();
            }
            for (int i = 0; i < lstColumns.Items.Count; i++)
            {
                DataGridViewColumn column = ((ColumnItem)lstColumns.Items[i]).Column;
                column.Visible = lstColumns.GetItemChecked(i);
                // The table is keyed by column Name rather than header text, so saving the same
                // column again overwrites its entry instead of adding another.
                videoConfig.ColumnVisible[column.Name] = column.Visible;
            }
            DialogResult = DialogResult.OK;
        }

        /// <summary>
        /// Lets the list show a column's header text while keeping the column object itself for the
        /// OK handler.
        /// </summary>
        private class ColumnItem
        {
            public readonly DataGridViewColumn Column;

            public ColumnItem(DataGridViewColumn column)
            {
                Column = column;
            }

            public override string ToString()
            {
                return Column.HeaderText;
            }
        }

        private void InitializeComponent()
        {
            this.chkGridVisible = new CheckBox();
            this.lstColumns = new CheckedListBox();
            this.btnOk = new Button();
            this.btnCancel = new Button();
            this.SuspendLayout();
            // 
            // chkGridVisible
            // 
            this.chkGridVisible.AutoSize = true;
            this.chkGridVisible.Location = new Point(10, 10);
            this.chkGridVisible.Name = "chkGridVisible";
            this.chkGridVisible.TabIndex = 0;
            this.chkGridVisible.Text = "显示零售信息";
            // 
            // lstColumns
            // 
            this.lstColumns.CheckOnClick = true;
            this.lstColumns.Location = new Point(10, 36);
            this.lstColumns.Name = "lstColumns";
            this.lstColumns.Size = new Size(220, 180);
            this.lstColumns.TabIndex = 1;
            // 
            // btnOk
            // 
            this.btnOk.Location = new Point(64, 226);
            this.btnOk.Name = "btnOk";
            this.btnOk.Size = new Size(80, 28);
            this.btnOk.TabIndex = 2;
            this.btnOk.Text = "确定(&O)";
            this.btnOk.Click += new EventHandler(this.btnOk_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Location = new Point(150, 226);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new Size(80, 28);
            this.btnCancel.TabIndex = 3;
            this.btnCancel.Text = "取消(&C)";
            // 
            // FormColVisible
            // 
            this.AcceptButton = this.btnOk;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(240, 262);
            this.Controls.Add(this.chkGridVisible);
            this.Controls.Add(this.lstColumns);
            this.Controls.Add(this.btnOk);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormColVisible";
            this.ShowInTaskbar = false;
            this.Text = "设置列可见";
            this.Load += new EventHandler(this.FormColVisible_Load);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
