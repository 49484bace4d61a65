/*
 * Builds a dialog from the Detail nodes of the parent voucher template and, on OK, copies every
 * non-empty entered value into the same-named columns of the detail rows shown in the parent grid.
 * Init must be called before the dialog is shown: it creates a child Init bound to this form, adds
 * the button panel, and keeps the parent Init so that btnOk_Click can reach the grid and the main
 * form. When SrcFromType is 0, OK edits the rows, marks the main form as changed and closes with
 * OK. Any other value only hands back the first RefControl through Tag.
 */
using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;

using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 批量修改：按单据模板中名为 detailNodeName 的 DetailControl 建立录入界面，
    /// 确定后把填了值的控件的值写入单据网格中选中的明细行（没有选中行时为全部明细行）。
    /// SrcFromType 不为 0 时只作选择（如选择货位）：确定后 Tag 为界面上的参照控件，由调用者处理。
    /// </summary>
    public class frmBatchModify : Form, IEditForm
    {
        private Init parentInit;
        private Init init;
        private ValueControls valueControls = new ValueControls();
        private Button btnOk;
        private Button btnCancel;

        public frmBatchModify()
        {
            this.ClientSize = new Size(480, 300);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmBatchModify";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
        }

        /// <summary>
        /// 0 批量修改明细；其它为选择（1 选中行设置货位，2 全部行设置货位）
        /// </summary>
        public int SrcFromType { get; set; }

        public ValueControls OwnValueControls
        {
            get { return valueControls; }
        }

        public bool HasChanged { get; set; }

        public void Init(Init clsInit, string templateID, string detailNodeName)
        {
            this.parentInit = clsInit;
            this.init = new Init(clsInit.MainForm, this, clsInit.dom);
            this.init.MainForm = clsInit.MainForm;
            this.init.sourceForm = this;
            // Each control gets half of the form width less 90 pixels. For example, a Width of 490
            // gives (490 - 90) / 2 = 200.
            this.init.ControlWidth = (this.Width - 90) / 2;
            this.init.BuildForm("Detail", detailNodeName);

            Panel buttons = new Panel();
            buttons.Dock = DockStyle.Bottom;
            buttons.Height = 40;
            this.btnOk = new Button();
            this.btnOk.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmBatchModify_btnOk_Text;
            this.btnOk.Size = new Size(75, 26);
            // With the 480-pixel client width, OK sits at x = 310 and Cancel at x = 392. That
            // leaves 7 pixels between the two 75-pixel buttons and 13 pixels at the right edge.
            this.btnOk.Location = new Point(this.ClientSize.Width - 170, 7);
            this.btnOk.Click += new EventHandler(btnOk_Click);
            this.btnCancel = new Button();
            this.btnCancel.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmBatchModify_btnCancel_Text;
            this.btnCancel.Size = new Size(75, 26);
            this.btnCancel.Location = new Point(this.ClientSize.Width - 88, 7);
            this.btnCancel.DialogResult = DialogResult.Cancel;
            buttons.Controls.Add(this.btnOk);
            buttons.Controls.Add(this.btnCancel);
            this.Controls.Add(buttons);
            // The form grows by the panel height, so the bottom-docked panel takes new space
            // instead of covering the area that BuildForm laid out.
            this.Height += buttons.Height;
            this.CancelButton = this.btnCancel;
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            if (this.SrcFromType != 0)
            {
                // Tag is null when the form holds no RefControl, so the caller must check it.
                this.Tag = FirstRefControl();
                this.DialogResult = DialogResult.OK;
                this.Close();
                return;
            }
            ExUltraGrid grid = this.parentInit.DGrid;
            DataSet ds = grid == null ? null : grid.DataSource as DataSet;
            // If there is no grid, no DataSet or no detail table, nothing is written and the
            // dialog closes with Cancel.
            if (ds == null || !ds.Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                this.DialogResult = DialogResult.Cancel;
                this.Close();
                return;
            }
            DataTable detail = ds.Tables[ApplicationConstraints.DetailTableName];
            bool anySelected = false;
            // This first pass only decides whether any row is selected. If none is, every
            // non-deleted row is edited.
            for (int i = 0; i < detail.Rows.Count; i++)
            {
                anySelected |= grid.IsSelected(i);
            }
            for (int i = 0; i < detail.Rows.Count; i++)
            {
                DataRow row = detail.Rows[i];
                // Index i is used both as the DataTable row position and as the grid list index.
                // Deleted rows are skipped because their fields cannot be written.
                if (row.RowState == DataRowState.Deleted || (anySelected && !grid.IsSelected(i)))
                {
                    continue;
                }
                valueControls.MoveFirst();
                while (valueControls.MoveNext())
                {
                    IValueControl control = valueControls.CurrentControl as IValueControl;
                    string name = valueControls.CurrentControl == null ? null : valueControls.CurrentControl.Name;
                    // An empty value means "leave unchanged". Only controls whose Name matches a
                    // detail column are written, so unrelated controls on the form are ignored.
                    if (control != null && control.ControlValue.Length > 0 && detail.Columns.Contains(name))
                    {
                        row[name] = control.ControlValue;
                    }
                }
                // The grid is notified once for each edited row, so its own modification handling
                // runs for that row.
                grid.OnDataGridModified(grid, new RowEventArgs(grid.Rows.GetRowWithListIndex(i)));
            }
            // The main form is flagged as changed only on this editing path, not in selection
            // mode.
            IEditForm main = this.parentInit.MainForm as IEditForm;
            if (main != null)
            {
                main.HasChanged = true;
            }
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        private RefControl FirstRefControl()
        {
            valueControls.MoveFirst();
            while (valueControls.MoveNext())
            {
                if (valueControls.CurrentControl is RefControl)
                {
                    return (RefControl)valueControls.CurrentControl;
                }
            }
            return null;
        }
    }
}
