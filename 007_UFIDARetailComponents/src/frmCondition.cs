/*
 * Builds a query-condition dialog and turns the user's entries into a SQL condition for the main
 * form. Init must run first: it stores the Init object and adds one panel per row of ds.Tables[0].
 * Each panel holds a caption label, an operator combo, a value control created by Init and, for
 * required fields, a red "*". On OK, BuildSqlString reads those panels by child index to produce
 * the SQL and a readable description. The dialog puts the description in the main form's lblWhere,
 * resets the list grid to page 1, then sets WhereAs and calls ExecuteQuery on the main form by
 * reflection.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Globalization;
using System.Windows.Forms;
using UFIDA.Retail.DataAccess;
using System.Data;
using System.Reflection;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Components
{
	/// <summary>
	/// Summary description for frmQuery.
	/// </summary>
	public class frmCondition : System.Windows.Forms.Form
	{
        private System.Windows.Forms.Button btnOk;
		private System.Windows.Forms.Button btnCancel;
        /// <summary>
        /// InitControls reads each row's CTRLTYPEID, CAPTION, FIELDNAME, MUSTINPUT and FIELDTYPE
        /// columns, and each row becomes one condition panel.
        /// </summary>
        System.Data.DataSet ds = new DataSet();
        /// <summary>
        /// Layout defaults in pixels; changing them through the properties only affects panels
        /// built by a later Init call.
        /// </summary>
        int iLeft = 30;
        int iCboWidth = 50;
        int iControlWidth = 200;
        int iControlHeight = 30;
        /// <summary>
        /// Width of the widest panel built so far, used to size the form.
        /// </summary>
        int iMaxWidth;
        private System.Windows.Forms.Panel pl1;
        /// <summary>
        /// Set by Init and used on OK to reach the list grid and the main form, so btnOk_Click
        /// depends on Init having run.
        /// </summary>
        private Init initForm;

		/// <summary>
		/// Required designer variable.
		/// </summary>
        private System.ComponentModel.Container components = null;

        public frmCondition()
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
            ApplyUIText();

            // SetTitle runs after ApplyUIText, so the fixed title 单据查询 replaces the resource
            // title.
            this.BackColor = Style.Instance.MainFormColor;
            SetTitle("单据查询");
        }
        /// <summary>
        /// 设置窗口标题
        /// </summary>
        /// <param name="text">文本内容</param>
        public void SetTitle(string text)
        {
            this.Text = text;
        }
        /// <summary>
        /// 标签描述，编辑栏的左边界
        /// </summary>
        public int ControlLeft
        {
            get { return iLeft; }
            set { iLeft = value; }
        }
        /// <summary>
        /// 逻辑表达式（大于、小于...）宽度
        /// </summary>
        public int ComboBoxWidth
        {
            get { return iCboWidth; }
            set { iCboWidth = value; }
        }
        /// <summary>
        /// 表达式值编辑框的宽（不包括 * 的宽度）
        /// </summary>
        public int ControlWidth
        {
            get { return iControlWidth; }
            set { iControlWidth = value; }
        }
        /// <summary>
        /// 一行条件的显示高度
        /// </summary>
        public int ControlHeight
        {
            get { return iControlHeight; }
            set { iControlHeight = value; }
        }
        /// <summary>
        /// 初始化窗体外观
        /// </summary>
        /// <param name="init"></param>
        /// <param name="ListMainID"></param>
        public void Init(Init init, string ListMainID)
        {
            // Each call appends another title label and another set of panels, so it is called
            // once before the dialog is shown.
            InitControls(ListMainID, init);
        }
        /// <summary>
        /// Initialize the controls in the condition window
        /// </summary>
        /// <param name="ListMainID"></param>
        /// <param name="init"></param>
        private void InitControls(string ListMainID, Init init)
        {
            // iTop starts at 2 and grows by one per panel; its final value sets the form height.
            int iTop = 2;
            object aParas = "";
            initForm = init;
            UFIDA.Retail.DataAccess.SQLSource sqlDB = new SQLSource("");
            string sResult, sError;
            sqlDB.GetOneVoucherData("", out sResult, out sError);
            if (aParas.ToString() != "")
            {
                RetailMessageBox.ShowExclamation(aParas.ToString());
                ds.Dispose();
                return;
            }

            Label lblTitle = new Label();
            lblTitle.Text = UFIDA_Retail_Components.RES_STR_INFO_0212;
            lblTitle.Font = new Font("宋体", 9F);
            lblTitle.ForeColor = Color.Blue;
            lblTitle.Left = this.ControlLeft;
            lblTitle.Top = 10;
            lblTitle.AutoSize = true;
            lblTitle.Dock = DockStyle.Top;
            // The blue title label is docked to the top, so docking overrides its Left and Top
            // values.
            Controls.Add(lblTitle);
            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                string CtrlType = dr["CTRLTYPEID"].ToString();
                string sCaption = dr["CAPTION"].ToString();
                string sFieldName = dr["FIELDNAME"].ToString();
                string sMustInput = dr["MUSTINPUT"].ToString();
                string sFieldType = dr["FIELDTYPE"].ToString();

                // The panel's Name is the field name and its Tag the field type; BuildSqlString
                // uses them as the SQL column and as the type that decides quoting.
                Panel pl = new Panel();
                pl.Name = sFieldName;
                pl.Tag = sFieldType;

                Label lbl = new Label();
                lbl.Text = sCaption + UFIDA_Retail_Components.RES_STR_INFO_0213;
                lbl.Font = new Font("宋体", 9F);
                lbl.Left = 0;
                // Children go in a fixed order that BuildSqlString reads by index: label 0,
                // operator combo 1, value control 2, and the "*" label 3 only for required fields.
                pl.Controls.Add(lbl);

                ComboBox cbo = new ComboBox();
                // DropDownList limits the operator to GetOps' choices. It starts with nothing
                // selected, and BuildSqlString skips a filled field whose operator is still empty.
                cbo.DropDownStyle = ComboBoxStyle.DropDownList;
                cbo.Left = lbl.Right ;
                cbo.Width = ComboBoxWidth;
                cbo.Items.AddRange(GetOps(sFieldType));
                pl.Controls.Add(cbo);

                Control ct = init.CreateControlInstance("1", CtrlType);

                //动态绑定自定义事件
                foreach (EventInfo ei in ct.GetType().GetEvents())
                {
                    // Every event whose handler type name contains "Custom" is bound to the empty
                    // AllEventHandle. CreateDelegate throws ArgumentException if that handler type
                    // does not match the (object, gerenalEventAgrs) signature.
                    if (ei.EventHandlerType.FullName.IndexOf("Custom") >= 0)
                    {
                        ei.AddEventHandler(ct, Delegate.CreateDelegate(ei.EventHandlerType, this, "AllEventHandle"));
                    }
                }

                ct.Height = ControlHeight;
                ct.Width = ControlWidth;
                ct.Left = cbo.Right;
                // The value control's own caption is cleared through reflection because the
                // panel's label already shows it, so the control must expose a settable Caption
                // property.
                ct.GetType().InvokeMember("Caption", System.Reflection.BindingFlags.SetProperty, null, ct, new object[1] { "" });

                pl.Left = ControlLeft;
                pl.Width = lbl.Width + cbo.Width + ct.Width+20;
                pl.Height = cbo.Height;
                // Dock is set to Top just below, and docking overrides this Top value.
                pl.Top = iTop * ControlHeight-20;

                pl.Controls.Add(ct);
                pl.Dock = DockStyle.Top;
                if (pl.Width > iMaxWidth)
                {
                    iMaxWidth = pl.Width;
                }

                // Only the exact string "1" marks a required field. Its extra "*" label raises the
                // panel's child count to 4, which is how BuildSqlString recognises required
                // fields.
                if (sMustInput == "1")
                {
                    Label lblMust = new Label();
                    lblMust.AutoSize = true;
                    lblMust.Font = new Font("宋体", 9F);
                    lblMust.Text = "*";
                    lblMust.ForeColor = Color.Red;
                    lblMust.Left = ct.Right;
                    pl.Controls.Add(lblMust);
                }

                this.Controls.Add(pl);
                iTop++;
            }

            // The form is as wide as the widest panel plus a ControlLeft margin on each side. It
            // is iTop rows of ControlHeight tall, plus init.ControlHeight. Three conditions with
            // the defaults give width iMaxWidth + 60 and height 5 × 30 + init.ControlHeight.
            this.Width = iMaxWidth + 2 * ControlLeft;
            this.Height = iTop * ControlHeight + init.ControlHeight;
        }

        private void AllEventHandle(object sender, gerenalEventAgrs e)
        {
        }
        /// <summary>
        /// 返回可用的比较运算？
        /// </summary>
        /// <param name="FieldType">字段类型</param>
        /// <returns>比较运算方法</returns>
        private string[] GetOps(string FieldType)
        {
            // The type is lowercased, so NUMBER and number match alike. Number and date get the
            // comparisons plus 范围 (range), varchar2 gets only = and 类似 (like), and any other type
            // gets the comparisons plus 类似.
            FieldType = FieldType.ToLower();
            switch (FieldType)
            {
                case "number":
                    return new string[] { "=", ">", ">=", "<", "<=", "<>", "范围" };
                case "date":
                    return new string[] { "=", ">", ">=", "<", "<=", "<>", "范围" };
                case "varchar2":
                    return new string[] { "=", "类似" };
                default:
                    return new string[] { "=", ">", ">=", "<", "<=", "<>", "类似" };
            }

        }
		/// <summary>
		/// 根据查询串，组装成一个Sql的串
		/// </summary>
		/// <returns>系统要执行的SQL串</returns>
        private string BuildSqlString(ref string where, ref string ErrDesc)
        {
            // A direct child counts as a condition panel when it is neither a Label nor a
            // PictureBox and its first child is a Label, so pl1, whose first child is btnOk, is
            // skipped. where collects readable text, and ErrDesc receives the first error.
            string returnStr = "";
            foreach (Control c in this.Controls)
            {

                if (!(c is Label) && !(c is PictureBox) && c.Controls[0] is Label)
                {
                    ComboBox cbo = (ComboBox)c.Controls[1];
                    Label lbl = (Label)c.Controls[0];
                    string bCaption = lbl.Text;
                    string FieldType = c.Tag.ToString();
                    string aOp = cbo.Text;

                    string op = aOp;
                    // The value is read through a ControlValue property by reflection and
                    // converted to a string.
                    string Val = c.Controls[2].GetType().InvokeMember("ControlValue", System.Reflection.BindingFlags.GetProperty, null, c.Controls[2], null).ToString();
                    if (op == "类似")
                    {
                        op = "like";
                    }
                    // A required panel left empty stops the whole build: ErrDesc is set and an
                    // empty string is returned, discarding conditions already collected.
                    if (Val == "" && c.Controls.Count == 4)
                    {
                        ErrDesc = UFIDA_Retail_Components.RES_STR_INFO_0317;
                        return "";

                    }

                    // A value of "-" alone counts as empty, because range values are split on "-"
                    // into their two ends.
                    if (Val != "" && (Val.Trim() != "-"))
                    {
                        // Range controls are recognised by "Range" in their type name. ParseRange
                        // is called here only when the first part is empty, the second is not, and
                        // an operator is chosen.
                        if (c.Controls[2].GetType().ToString().IndexOf("Range") >= 0)
                        {
                            string[] arr = Val.Split('-');

                            if (arr.GetValue(0).ToString() == "" && arr.GetValue(1).ToString() != "" && op != "")
                            {

                                ParseRange(op, bCaption, c.Tag.ToString(), arr, c.Name, ref returnStr, ref where);

                            }
                        }
                        else if (op != "")
                        {
                            where += bCaption.Replace("：", " ") + aOp + " " + Val + "        ";
                            // The readable text keeps the operator as displayed (类似), while the
                            // SQL fragment uses the mapped operator (like).
                            returnStr += GetFieldValue(op, c.Name, c.Tag.ToString(), Val);
                        }
                    }
                }
            }
            // Each fragment starts with " and ", so Substring(4) drops the first "and": " and QTY
            // > 5 and NAME = 'ab' " becomes " QTY > 5 and NAME = 'ab' ". A result shorter than
            // four characters is returned as it is.
            if (returnStr.Length < 4)
            {
                return returnStr;
            }
            return returnStr.Substring(4);
        }
        /// <summary>
        /// 分析表达式范围
        /// </summary>
        /// <param name="op"></param>
        /// <param name="caption"></param>
        /// <param name="FieldType"></param>
        /// <param name="val"></param>
        /// <param name="FieldName"></param>
        /// <param name="sql"></param>
        /// <param name="where"></param>
        private void ParseRange(string op, string caption, string FieldType, string[] val, string FieldName, ref string sql, ref string where)
        {
            // With both ends given, it emits a >= and a <= condition and ignores op; with one end,
            // it applies op to that end alone. Each branch appends matching readable text to
            // where.
            if (val.GetValue(0).ToString() != "" && val.GetValue(1).ToString() != "")
            {
                sql += GetFieldValue(">=", FieldName, FieldType, val.GetValue(0).ToString().Replace("'", "''"));
                sql += GetFieldValue("<=", FieldName, FieldType, val.GetValue(1).ToString().Replace("'", "''"));

                where += caption.Replace("：", "") + " >= " + val.GetValue(0).ToString() + "且 ";
                where += caption.Replace("：", "") + " <= " + val.GetValue(1).ToString() + "        ";
            }
            else if (val.GetValue(0).ToString() != "")
            {
                sql += GetFieldValue(op, FieldName, FieldType, val.GetValue(0).ToString().Replace("'", "''"));
                where += caption.Replace("：", " ") + op + " " + val.GetValue(0).ToString() + "        ";
            }
            else if (val.GetValue(1).ToString() != "")
            {
                sql += GetFieldValue(op, FieldName, FieldType, val.GetValue(1).ToString().Replace("'", "''"));
                where += caption.Replace("：", "") + op + " " + val.GetValue(1).ToString() + "        ";
            }
        }
        /// <summary>
        /// 取对应字段的条件sql
        /// </summary>
        /// <param name="op">比较运算符</param>
        /// <param name="FieldName">字段名</param>
        /// <param name="FieldType">字段类型</param>
        /// <param name="val">字段值</param>
        /// <returns>可使用的sql条件</returns>
        private string GetFieldValue(string op, string FieldName, string FieldType, string val)
        {
            // Returns one condition prefixed with " and ", after doubling any single quotes in the
            // value.
            string result = "";
            val = val.Replace("'", "''"); //限制单引号
            switch (FieldType.ToLower())
            {
                // varchar2 and char quote the value and, for like, wrap it in %: op like, field
                // NAME and value ab give " and NAME like '%ab%' ".
                case "varchar2":
                    if (op == "like")
                    {
                        result = FieldName + " " + op + " '%" + val + "%' ";
                    }
                    else
                    {
                        result = FieldName + " " + op + " '" + val + "' ";
                    }
                    break;
                case "number":
                    decimal number;
                    // A value that parses as a number with the invariant culture stays unquoted,
                    // so 12.5 gives " and QTY > 12.5"; text that does not parse, such as abc, is
                    // quoted instead.
                    if (!decimal.TryParse(val, NumberStyles.Float, CultureInfo.InvariantCulture, out number))
                    {
                        val = "'" + val + "'";
                    }
                    result = FieldName + " " + op + " " + val;
                    break;
                case "date":
                    // Dates go through to_date with the YYYY-MM-DD format, so the value text has
                    // to follow that pattern.
                    result = FieldName + " " + op + " to_date('" + val + "','YYYY-MM-DD') ";
                    break;
                case "char":
                    if (op == "like")
                    {
                        result = FieldName + " " + op + " '%" + val + "%' ";
                    }
                    else
                    {
                        result = FieldName + " " + op + " '" + val + "' ";
                    }
                    break;
                default:
                    // Any other type is compared as a quoted string.
                    result = FieldName + " " + op + " '" + val + "' ";
                    break;
            }
            return " and " + result;
        }

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmCondition));
            this.btnOk = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.pl1 = new System.Windows.Forms.Panel();
            this.pl1.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnOk
            // 
            this.btnOk.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.btnOk.Image = ((System.Drawing.Image)(resources.GetObject("btnOk.Image")));
            this.btnOk.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.btnOk.Location = new System.Drawing.Point(6, 4);
            this.btnOk.Name = "btnOk";
            this.btnOk.Size = new System.Drawing.Size(84, 24);
            this.btnOk.TabIndex = 0;
            this.btnOk.Text = "   确 定(&O)";
            this.btnOk.Click += new System.EventHandler(this.btnOk_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.btnCancel.Image = ((System.Drawing.Image)(resources.GetObject("btnCancel.Image")));
            this.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.btnCancel.Location = new System.Drawing.Point(98, 4);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(88, 24);
            this.btnCancel.TabIndex = 1;
            this.btnCancel.Text = "    取 消(&C)";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // pl1
            // 
            this.pl1.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("pl1.BackgroundImage")));
            this.pl1.Controls.Add(this.btnOk);
            this.pl1.Controls.Add(this.btnCancel);
            this.pl1.Location = new System.Drawing.Point(104, 280);
            this.pl1.Name = "pl1";
            this.pl1.Size = new System.Drawing.Size(192, 32);
            this.pl1.TabIndex = 2;
            // 
            // frmCondition
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(416, 327);
            this.Controls.Add(this.pl1);
            this.Name = "frmCondition";
            this.ShowInTaskbar = false;
            this.Text = "frmQuery";
            this.Resize += new System.EventHandler(this.frmQuery_Resize);
            this.pl1.ResumeLayout(false);
            this.ResumeLayout(false);

		}
		#endregion

        private void frmQuery_Resize(object sender, EventArgs e)
        {
            // Keeps the OK/Cancel panel centred horizontally and 15 pixels above the bottom edge
            // of the form.
            pl1.Left = (this.Width - pl1.Width) / 2;
            pl1.Top = this.Height - pl1.Height - 15;
        }
        /// <summary>
        /// 取消
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
		private void btnCancel_Click(object sender, System.EventArgs e)
		{
            this.DialogResult = DialogResult.Cancel;
            this.Close();
		}
		/// <summary>
		/// 确定
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void btnOk_Click(object sender, System.EventArgs e)
		{
			string lblwhere="";
            string ErrDesc = "";
            // BuildSqlString returns the SQL and fills lblwhere with the readable text and ErrDesc
            // with any error; an error keeps the dialog open.
            string where = BuildSqlString(ref lblwhere, ref ErrDesc);

            if (ErrDesc != "")
            {
                RetailMessageBox.ShowExclamation(ErrDesc);
                return;
            }
            
            // The description goes into the main form's lblWhere label only when some condition
            // produced text.
            Label l = (Label)FindControl("lblWhere");
			if (lblwhere != "")
			{
                l.Text = lblwhere;
			}
            Type tran = null;

            tran = initForm.ListGrid.GetType();
            // Paging is reset to page 1 before WhereAs is set and ExecuteQuery is called by name,
            // so the new condition is queried from its first page.
            tran.InvokeMember("CurrentPage", System.Reflection.BindingFlags.SetProperty, null, initForm.ListGrid, new object[] { 1 });

            tran = initForm.MainForm.GetType();
            tran.InvokeMember("WhereAs", System.Reflection.BindingFlags.SetProperty, null, initForm.MainForm, new object[] { where });
            tran.InvokeMember("ExecuteQuery", System.Reflection.BindingFlags.InvokeMethod, null, initForm.MainForm, null);
            this.Close();

		}
        /// <summary>
        /// Searches only the main form's direct children by exact name, and returns null when none
        /// matches.
        /// </summary>
        private Control FindControl(string ControlName)
        {
            foreach (Control c in initForm.MainForm.Controls)
            {
                if (c.Name == ControlName)
                {
                    return c;
                }
            }
            return null;
        }
        #region 设置UIText
        /// <summary>
        /// 初始化多语言支持方法
        /// </summary>
        private void CustomApplyUIText()
        {
        }
        /// <summary>
        /// 设置覆盖窗体中的界面文本
        /// </summary>
        private void ApplyUIText()
        {
            btnOk.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmCondition_btnOk_Text;
            btnCancel.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmCondition_btnCancel_Text;
            // The constructor calls SetTitle right after this, which replaces this title.
            this.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmCondition_Text;
        }
        #endregion
    }
}
