/*
 * Lists a member's notes in an editable grid with a delete check box on each row. InitGrid builds
 * the columns once from the XML template and loads the notes for VipID, and any cell edit marks
 * the list as changed and raises DisplayEvent. UpdateSQL turns the list into a script that removes
 * every stored note of the member and inserts the kept rows again. It returns an empty string when
 * nothing changed.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 会员备注列表：显示会员的备注（VipConsumerNote），可新增、修改、删除，
    /// 修改后由 UpdateSQL 给出保存语句，由所在窗体关闭时执行。
    /// </summary>
    public class UControlVIPConsumerNote : UserControl
    {
        /// <summary>
        /// Raised after each committed change to a cell outside the header, carrying the
        /// CellValueChanged arguments.
        /// </summary>
        public event CustomEventHandler DisplayEvent;

        private string vipID = string.Empty;
        /// <summary>
        /// Set by any cell change and cleared by SetData. While it is false, UpdateSQL returns an
        /// empty script.
        /// </summary>
        private bool isUpdate;
        public UControlDataGrid dgvRemarkList;

        public UControlVIPConsumerNote()
        {
            InitializeComponent();
        }

        /// <summary>
        /// 会员卡号
        /// </summary>
        public string VipID
        {
            get { return vipID; }
            set { vipID = value; }
        }

        /// <summary>
        /// 备注是否已修改
        /// </summary>
        public bool IsUpdate
        {
            get { return isUpdate; }
            set { isUpdate = value; }
        }

        /// <summary>
        /// 按模板 Root/VipConsumer/ConsumerNote/Column 初始化列
        /// </summary>
        public void InitGrid(XmlDocument doc)
        {
            // Columns are built only on the first call, so later calls just reload the data.
            if (dgvRemarkList.Columns.Count == 0)
            {
                AddColumns(doc);
            }
            // With no member code, the grid keeps its current rows and nothing is read.
            if (!string.IsNullOrEmpty(vipID))
            {
                DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text,
                    "select fdtmNoteDate,fchrNote from VipConsumerNote WITH(NOLOCK) where fchrVipCode=@code order by fdtmNoteDate",
                    new SqlParameter("@code", vipID));
                SetData(ds.Tables[0]);
            }
        }

        private void AddColumns(XmlDocument doc)
        {
            foreach (XmlNode item in doc.SelectNodes("/Root/VipConsumer/ConsumerNote/Column"))
            {
                XmlElement element = item as XmlElement;
                DataGridViewColumn column = new DataGridViewTextBoxColumn();
                string name = Tools.GetStringAttribute(element, "Name");
                column.HeaderText = Tools.GetStringAttribute(element, "Caption");
                column.DataPropertyName = name;
                column.Name = name;
                column.Width = Tools.GetIntAttribute(element, "Width");
                // A column is shown only when the template marks it for display and gives it a
                // positive width.
                column.Visible = Tools.GetBoolAttribute(element, "IsDisplay") && column.Width > 0;
                column.SortMode = DataGridViewColumnSortMode.NotSortable;
                // The note date is display-only and shown to the second. UpdateSQL writes it back
                // in the same yyyy-MM-dd HH:mm:ss form.
                if (name.Equals("fdtmNoteDate", StringComparison.OrdinalIgnoreCase))
                {
                    column.ReadOnly = true;
                    column.DefaultCellStyle.Format = "yyyy-MM-dd HH:mm:ss";
                }
                dgvRemarkList.Columns.Add(column);
            }
            // Ticking this column does not remove the row from the grid. It only leaves the row
            // out of UpdateSQL's script.
            DataGridViewCheckBoxColumn colDelete = new DataGridViewCheckBoxColumn();
            colDelete.Name = "colDelete";
            colDelete.HeaderText = "删除";
            colDelete.Width = 48;
            dgvRemarkList.Columns.Add(colDelete);
        }

        /// <summary>
        /// 显示会员的备注（fdtmNoteDate, fchrNote）
        /// </summary>
        public void SetData(DataTable table)
        {
            dgvRemarkList.Rows.Clear();
            foreach (DataRow row in table.Rows)
            {
                int index = dgvRemarkList.Rows.Add();
                foreach (DataColumn column in table.Columns)
                {
                    // Only result columns whose names match grid columns are copied, and the
                    // others are ignored.
                    if (dgvRemarkList.Columns.Contains(column.ColumnName))
                    {
                        dgvRemarkList.Rows[index].Cells[column.ColumnName].Value = row[column];
                    }
                }
            }
            // Filling cells raises CellValueChanged, which sets isUpdate. Clearing the flag
            // afterwards stops a freshly loaded list from counting as changed.
            isUpdate = false;
        }

        /// <summary>
        /// 保存备注的语句：删去会员原有备注，写入列表中未勾选删除的备注；未修改时为空串
        /// </summary>
        // The member windows (frmVIPConsumerInfo, FormVipInfo) take this as one SQL text and run it, so the
        // values go in as escaped literals and not as parameters.
        public string UpdateSQL
        {
            get
            {
                // Commits any edit still open in a cell, so text being typed is included and
                // counted as a change.
                dgvRemarkList.EndEdit();
                if (!isUpdate || string.IsNullOrEmpty(vipID))
                {
                    return string.Empty;
                }
                string code = vipID.Replace("'", "''");
                StringBuilder sql = new StringBuilder();
                // The notes are rewritten as a whole: every stored note is deleted first, then the
                // kept rows are inserted.
                sql.AppendFormat("DELETE FROM VipConsumerNote WHERE fchrVipCode='{0}';", code);
                foreach (DataGridViewRow row in dgvRemarkList.Rows)
                {
                    // The grid's blank new row and ticked rows are left out. A check box that was
                    // never touched is null and counts as unticked.
                    if (row.IsNewRow || Convert.ToBoolean(row.Cells["colDelete"].Value ?? false))
                    {
                        continue;
                    }
                    string note = dgvRemarkList.Columns.Contains("fchrNote") ? Convert.ToString(row.Cells["fchrNote"].Value) : string.Empty;
                    // Blank or whitespace-only notes are dropped too, so clearing a note's text
                    // deletes the note.
                    if (note.Trim().Length == 0)
                    {
                        continue;
                    }
                    object date = dgvRemarkList.Columns.Contains("fdtmNoteDate") ? row.Cells["fdtmNoteDate"].Value : null;
                    // A row typed in by the user has no date, so it gets the current time.
                    DateTime noteDate = (date == null || date == DBNull.Value) ? DateTime.Now : Convert.ToDateTime(date);
                    // Single quotes are doubled, so the note it's becomes N'it''s'.
                    sql.AppendFormat(" INSERT INTO VipConsumerNote(fchrVipCode,fdtmNoteDate,fchrNote) VALUES('{0}','{1}',N'{2}');",
                        code, noteDate.ToString("yyyy-MM-dd HH:mm:ss"), note.Replace("'", "''"));
                }
                return sql.ToString();
            }
        }

        private void dgvRemarkList_CellValueChanged(object sender, DataGridViewCellEventArgs e)
        {
            // A negative row index is the header row, and changes there do not mark the list.
            if (e.RowIndex < 0)
            {
                return;
            }
            isUpdate = true;
            if (DisplayEvent != null)
            {
                DisplayEvent(this, new gerenalEventAgrs(this.Name, "UControlVIPConsumerNote", "CellValueChanged", e));
            }
        }

        private void dgvRemarkList_CurrentCellDirtyStateChanged(object sender, EventArgs e)
        {
            // A check box change stays pending until the cell is left. Committing it at once
            // raises CellValueChanged on the click itself, so ticking delete marks the list
            // immediately.
            if (dgvRemarkList.IsCurrentCellDirty && dgvRemarkList.CurrentCell is DataGridViewCheckBoxCell)
            {
                dgvRemarkList.CommitEdit(DataGridViewDataErrorContexts.Commit);
            }
        }

        /// <summary>
        /// Users may add rows but not delete them with the keyboard, so rows are removed through
        /// the delete column.
        /// </summary>
        private void InitializeComponent()
        {
            this.dgvRemarkList = new UControlDataGrid();
            ((System.ComponentModel.ISupportInitialize)(this.dgvRemarkList)).BeginInit();
            this.SuspendLayout();
            this.dgvRemarkList.AllowUserToAddRows = true;
            this.dgvRemarkList.AllowUserToDeleteRows = false;
            this.dgvRemarkList.BackgroundColor = Color.White;
            this.dgvRemarkList.Dock = DockStyle.Fill;
            this.dgvRemarkList.Name = "dgvRemarkList";
            this.dgvRemarkList.RowHeadersWidth = 24;
            this.dgvRemarkList.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            this.dgvRemarkList.CellValueChanged += new DataGridViewCellEventHandler(this.dgvRemarkList_CellValueChanged);
            this.dgvRemarkList.CurrentCellDirtyStateChanged += new EventHandler(this.dgvRemarkList_CurrentCellDirtyStateChanged);
            this.Controls.Add(this.dgvRemarkList);
            this.Name = "UControlVIPConsumerNote";
            this.Size = new Size(363, 469);
            ((System.ComponentModel.ISupportInitialize)(this.dgvRemarkList)).EndInit();
            this.ResumeLayout(false);
        }
    }
}
