/*
 * Shows the rows of the first table in the supplied DataSet and returns the position of the chosen
 * row in iSelectedIndex. Only the fchrStoreName column is shown. OK and a double-click on a data
 * row both go through btnOK_Click, which closes with DialogResult.OK only when the grid has a
 * current row.
 */
using System;
using System.Data;
using System.Windows.Forms;

namespace UFIDA.Retail.Configuration
{
    /// <summary>
    /// 选择注册门店：账套操作员可以注册的门店不止一个时，从列表中选一个（第一张表的行，
    /// 列 fchrStoreName 显示门店名称）。
    /// </summary>
    public class FormSelectStore : Form
    {
        private DataGridView gridStores;
        private Button btnOK;
        private Button btnCancel;
        private DataSet stores;

        /// <summary>选中的行号，确定后有效。</summary>
        public int iSelectedIndex = 0;

        public FormSelectStore(ref DataSet ds)
        {
            InitializeComponent();
            ApplyUIText();
            this.stores = ds;
            // Without this, every column of the table would be added; only the designer's
            // fchrStoreName column is wanted.
            this.gridStores.AutoGenerateColumns = false;
            // The DataSet must hold at least one table, or this line throws.
            this.gridStores.DataSource = ds.Tables[0];
        }

        private void InitializeComponent()
        {
            this.gridStores = new System.Windows.Forms.DataGridView();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            DataGridViewTextBoxColumn columnStoreName = new DataGridViewTextBoxColumn();
            ((System.ComponentModel.ISupportInitialize)(this.gridStores)).BeginInit();
            this.SuspendLayout();
            // 
            // columnStoreName
            // 
            columnStoreName.DataPropertyName = "fchrStoreName";
            columnStoreName.HeaderText = "门店";
            columnStoreName.Name = "fchrStoreName";
            columnStoreName.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
            // 
            // gridStores
            // 
            this.gridStores.AllowUserToAddRows = false;
            this.gridStores.AllowUserToDeleteRows = false;
            this.gridStores.Columns.Add(columnStoreName);
            this.gridStores.Location = new System.Drawing.Point(12, 12);
            this.gridStores.MultiSelect = false;
            this.gridStores.Name = "gridStores";
            this.gridStores.ReadOnly = true;
            this.gridStores.RowHeadersVisible = false;
            this.gridStores.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.gridStores.Size = new System.Drawing.Size(300, 200);
            this.gridStores.TabIndex = 0;
            this.gridStores.CellDoubleClick += new DataGridViewCellEventHandler(this.gridStores_CellDoubleClick);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(156, 222);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 24);
            this.btnOK.TabIndex = 1;
            this.btnOK.Text = "确定(&O)";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(237, 222);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 24);
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Text = "取消(&C)";
            // 
            // FormSelectStore
            // 
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(324, 258);
            this.Controls.Add(this.gridStores);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormSelectStore";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "选择注册门店";
            ((System.ComponentModel.ISupportInitialize)(this.gridStores)).EndInit();
            this.ResumeLayout(false);
        }

        private void ApplyUIText()
        {
            this.gridStores.Columns[0].HeaderText = UFIDA_Retail_Configuration.RES_STR_CONTROL_FormSelectStore_fchrStoreName_HeaderText;
            this.btnOK.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_FormOnlyCode_btnOK_Text;
            this.btnCancel.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_FormOnlyCode_btnCancel_Text;
            this.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_FormSelectStore_Text;
        }

        private void gridStores_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            // Double-clicking a column header gives RowIndex -1, which must not count as a choice.
            if (e.RowIndex >= 0)
            {
                btnOK_Click(sender, e);
            }
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // With an empty table there is no current row, so OK does nothing and the dialog stays
            // open.
            if (this.gridStores.CurrentRow == null)
            {
                return;
            }
            // This is the index of the row in the grid, which the caller uses to pick the matching
            // row.
            this.iSelectedIndex = this.gridStores.CurrentRow.Index;
            this.DialogResult = DialogResult.OK;
            this.Close();
        }
    }
}
