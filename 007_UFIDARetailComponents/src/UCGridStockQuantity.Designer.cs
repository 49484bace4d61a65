using System.Collections;
using System.Windows.Forms;
using System.Drawing;

namespace UFIDA.Retail.Components
{
	/// <summary>
	/// Summary description for UCGridStockQuantity.
	/// </summary>
    public class UCGridStockQuantity: DataGridView
	{
        private System.ComponentModel.IContainer components;
        ArrayList objYListData = new ArrayList();
        ArrayList objRowData = new ArrayList();
        public UCGridStockQuantity()
		{
			// Required for Windows Form Designer support
            InitializeComponent();
		}

        protected override void OnRowPostPaint(DataGridViewRowPostPaintEventArgs e)
        {
            base.OnRowPostPaint(e);
            Color rowHeaderForeColor = (e.State & DataGridViewElementStates.Selected) == DataGridViewElementStates.Selected
                ? this.RowHeadersDefaultCellStyle.SelectionForeColor
                : this.RowHeadersDefaultCellStyle.ForeColor;
            SolidBrush brush = new SolidBrush(rowHeaderForeColor);
            if (this.objYListData.Count > 0)
            {
                e.Graphics.DrawString(this.objYListData[e.RowIndex].ToString(), e.InheritedRowStyle.Font,
                    brush, e.RowBounds.Location.X + 16, e.RowBounds.Location.Y + 4);
            }
            else
            {
                e.Graphics.DrawString((e.RowIndex + 1).ToString(), e.InheritedRowStyle.Font,brush, e.RowBounds.Location.X + 16, e.RowBounds.Location.Y + 4);
            }
        }

        public ArrayList YListData
        {
            get { return objYListData; }
            set { objYListData = value; }
        }

        public ArrayList XListData
        {
            get { return objRowData; }
            set { objRowData = value; }
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
            {
                global::System.Windows.Forms.SendKeys.Send((e.Shift ? "+" : "") + "{Tab}");
            }
            else
            {
                base.OnKeyDown(e);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.Windows.Forms.DataGridViewCellStyle alternatingRowStyle = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle columnHeaderStyle = new System.Windows.Forms.DataGridViewCellStyle();
            ((System.ComponentModel.ISupportInitialize)(this)).BeginInit();
            this.SuspendLayout();
            this.AllowUserToOrderColumns = true;
            this.AllowUserToResizeRows = false;
            alternatingRowStyle.BackColor = System.Drawing.Color.WhiteSmoke;
            this.AlternatingRowsDefaultCellStyle = alternatingRowStyle;
            this.BackgroundColor = System.Drawing.Color.White;
            columnHeaderStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            columnHeaderStyle.BackColor = System.Drawing.SystemColors.Control;
            columnHeaderStyle.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Bold);
            columnHeaderStyle.ForeColor = System.Drawing.SystemColors.WindowText;
            columnHeaderStyle.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            columnHeaderStyle.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            columnHeaderStyle.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.ColumnHeadersDefaultCellStyle = columnHeaderStyle;
            this.ColumnHeadersHeight = 23;
            this.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
            this.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
            this.MultiSelect = false;
            this.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.RowTemplate.Height = 23;
            this.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            ((System.ComponentModel.ISupportInitialize)(this)).EndInit();
            this.ResumeLayout(false);
        }
	}
}
