/*
 * Provides a modal dialog for adding amounts to, or editing amounts of, competing-brand rows in
 * the detail table behind the grid "DataGrid383" on another form. AddDetail and UpdateDetail
 * locate that grid through the ExternalMethodCallArgs, store the args in the dialog's Tag, and
 * show the dialog. The handlers read the detail table again through that Tag. In add mode, a pick
 * in the reference control queries RivalBrand and appends rows; when several brands are picked,
 * Finish walks them one at a time through the DsTemple queue and tempindex. In edit mode, Finish
 * writes the amount to the current row, and Previous/Next move between rows. An empty placeholder
 * row at the end of the table is added and removed around these steps by AddNoneRow and
 * ClearNoneRow.
 */
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;
using Infragistics.Win.UltraWinGrid;
using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.InputData
{
	/// <summary>
	/// Instances play two roles: the one on which AddDetail or UpdateDetail is invoked only builds
	/// and shows a second instance, and that second instance is the dialog the user works in.
	/// </summary>
	public class FrmBrandUpdata : System.Windows.Forms.Form
	{
        #region Windows Form Designer generated code
        /// <summary> 
        /// 必需的设计器变量
        /// </summary>
        private System.ComponentModel.IContainer components;
        private UFIDA.Retail.Components.RefControl txt_BrandName;
        private UFIDA.Retail.Components.ExTextBox txt_Brandcode;
        private UFIDA.Retail.Components.ExNumbericText tex_flotMoney;
        private System.Windows.Forms.Button btnQuit;
        private System.Windows.Forms.Button btnFinish;
        private System.Windows.Forms.Button btnNext;
        private System.Windows.Forms.Button btnPri;
        private System.Windows.Forms.Label lblLine;


        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }


        /// <summary>
        /// 设计器支持所需的方法 - 不要使用代码编辑器修改
        /// 此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmBrandUpdata));
            this.txt_BrandName = new UFIDA.Retail.Components.RefControl();
            this.txt_Brandcode = new UFIDA.Retail.Components.ExTextBox();
            this.tex_flotMoney = new UFIDA.Retail.Components.ExNumbericText();
            this.btnQuit = new System.Windows.Forms.Button();
            this.btnFinish = new System.Windows.Forms.Button();
            this.btnNext = new System.Windows.Forms.Button();
            this.btnPri = new System.Windows.Forms.Button();
            this.lblLine = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // txt_BrandName
            // 
            this.txt_BrandName.AllowExclude = false;
            this.txt_BrandName.AllowNull = false;
            this.txt_BrandName.AutoCaptionWidth = false;
            this.txt_BrandName.AutoTrim = true;
            this.txt_BrandName.BackText = "";
            this.txt_BrandName.Caption = "竞争品牌名称:";
            this.txt_BrandName.ColSpan = 1;
            this.txt_BrandName.ControlValue = "";
            this.txt_BrandName.CustomDataGridDoubleClick = false;
            this.txt_BrandName.CustomSQL = null;
            this.txt_BrandName.EnableControl = "True";
            this.txt_BrandName.FillControlOnTextLeave = true;
            this.txt_BrandName.FocusOnFilter = false;
            this.txt_BrandName.Format = null;
            this.txt_BrandName.FormatType = null;
            this.txt_BrandName.IgnoreTextChange = false;
            this.txt_BrandName.InincludedSQL = "";
            this.txt_BrandName.IsExclude = false;
            this.txt_BrandName.IsGetNameByID = false;
            this.txt_BrandName.LMark = "";
            this.txt_BrandName.Location = new System.Drawing.Point(13, 10);
            this.txt_BrandName.MaxSelectCount = 2147483647;
            this.txt_BrandName.MultiSelect = 0;
            this.txt_BrandName.Name = "txt_BrandName";
            this.txt_BrandName.Operator = "";
            this.txt_BrandName.PageNumber = null;
            this.txt_BrandName.ParentCondition = "";
            this.txt_BrandName.QueryValue = "{##}{##}";
            this.txt_BrandName.RefID = "";
            this.txt_BrandName.RefName = "";
            this.txt_BrandName.RefNo = "";
            this.txt_BrandName.RMark = "";
            this.txt_BrandName.SelectedDataSet = null;
            this.txt_BrandName.SelectedPanelHeight = 100;
            this.txt_BrandName.SelectedPanelVisible = false;
            this.txt_BrandName.SelectForm = null;
            this.txt_BrandName.SelectFormHeight = 480;
            this.txt_BrandName.SelectFormWidth = 640;
            this.txt_BrandName.Size = new System.Drawing.Size(240, 21);
            this.txt_BrandName.TabIndex = 0;
            this.txt_BrandName.TempalteID = "";
            this.txt_BrandName.TextMaxLen = "256";
            this.txt_BrandName.ToolTips = "竞争品牌名称:";
            this.txt_BrandName.UseTextValue = false;
            this.txt_BrandName.FillControl += new UFIDA.Retail.Components.CustomEventHandler(this.txt_BrandName_FillControl);
            // 
            // txt_Brandcode
            // 
            this.txt_Brandcode.AllowChars = "";
            this.txt_Brandcode.AllowSpace = false;
            this.txt_Brandcode.AutoCaptionWidth = true;
            this.txt_Brandcode.AutoTitleWidth = "True";
            this.txt_Brandcode.BackText = null;
            this.txt_Brandcode.Caption = "竞争品牌编码:";
            this.txt_Brandcode.ColSpan = 1;
            this.txt_Brandcode.DenyChars = null;
            this.txt_Brandcode.EnableControl = "False";
            this.txt_Brandcode.ForeColor = System.Drawing.SystemColors.ControlText;
            this.txt_Brandcode.Location = new System.Drawing.Point(265, 10);
            this.txt_Brandcode.Name = "txt_Brandcode";
            this.txt_Brandcode.PasswordChar = "\0";
            this.txt_Brandcode.QueryValue = "";
            this.txt_Brandcode.Size = new System.Drawing.Size(240, 21);
            this.txt_Brandcode.TabIndex = 40;
            this.txt_Brandcode.TabStop = false;
            this.txt_Brandcode.TextDataType = "text";
            this.txt_Brandcode.TextImeMode = "Disable";
            this.txt_Brandcode.TextMaxLen = "50";
            this.txt_Brandcode.ToolTips = "竞争品牌编码";
            this.txt_Brandcode.Validation = false;
            // 
            // tex_flotMoney
            // 
            this.tex_flotMoney.AllowNull = false;
            this.tex_flotMoney.AutoCaptionWidth = true;
            this.tex_flotMoney.Caption = "实销金额:";
            this.tex_flotMoney.ColSpan = 1;
            this.tex_flotMoney.ControlValue = "0.00";
            this.tex_flotMoney.EnableControl = "True";
            this.tex_flotMoney.Format = "0.00";
            this.tex_flotMoney.Location = new System.Drawing.Point(13, 42);
            this.tex_flotMoney.MaxValue = 9999999999D;
            this.tex_flotMoney.MinValue = -9999999999D;
            this.tex_flotMoney.Name = "tex_flotMoney";
            this.tex_flotMoney.QueryValue = "0.00";
            this.tex_flotMoney.Size = new System.Drawing.Size(240, 21);
            this.tex_flotMoney.TabIndex = 1;
            this.tex_flotMoney.TextColor = System.Drawing.SystemColors.WindowText;
            this.tex_flotMoney.TextMaxLen = "15";
            this.tex_flotMoney.ToolTips = "实销金额:";
            // 
            // btnQuit
            // 
            this.btnQuit.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnQuit.Image = ((System.Drawing.Image)(resources.GetObject("btnQuit.Image")));
            this.btnQuit.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnQuit.Location = new System.Drawing.Point(437, 80);
            this.btnQuit.Name = "btnQuit";
            this.btnQuit.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnQuit.Size = new System.Drawing.Size(88, 28);
            this.btnQuit.TabIndex = 45;
            this.btnQuit.Tag = "3";
            this.btnQuit.Text = "退出(&Q)";
            this.btnQuit.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnQuit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnQuit.Click += new System.EventHandler(this.btnQuit_Click);
            // 
            // btnFinish
            // 
            this.btnFinish.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnFinish.Image = ((System.Drawing.Image)(resources.GetObject("btnFinish.Image")));
            this.btnFinish.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnFinish.Location = new System.Drawing.Point(343, 80);
            this.btnFinish.Name = "btnFinish";
            this.btnFinish.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnFinish.Size = new System.Drawing.Size(88, 28);
            this.btnFinish.TabIndex = 42;
            this.btnFinish.Tag = "0";
            this.btnFinish.Text = "完成(&F)";
            this.btnFinish.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnFinish.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnFinish.Click += new System.EventHandler(this.btnFinish_Click);
            // 
            // btnNext
            // 
            this.btnNext.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnNext.Image = ((System.Drawing.Image)(resources.GetObject("btnNext.Image")));
            this.btnNext.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnNext.Location = new System.Drawing.Point(249, 80);
            this.btnNext.Name = "btnNext";
            this.btnNext.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnNext.Size = new System.Drawing.Size(88, 28);
            this.btnNext.TabIndex = 43;
            this.btnNext.Tag = "1";
            this.btnNext.Text = "下一条(&N)";
            this.btnNext.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnNext.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnNext.Click += new System.EventHandler(this.btnNext_Click);
            // 
            // btnPri
            // 
            this.btnPri.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnPri.Image = ((System.Drawing.Image)(resources.GetObject("btnPri.Image")));
            this.btnPri.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnPri.Location = new System.Drawing.Point(155, 80);
            this.btnPri.Name = "btnPri";
            this.btnPri.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnPri.Size = new System.Drawing.Size(88, 28);
            this.btnPri.TabIndex = 44;
            this.btnPri.Tag = "2";
            this.btnPri.Text = "上一条(&P)";
            this.btnPri.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnPri.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnPri.Click += new System.EventHandler(this.btnPri_Click);
            // 
            // lblLine
            // 
            this.lblLine.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.lblLine.Location = new System.Drawing.Point(1, 70);
            this.lblLine.Name = "lblLine";
            this.lblLine.Size = new System.Drawing.Size(535, 2);
            this.lblLine.TabIndex = 46;
            // 
            // FrmBrandUpdata
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(535, 116);
            this.Controls.Add(this.lblLine);
            this.Controls.Add(this.btnQuit);
            this.Controls.Add(this.btnFinish);
            this.Controls.Add(this.btnNext);
            this.Controls.Add(this.btnPri);
            this.Controls.Add(this.tex_flotMoney);
            this.Controls.Add(this.txt_Brandcode);
            this.Controls.Add(this.txt_BrandName);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FrmBrandUpdata";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "编辑";
            this.Load += new System.EventHandler(this.FrmBrandUpdata_Load);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.FrmBrandUpdata_FormClosing);
            this.ResumeLayout(false);

        }
        #endregion

        /// <summary>
        /// The form that opened the dialog, assigned by AddDetail and UpdateDetail before
        /// ShowDialog.
        /// </summary>
        private Form objMainFrom;
        private string strCode;
        /// <summary>
        /// Set to true only by Init in add mode; btnFinish_Click uses it to choose between the add
        /// and edit branches.
        /// </summary>
        private bool _isadd;
        /// <summary>
        /// Queue of newly appended rows when one query returned more than one brand, with the
        /// detail table's schema; rebuilt by NewRowAdd on each call.
        /// </summary>
        private DataTable DsTemple;
        private bool UpdateSaveComplete;
        /// <summary>
        /// Set to true by IsMutilSelect; cleared by btnFinish_Click once the queue is exhausted or
        /// empty.
        /// </summary>
        private bool mutilselect;
        /// <summary>
        /// Index into DsTemple of the queued row currently shown in the controls.
        /// </summary>
        private int tempindex;

        /// <summary>
        /// Without Init, _isadd stays false, so Finish takes the edit branch.
        /// </summary>
        public FrmBrandUpdata()
		{
			InitializeComponent(); this.ApplyUIText();
			// Runs after InitializeComponent, so "M" replaces the designer's "0.00" format.
			tex_flotMoney.Format = "M";
		}

        public FrmBrandUpdata(bool isadd)
		{
			// ApplyUIText runs before Init, so in add mode the title set by Init wins over the
			// resource title.
			InitializeComponent(); this.ApplyUIText();
            Init(isadd);
			tex_flotMoney.Format = "M";
		}
        /// <summary>
        /// Edit-mode dialog preloaded from dr, with focus placed in the amount box so the user can
        /// type at once.
        /// </summary>
        public FrmBrandUpdata(bool isadd,DataRow dr)
		{
			InitializeComponent(); this.ApplyUIText();
            Init(isadd);
            SetValue(dr);
			tex_flotMoney.Format = "M";
			tex_flotMoney.Select();
            tex_flotMoney.TextBox.Focus();
		}
        private void Init(bool isadd)
        {
            // Add mode hides row navigation and points the name reference at the "Ref_brandInfo"
            // template with MultiSelect 1, which lets several brands be picked at once.
            if (isadd)
            {
                this.btnNext.Visible = false;
                this.btnPri.Visible = false;
                this.Text = UFIDA_Retail_InputData.RES_STR_INFO_0046;
                _isadd = isadd;
                txt_BrandName.TempalteID = "Ref_brandInfo";
                txt_BrandName.MultiSelect = 1;
                txt_BrandName.FocusOnFilter = false;
            }
            else
            {
                // In edit mode the brand cannot be changed; only the amount is editable.
                this.txt_BrandName.ShowIcon = false;
                txt_BrandName.TextBox.Enabled = false;
            }
        }


        public void AddDetail(object sender, ExternalMethodCallArgs args)
        {
            // An empty row is appended before the dialog opens; ClearNoneRow removes it when the
            // dialog quits or closes if it is still the last row without a brand id.
            DataTable table = ((HandleEvent.FindControl("DataGrid383", args.HandleEvent.SourceForm) as ExUltraGrid).DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName];
            this.AddNoneRow(table);
            FrmBrandUpdata dlg = new FrmBrandUpdata(true);
            Label lableRef = null;
            Form form = (sender as Control).FindForm();
            // A hidden zero-width "QueryInfo" label is added to the calling form only when that
            // form has none.
            if (form.Controls["QueryInfo"] == null)
            {
                lableRef = new Label();
                lableRef.Name = "QueryInfo";
                lableRef.Width = 0;
                lableRef.Visible = false;
                form.Controls.Add(lableRef);
            }

            dlg.objMainFrom = form;
            dlg.Tag = args;
            // Blocks until the dialog closes, so the dialog's handlers edit the grid table while
            // this call waits.
            dlg.ShowDialog();
        }
        public void UpdateDetail(object sender, ExternalMethodCallArgs args)
        {
            ExUltraGrid channel = HandleEvent.FindControl("DataGrid383", args.HandleEvent.SourceForm) as ExUltraGrid;
            DataTable table = (channel.DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName];
            // A missing or empty detail table gives the same warning as selecting the placeholder
            // row.
            if (table == null || table.Rows.Count == 0)
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0047);
                return;
            }
            // CurrentRowIndex is mapped through SeletRow, which counts only rows that are not
            // deleted or detached.
            DataRow dr = this.SeletRow(table,channel.CurrentRowIndex);
            if (dr == null || dr["fchrRivalBrandID"].ToString() == "")
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0047);
                return;
            }
            FrmBrandUpdata dlg = new FrmBrandUpdata(false, dr);
            Label lableRef = null;
            Form form = (sender as Control).FindForm();
            if (form.Controls["QueryInfo"] == null)
            {
                lableRef = new Label();
                lableRef.Name = "QueryInfo";
                lableRef.Width = 0;
                lableRef.Visible = false;
                form.Controls.Add(lableRef);
            }
            dlg.objMainFrom = form;
            dlg.Tag = args;
            dlg.ShowDialog();
        }

        /// <summary>
        /// Appends a row whose columns are all default; the grid shows it as a blank entry line.
        /// </summary>
        public void AddNoneRow(DataTable objTDetail)
        {
            DataRow drClient = objTDetail.NewRow();
            objTDetail.Rows.Add(drClient);
        }
        public void ClearNoneRow(DataTable objTDetail)
        {
            // Only the last row is examined. A deleted or detached last row stops the check, and a
            // last row with a brand id is kept. For example, 3 rows whose last id is empty become
            // 2, because RemoveAt drops the row outright instead of marking it deleted.
            if (objTDetail != null && objTDetail.Rows.Count > 0)
            {
                int count = objTDetail.Rows.Count - 1;
                if (objTDetail.Rows[count].RowState == DataRowState.Deleted || objTDetail.Rows[count].RowState == DataRowState.Detached)
                {
                    return;
                }
                if (objTDetail.Rows[count]["fchrRivalBrandID"] == null || objTDetail.Rows[count]["fchrRivalBrandID"].ToString() == "")
                {
                    objTDetail.Rows.RemoveAt(count);
                }
            }
        }
		private void btnPri_Click(object sender, System.EventArgs e)
		{
			MoveOperator(sender, false);
		}

		private void btnNext_Click(object sender, System.EventArgs e)
		{
			MoveOperator(sender, true);
		}

        /// <summary>
        /// Moves the grid selection one row and reloads the controls, and does nothing when the
        /// dialog has no Tag.
        /// </summary>
        public void MoveOperator(object sender,bool isNext)
        {

            if ((sender as Control).FindForm().Tag != null) 
            {
                ExternalMethodCallArgs argument = (sender as Control).FindForm().Tag as ExternalMethodCallArgs;

                ExUltraGrid ct = HandleEvent.FindControl("DataGrid383", argument.HandleEvent.SourceForm) as ExUltraGrid; ;

                DataTable tableDetail = (ct.DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName];

                int Count = 0;
                Count = ct.CurrentRowIndex;
                DataRow row = null;
                if (isNext)
                {
                    Count++;
                    // Past the end, for example CurrentRowIndex 2 with 3 rows, Count is clamped to
                    // 2 and the selection stays as it is.
                    if (tableDetail.Rows.Count - 1 < Count)
                    {
                        Count = tableDetail.Rows.Count - 1;
                    }
                    else 
                    {
                        // An amount typed but not saved with Finish triggers a question; answering
                        // No cancels the move.
                        if (IsUpdateComple(tableDetail,ct.CurrentRowIndex))
                        {
                            if (RetailMessageBox.ShowQuestion(UFIDA_Retail_InputData.RES_STR_INFO_0048) == DialogResult.No)
                            {
                                return;
                            }
                        }
                        ct.UnSelect(ct.CurrentRowIndex);
                        row = this.SeletRow(tableDetail,Count);
                        // The target row may be the empty placeholder. The method then returns
                        // after unselecting the current row, and CurrentRowIndex does not change.
                        if ( row["fchrRivalBrandID"]==null ||  row["fchrRivalBrandID"].ToString() =="")
                        {
                            return;
                        }
                        ct.CurrentRowIndex = Count;
                        ct.Select(Count);
                        this.SetValue(row);
                    }
                }
                else
                {
                    Count--;
                    // Previous on row 0 gives -1, which is clamped to 0 with no move.
                    if (Count < 0)
                    {
                        Count = 0;
                    }else
                    {
                        if (IsUpdateComple(tableDetail,ct.CurrentRowIndex))
                        {
                            if (RetailMessageBox.ShowQuestion(UFIDA_Retail_InputData.RES_STR_INFO_0048) == DialogResult.No)
                            {
                                return;
                            }
                        }
                        ct.UnSelect(ct.CurrentRowIndex);
                        row = this.SeletRow(tableDetail,Count);
                        if (row["fchrRivalBrandID"] == null || row["fchrRivalBrandID"].ToString() == "")
                        {
                            return;
                        }
                        ct.CurrentRowIndex = Count;
                        ct.Select(Count);
                        this.SetValue(row);
                    }
                }
                tex_flotMoney.Select();
                tex_flotMoney.TextBox.Focus();
            }
        }

        /// <summary>
        /// Returns true only when the amount box and the row's flotMoney convert to different
        /// decimals; "12.50" against 12.5 is equal and gives false. Any conversion failure, such as
        /// an empty box or a DBNull amount, is swallowed and gives false, so no question is asked.
        /// </summary>
        public bool IsUpdateComple(DataTable dt,int index)
        {
            bool result = false;

            try
            {
                DataRow checkrow = SeletRow(dt,index);
                decimal newtex_flotMoney = Convert.ToDecimal(tex_flotMoney.TextBox.Text);

                decimal oldex_flotMoney = Convert.ToDecimal(checkrow["flotMoney"]);

                if (newtex_flotMoney != oldex_flotMoney) {
                    result = true;
                }
            }
            catch { }

            return result;
        }
        /// <summary>
        /// 根据row索引,获得数据记录
        /// </summary>
        public DataRow SeletRow(DataTable dt,int  index)
        {
            int count = 0;
            // If no live row has the requested index, including a negative one, this new detached
            // row is returned; values written to it do not reach the table.
            DataRow reRow = dt.NewRow();
            foreach (DataRow dr in dt.Rows)
            {
                // Deleted and detached rows are skipped, so with rows [live, deleted, live], index
                // 1 returns the third physical row.
                if (dr.RowState != DataRowState.Deleted && dr.RowState!=DataRowState.Detached)
                {
                    if (count == index)
                    {
                        reRow = dr;
                        break;
                    }
                    count++;
                }
            }
            return reRow;
        }
        
        /// <summary>
        /// 根据dr记录,设置控件值
        /// </summary>
        public void SetValue(DataRow dr)
        {
            // The indexer returns DBNull rather than null for empty cells, so these checks pass
            // for DBNull and the controls get "" from ToString; a column missing from dr throws
            // instead.
            if (dr["fchrRivalBrandName"] != null)
            {
                this.txt_BrandName.TextBox.Text = dr["fchrRivalBrandName"].ToString();
            }
            if (dr["fchrRivalBrandID"] != null)
            {
                this.txt_BrandName.ControlValue = dr["fchrRivalBrandID"].ToString();
            }
            if (dr["fchrRivalBrandCode"] != null)
            {
                this.txt_Brandcode.ControlValue = dr["fchrRivalBrandCode"].ToString();
            }
            if (dr["flotMoney"] != null)
            {
                this.tex_flotMoney.ControlValue = dr["flotMoney"].ToString();
            }
        }

		private void btnFinish_Click(object sender, System.EventArgs e)
		{
			ExternalMethodCallArgs argument = (sender as Control).FindForm().Tag as ExternalMethodCallArgs;

			ExUltraGrid ct = HandleEvent.FindControl("DataGrid383", argument.HandleEvent.SourceForm) as ExUltraGrid;
			
			ExTextBox txt_BrandCode = HandleEvent.FindControl("fchrCode", argument.HandleEvent.SourceForm) as ExTextBox;
			
			DataTable dt = (ct.DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName];

            int count = 0;
            DataRow dr;
            if (this._isadd)
            {
                #region 新增
                // Multi-pick add: each click saves the amount for the queued row at tempindex,
                // then shows the next one.
                if (mutilselect)
                {
                    // An empty queue ends multi-pick mode without writing anything.
                    if (DsTemple == null || DsTemple.Rows.Count == 0 || DsTemple.Rows.Count < tempindex)
                    {
                        mutilselect = false;
                        return;
                    }

                    if (DsTemple.Rows[tempindex] == null || DsTemple.Rows[tempindex]["fchrRivalBrandID"].ToString() == "")
                    {
                        mutilselect = false;
                        return;
                    }

                    // Queued rows were appended to the detail table consecutively and in queue
                    // order, so the grid position is found once by id and then advanced by one.
                    // Example: 2 existing rows and 3 new brands at positions 2, 3 and 4; with
                    // tempindex 0 the amount goes to position 2, tempindex becomes 1, and position
                    // 3 is selected.
                    count = GetTableRowIndex(dt, DsTemple.Rows[tempindex]["fchrRivalBrandID"].ToString());

                    dr = this.SeletRow(dt, count);
                    dr["flotMoney"] = tex_flotMoney.ControlValue;

                    this.tempindex += 1;
                    // After the last queued row, name entry is unlocked, the queue is emptied and
                    // reset, and the controls are cleared for a new pick.
                    if (DsTemple.Rows.Count == tempindex || DsTemple.Rows.Count < tempindex)	// 最后一个
                    {
                        this.SetControlShow(true);
                        DsTemple.Clear();
                        mutilselect = false;
                        this.tempindex = 0;
                        this.ClearControl();
                        txt_BrandName.TextBox.Focus();
                        return;

                    }
                    count += 1;
                    ct.UnSelect(ct.CurrentRowIndex);
                    ct.CurrentRowIndex = count;
                    ct.Select(count);
                    this.SetValue(DsTemple.Rows[tempindex]);
                    //自动定位竞争品牌实销金额输入框
                    tex_flotMoney.TextBox.Focus();	
                    return;
                }
                else
                {
                    // Single-pick add: the fetched row is appended only when Finish is clicked,
                    // carrying the typed amount.
                    this.addSingleDetail(sender);
                    txt_BrandName.TextBox.Focus();		//自动定位到竞争品牌名称输入框
                }
                #endregion
            }
            else
            {
                #region 编辑
                // Edit: the amount is written to the row at the grid's current index, mapped
                // through SeletRow.
                count = ct.CurrentRowIndex;
                ct.Select(count);
                //更新变化值
                dr = this.SeletRow(dt, count);
				dr["flotMoney"] = tex_flotMoney.ControlValue;
	
				btnNext.Focus();	//焦点自动转移到按钮上
                #endregion
            }
		}


        /// <summary>
        /// Sums flotMoney over rows that are not deleted or detached, skipping values that fail
        /// decimal conversion, and formats the total with SysPara.FormatMoney().
        /// </summary>
        public string  GetSum(DataTable dt)
        {
            decimal sumMoney = 0;
            foreach (DataRow dr in dt.Rows)
            {
                if (dr.RowState != DataRowState.Deleted && dr.RowState != DataRowState.Detached) 
                {
                    try
                    {
                        sumMoney += System.Convert.ToDecimal(dr["flotMoney"]);
                    }
                    catch { }
                }
            }
            return sumMoney.ToString(SysPara.FormatMoney());
        }

        /// <summary>
        /// true unlocks the name reference (icon shown, text editable); false locks it while the
        /// multi-pick queue is walked.
        /// </summary>
        private void SetControlShow(bool show)
        {
            this.txt_BrandName.ShowIcon = show;
            bool isReadOnly = true;
            if (show) { isReadOnly = false; }
            txt_BrandName.TextBox.ReadOnly = isReadOnly;
        }
        /// <summary>
        /// Returns the position of the id among rows that are not deleted or detached. If the id is
        /// absent, it returns the number of such rows, which SeletRow maps to a detached new row.
        /// </summary>
        private int GetTableRowIndex(DataTable dt,string fchrRivalBrandID)
        {
            int count = 0;
            foreach (DataRow dr in dt.Rows)
            {
                if (dr.RowState != DataRowState.Deleted && dr.RowState != DataRowState.Detached)
                {
                    if (dr["fchrRivalBrandID"] != null && dr["fchrRivalBrandID"].ToString()!="" && dr["fchrRivalBrandID"].ToString()==fchrRivalBrandID)
                    {
                        return count;
                    }
                    count++;
                }
            }
            return count;
        }
        
        public bool IsMutilSelect()
        {
            string ids = txt_BrandName.RefID;
            // Several picks appear in RefID as a comma-separated list. This method only ever sets
            // mutilselect to true.
            if (ids.Contains(","))
            {
                mutilselect =true;
                return true;
            }
            return false;
        }

        /// <summary>
        /// 多选时处理
        /// </summary>
        /// <param name="sender"></param>
        public void addMutilDetail(object sender)
        {
            if ((sender as Control).FindForm().Tag != null)
            {
                ExternalMethodCallArgs argument = (sender as Control).FindForm().Tag as ExternalMethodCallArgs;
               
                string strwhere = "";

                string ids = txt_BrandName.ControlValue;
                string strSql = @"declare @flotMoney decimal(28,6) set @flotMoney=0  SELECT fchrRivalBrandID ,fchrRivalBrandCode, fchrRivalBrandName, @flotMoney AS flotMoney from  RivalBrand where   {0}   ORDER BY fchrRivalBrandCode";

                // Quotes are doubled and commas are turned into quote-comma-quote, so "a,b"
                // becomes the filter fchrRivalBrandID in ('a','b').
                ids = ids.Replace("'", "''").Replace(",", "','");
                strwhere = "  fchrRivalBrandID in ('" + ids + "')";
                strSql = string.Format(strSql, strwhere);

                DataTable table1 = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);

                DataTable table = (((HandleEvent.FindControl("DataGrid383", argument.HandleEvent.SourceForm) as ExUltraGrid).DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName]);

                // The placeholder row is removed before the append so the new rows stay
                // contiguous; it is added back at the end.
                this.ClearNoneRow(table);

                this.NewRowAdd(table1, table);

                // DsTemple has rows only when the query returned more than one brand and at least
                // one of them was new. Otherwise a message is shown and mutilselect stays set, so
                // the next Finish finds the empty queue and clears it.
                if (DsTemple.Rows.Count > 0)
                {
                    this.SetValue(DsTemple.Rows[0]);
                    this.SetControlShow(false);
                }
                else
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0049);
                    ClearControl();
                }

                this.AddNoneRow(table);
            }
        }
        public void addSingleDetail(object sender)
        {
            if ((sender as Control).FindForm().Tag != null)
            {
                ExternalMethodCallArgs argument = (sender as Control).FindForm().Tag as ExternalMethodCallArgs;

                string strwhere = "";

                string ids = txt_BrandName.ControlValue;

                // An empty selection is rejected before any query runs.
                if (string.IsNullOrEmpty(ids)) 
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0050);
                    return;
                }
                string strSql = @"declare @flotMoney decimal(28,6)  set @flotMoney=0  SELECT fchrRivalBrandID ,fchrRivalBrandCode, fchrRivalBrandName, @flotMoney AS flotMoney from  RivalBrand where {0}   ORDER BY fchrRivalBrandCode";

                strwhere = "  fchrRivalBrandID = '" + ids.Replace("'", "''") + "'";
                strSql = string.Format(strSql, strwhere);

                DataTable table1 = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);

                DataTable table = (((HandleEvent.FindControl("DataGrid383", argument.HandleEvent.SourceForm) as ExUltraGrid).DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName]);

                this.ClearNoneRow(table);

                string str = tex_flotMoney.ControlValue;

                // A failure here is swallowed, whether no brand row came back (Rows[0] throws) or
                // the amount is not a number. Nothing is appended and the controls keep their
                // values, but the placeholder is still added back.
                try
                {
                    double fmonty = System.Convert.ToDouble(str);
                    table1.Rows[0]["flotMoney"] = fmonty;
                    this.NewRowAdd(table1, table);
                    ClearControl();
                }catch{ }
                this.AddNoneRow(table);

            }
        }

        private void NewRowAdd(DataTable table1,DataTable sourceTable)
        {
            string column = "";
            string fchrRivalBrandID = "no";
            if (DsTemple == null) { DsTemple = new DataTable(); }

            // The queue always starts empty with the detail table's columns, replacing any earlier
            // queue.
            DsTemple = sourceTable.Copy();
            DsTemple.Clear();


            for (int i = 0; i < table1.Rows.Count; i++)
            {
                if (table1.Rows[i]["fchrRivalBrandID"] != null)
                {
                    fchrRivalBrandID = table1.Rows[i]["fchrRivalBrandID"].ToString();
                }
                // 判断竞争品牌记录是否已存在表中，没有则作增加
                if (!this.ExistRow(sourceTable, fchrRivalBrandID))
                {

                    DataRow newRow = sourceTable.NewRow();
                    DataRow newRow1= DsTemple.NewRow();
                    // Only columns present in both the fetched table and the detail table are
                    // copied; other columns keep their defaults.
                    for (int j = 0; j < sourceTable.Columns.Count; j++)
                    {
                        column = sourceTable.Columns[j].ColumnName;
                        if (table1.Columns.Contains(column))
                        {
                            newRow[column] = table1.Rows[i][column];
                            newRow1[column] = table1.Rows[i][column];
                        }
                    }
                    // The queue is filled only for multi-row results; a single fetched brand is
                    // appended without being queued.
                    if (table1.Rows.Count > 1) 
                    {
                        DsTemple.Rows.Add(newRow1);
                    }

                    sourceTable.Rows.Add(newRow);

                }
                else if (table1.Rows.Count == 1)
                {
                    /*当多选时，用户选择已存在于表中的品牌，则不存入，用户只选择了一个已存在于表中的品牌则做已存在提示*/
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0051);
                }
            }

        }
        public void ClearControl()
        {
            // Clears the name, id and code but not the amount, so the last amount carries over to
            // the next entry.
            txt_BrandName.RefID = "";
            txt_BrandName.ControlValue = "";
            txt_BrandName.TextBox.Text = "";
            txt_Brandcode.ControlValue = "";
        }
        /// <summary>
        /// 检查品牌记录是否存在于表中，不存在返回false
        /// </summary>
        public bool ExistRow(DataTable dt, object fchrRivalBrandID)
        {
            bool resulr = false;

            if (fchrRivalBrandID != null)
            {
                string fid = fchrRivalBrandID.ToString();

                string fchrRivalBrandID1 = "fchrRivalBrandID='" + fid.Replace("'", "''") + "'";
                // DataTable.Select with a filter returns only current rows, so rows marked deleted
                // do not count as existing.
                DataRow[] dr = dt.Select(fchrRivalBrandID1);
                if (dr != null && dr.Length > 0)
                {
                    resulr = true;
                }
            }
            return resulr;
        }
		private void btnQuit_Click(object sender, System.EventArgs e)
		{
            if ((sender as Control).FindForm().Tag != null)
            {
                ExternalMethodCallArgs argument = ((sender as Control).FindForm().Tag as ExternalMethodCallArgs);
   
                DataTable table = (((HandleEvent.FindControl("DataGrid383", argument.HandleEvent.SourceForm) as ExUltraGrid).DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName]);
                // Removes the placeholder before closing. FormClosing runs the same cleanup, so
                // the title-bar close also drops it.
                this.ClearNoneRow(table);
            }
        
			Close();
		}
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            Keys keyCode = (Keys)keyData;
            // Escape acts as Quit, and the key is still passed on to the base handler.
            if (keyCode == Keys.Escape)
            {
                btnQuit.PerformClick();
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }
        private void FrmBrandUpdata_FormClosing(object sender, FormClosingEventArgs e)
        {
            if ((sender as Control).FindForm().Tag != null)
            {
                ExternalMethodCallArgs argument = ((sender as Control).FindForm().Tag as ExternalMethodCallArgs);
                DataTable table = (((HandleEvent.FindControl("DataGrid383", argument.HandleEvent.SourceForm) as ExUltraGrid).DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName]);
                this.ClearNoneRow(table);
            }
        }

        /// <summary>
        /// Raised by the reference control after a pick. A multi-pick appends its rows immediately;
        /// a single pick only shows its code, and the row is appended on Finish.
        /// </summary>
        private void txt_BrandName_FillControl(object sender, gerenalEventAgrs e)
        {
            if (IsMutilSelect())
            {
                addMutilDetail(sender);
                return;
            }
            this.txt_Brandcode.ControlValue = txt_BrandName.RefNo;
        }

        private void FrmBrandUpdata_Load(object sender, System.EventArgs e)
        {
        }
        /// <summary>
        /// Replaces the designer's captions, tooltips and texts with resource strings.
        /// </summary>
        private void ApplyUIText()
        {
            this.txt_BrandName.Caption = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmBrandUpdata_txt_BrandName_Caption;
            this.txt_BrandName.ToolTips = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmBrandUpdata_txt_BrandName_ToolTips;
            this.txt_Brandcode.Caption = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmBrandUpdata_txt_Brandcode_Caption;
            this.txt_Brandcode.ToolTips = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmBrandUpdata_txt_Brandcode_ToolTips;
            this.tex_flotMoney.Caption = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmBrandUpdata_tex_flotMoney_Caption;
            this.tex_flotMoney.ToolTips = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmBrandUpdata_tex_flotMoney_ToolTips;
            this.btnQuit.Text = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmBrandUpdata_btnQuit_Text;
            this.btnFinish.Text = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmBrandUpdata_btnFinish_Text;
            this.btnNext.Text = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmBrandUpdata_btnNext_Text;
            this.btnPri.Text = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmBrandUpdata_btnPri_Text;
            this.Text = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmBrandUpdata_Text;
        }
    }
}
