/*
 * Builds an edit dialog at runtime from an XML DetailControl section, fills it from the list
 * grid's current row, and writes edits back to the grid's DataSet and to a database table. Init
 * finds the config node, InitControl creates and places each control, and FillDetailControl copies
 * row values into them through their ControlValue property. On OK, an optional OnClosing hook in
 * the config can veto the save. Each control's Tag string then decides which columns go into an
 * UPDATE's SET list and which one supplies the key, and the statements run in one transaction.
 * Init must run before OK is clicked, because btnOk_Click and OnClosing read initForm and
 * configNode.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Interfaces;
using Infragistics.Win.UltraWinGrid;

namespace UFIDA.Retail.Components {
    public class frmModify : System.Windows.Forms.Form {
        private System.Windows.Forms.Button btnOk;
        private System.Windows.Forms.Button btnCancel;
        /// <summary>
        /// Shared context set in Init: supplies the XML document, the list grid, the target table
        /// name, the control factory and the object whose AllControlEventHandler receives wired
        /// events.
        /// </summary>
        private Init initForm;
        /// <summary>
        /// Layout metrics in pixels: left margin, width of one column, gap between cells, and
        /// height of one row.
        /// </summary>
        private int iLeft = 30;  
        private int iControlWidth = 350;
        private int iControlSpace = 5;
        private int iControlHeight = 25;
        /// <summary>
        /// Highest row number placed so far; Init uses it to size the form's height.
        /// </summary>
        private int maxRow = 0;
        private int maxCol = 0;
        /// <summary>
        /// Running count of controls hidden by a false Condition across the whole config; later
        /// Crow values are reduced by it so the visible rows close up.
        /// </summary>
        private int nHide = 0;

        public int ControlWidth {
            get { return iControlWidth; }
            set { iControlWidth = value; }
        }

        public int ControlHeight {
            get { return iControlHeight; }
            set { iControlHeight = value; }
        }

        public int ControlLeft {
            get { return iLeft; }
            set { iLeft = value; }
        }
        private System.Windows.Forms.FlowLayoutPanel flowLayoutPanelCommand;
        /// <summary>
        /// DetailControl element chosen in Init; OnClosing reads its OnClosing attribute.
        /// </summary>
        private XmlNode configNode = null;

        /// <summary>
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.Container components = null;

         

        /// <summary>
        /// ApplyUIText runs after InitializeComponent so the localized strings replace the
        /// designer's button and title text.
        /// </summary>
        public frmModify() {
            //
            // Windows 窗体设计器支持所必需的
            //
            InitializeComponent();

            ApplyUIText();
            this.BackColor = Style.Instance.MainFormColor;
        }

        /// <summary>
        /// Uses the node name as the window title as well.
        /// </summary>
        public void Init(Init init, string ListMainID, string strNodeName) {
            Init(init, ListMainID, strNodeName, strNodeName);
        }

        public void Init(Init init, string ListMainID, string strNodeName, string strTitle) {
            initForm = init;
            init.sourceForm = this;
            // Looks for a DetailControl child of the document element whose Name attribute equals
            // strNodeName; if none is found, no controls are built but the form is still sized and
            // filled.
            configNode = initForm.dom.DocumentElement.SelectSingleNode(string.Concat("DetailControl[@Name='", strNodeName, "']"));
            if (configNode != null) {
                maxRow = 0;
                foreach (XmlElement n in configNode.ChildNodes) {
                    InitControl(n);
                }
            }
            this.Text = strTitle;
            // The 24 matches the top offset in SetContionPosition. Example: maxRow 3 with height
            // 25 and gap 5 gives 90 + 24 + 41 + 31 = 186 when the button panel is 41 high.
            this.Height = (maxRow * (iControlHeight + iControlSpace)) + 24 + flowLayoutPanelCommand.Height + 31;
            Type fType = initForm.ListGrid.GetType();
            // ListGrid is reached through reflection, so it only needs public DataGrid and
            // DataSource properties of these types.
            ExUltraGrid uGrid = (ExUltraGrid)fType.InvokeMember("DataGrid", BindingFlags.GetProperty, null, initForm.ListGrid, null);
            DataSet ds = (DataSet)fType.InvokeMember("DataSource", BindingFlags.GetProperty, null, initForm.ListGrid, null);
            this.FillDetailControl(ds.Tables[ApplicationConstraints.DetailTableName], uGrid.DisplayLayout.Bands[0].Columns, uGrid.CurrentRowIndex);
        }

        /// <summary>
        /// index counts only rows that are not Deleted, so deleted rows are skipped when locating
        /// the row at the grid's position.
        /// </summary>
        public void FillDetailControl(DataTable dt, ColumnsCollection columns, int index) {
            DataRow dr = null;
            int i = 0;
            foreach (DataRow dr1 in dt.Rows) {
                if (dr1.RowState != DataRowState.Deleted) {
                    if (i == index) {
                        dr = dr1;
                        break;
                    }
                    i++;
                }
            }
            // Each grid column key is matched to a form control of the same name; columns absent
            // from the table are skipped, and an error on one column is shown without stopping the
            // rest.
            foreach (UltraGridColumn obj in columns) {
                    try {
                        string sPropertyName = obj.Key;
                        Control c = FindControl(sPropertyName, this);
                        if (c != null && dt.Columns.Contains(obj.Key)) {
                            string sPropertyValue = dr[obj.Key].ToString();
                            SetControlProperty(c, sPropertyValue);
                        }
                    } catch (Exception ex) {
                        RetailMessageBox.ShowExclamation(UFIDA_Retail_Components.RES_STR_INFO_0209 + ex.Message);
                    }
                }
        }

        /// <summary>
        /// Converts by the target property's type name. Example: "System.Int32" with "12" returns
        /// 12. A parse failure throws to the caller; any type not listed gets the string form.
        /// </summary>
        private object GetObjectValue(Type t, object PropertyValue) {
            switch (t.ToString()) {
                case "System.Boolean":
                    return Tools.GetBoolColumnValue(PropertyValue.ToString());

                case "System.DateTime":
                    return DateTime.Parse(PropertyValue.ToString());

                case "System.Int32":
                    return int.Parse(PropertyValue.ToString());

                case "System.Double":
                    return Double.Parse(PropertyValue.ToString());

                case "System.Data.DataSet":
                    return PropertyValue;

                default:
                    return PropertyValue.ToString();
            }
        }

        private PropertyInfo GetPropertyInfo(Control src, string propertyName) {
            if (src == null)
                return null;
            return src.GetType().GetProperty(propertyName);
        }

        /// <summary>
        /// Only controls that expose a public ControlValue property receive a value; others are
        /// left unchanged.
        /// </summary>
        public void SetControlProperty(Control src, object PropertyValue) {
            PropertyInfo info = GetPropertyInfo(src, "ControlValue");
            if (info == null)
                return;
            info.SetValue(src, GetObjectValue(info.PropertyType, PropertyValue), null);

        }


        /// <summary>
        /// Searches only the form's direct child controls and returns the first name match.
        /// </summary>
        private Control FindControl(string ControlName, Form FindForm) {
            for (int i = 0; i < FindForm.Controls.Count; i++) {
                try {
                    if (FindForm.Controls[i].Name == ControlName)
                        return FindForm.Controls[i];
                }
                catch { }
            }
            return null;
        }

        private void SetContionPosition(int nPosition, int nRow, ref Control c, Type OwnerType) {
            // Position and row are 1-based. Example: position 2, row 3, width 350, gap 5, left 30
            // gives left 385 and top 84.
            int left = (nPosition - 1) * (ControlWidth + iControlSpace) + ControlLeft;
            int top = 24 + (nRow - 1) * (iControlHeight + iControlSpace);
            OwnerType.InvokeMember("Top", BindingFlags.SetProperty, null, c, new object[] { top }); //c.Top = top;
            OwnerType.InvokeMember("Left", BindingFlags.SetProperty, null, c, new object[] { Convert.ToInt16(left * 1.0) }); //c.Left = Convert.ToInt16(left * 1.0);
        }

        /// <summary>
        /// Each child's Value attribute names an event on the control's type; unknown names are
        /// skipped and each found event is bound to initForm.AllControlEventHandler.
        /// </summary>
        private void SetEvents(Type OwnerType, XmlElement EventNode, ref Control c) {
            foreach (XmlElement n in EventNode.ChildNodes) {
                string sEvName = n.GetAttribute("Value").ToString();
                EventInfo e = OwnerType.GetEvent(sEvName);
                if (e != null) {
                    Type eventDelegateType = e.EventHandlerType;
                    e.AddEventHandler(c, Delegate.CreateDelegate(eventDelegateType, initForm, "AllControlEventHandler"));
                }
            }
        }

        /// <summary>
        /// "n" parses to int, "d" to DateTime, anything else stays a string; every call in this
        /// form passes "s".
        /// </summary>
        private void SetProperty(Type OwnerType, string PropertyName, ref Control c, string PropertyValue, string DataType) {
            object vp;
            switch (DataType.ToLower()) {
                case "n":
                    vp = int.Parse(PropertyValue);
                    break;
                case "d":
                    vp = DateTime.Parse(PropertyValue);
                    break;
                default:
                    vp = PropertyValue;
                    break;
            }
            OwnerType.InvokeMember(PropertyName, BindingFlags.SetProperty, null, c, new object[] { vp });
        }

        /// <summary>
        /// Child elements are processed in document order, so order matters: when Condition hides
        /// the control, nHide grows only for Crow values read afterwards, so this control's own row
        /// is reduced only if its Crow follows its Condition.
        /// </summary>
        private void InitControl(XmlElement Node) {
            int nPosition = 0;
            int nRow = 0;
            int nCol = 1;
            int nHeight = 1;
            string ControlType = Node.GetAttribute("ControlType");
            string Assembly = Node.GetAttribute("Assembly");

            Control c = initForm.CreateControlInstance(Assembly, ControlType);
            string sMustInput = "";
            int i = 0;
            foreach (XmlNode n in Node.ChildNodes) {
                i++;
                switch (n.Name) {
                    // MappName is ignored here.
                    case "MappName":
                        break;
                    case "Event":
                        SetEvents(c.GetType(), (XmlElement)n, ref c);
                        break;
                    case "Position":
                        nPosition = int.Parse(n.Attributes["Value"].Value);
                        break;
                    case "InitParams":                                               
                        // Hands the whole InitParams node to the control's own InitControl method.
                        c.GetType().InvokeMember("InitControl", BindingFlags.InvokeMethod, null, c, new object[] { n });
                        break;
                    case "Crow":
                        nRow = int.Parse(n.Attributes["Value"].Value);
                        nRow = nRow - nHide;
                        break;
                    case "Width":
                        // Width is the number of layout columns the control spans, not pixels.
                        nCol = short.Parse(n.Attributes["Value"].Value);
                        break;
                    case "Height":
                        // The Height value is not read; every control is one row high.
                        nHeight = 1;
                        break;
                    case "Condition":
                        bool b = SysPara.ExecuteParamLogic(n.Attributes["Value"].Value);
                        c.GetType().InvokeMember("Visible", BindingFlags.SetProperty, null, c, new object[] { b }); //c.Visible = b;
                        if (!b)
                            nHide++;
                        break;

                    case "MustInput":
                        XmlElement e = (XmlElement)n;
                        sMustInput = Tools.GetStringAttribute((XmlElement)e, "Value");
                        SetProperty(c.GetType(), "Mustinput", ref c, sMustInput, "s");
                        break;
                    case "Focused":
                        // A substring test against "1,true", so values such as "1" or "true" mark
                        // the control to focus on Load.
                        if ("1,true".IndexOf(((XmlElement)n).GetAttribute("Value").ToLower()) >= 0) {
                            _o_focused = c;
                        }
                        break;
                    default:
                        // Any other element name is treated as a property name set to its Value
                        // string; Width or Height set this way are overwritten below.
                        SetProperty(c.GetType(), n.Name, ref c, n.Attributes["Value"].Value, "s");
                        break;
                }
            }
            // Reduces the flag to "0" (empty or "0") or "1".
            sMustInput = (sMustInput == "" || sMustInput == "0") ? "0" : "1";
            // Width 0 marks a control kept out of the tab order with no size; it is added here,
            // and the sizing and placing below still run for it.
            if (nCol == 0) {
                c.Width = 0; ;
                c.Height = 0;
                c.TabIndex = 0;
                c.TabStop = false;
                this.Controls.Add(c);
            }
            // Example: a span of 2 gives 2 * 350 + 5 = 705 pixels, covering the gap between the
            // two cells.
            c.Width = nCol * iControlWidth + (nCol - 1) * iControlSpace;
            c.Height = nHeight * iControlHeight;
            SetContionPosition(nPosition, nRow, ref c, c.GetType());
            this.Controls.Add(c);

            // The control at row 1, position 1 gets the first selection; a Focused control
            // overrides this on Load.
            if (nRow == 1 && nPosition == 1) {
                c.Select();
            }

            //为什么要重设上面的代码????? 上面SetProperty(c.GetType(), n.Name, ref c, n.Attributes["Value"].Value, "s")可能设置了Width和Height
            c.Width = nCol * iControlWidth + (nCol - 1) * iControlSpace;
            c.Height = nHeight * iControlHeight;
            SetContionPosition(nPosition, nRow, ref c, c.GetType());
            // The required-input flag is placed after the final position because it reads the
            // control's Top and Left.
            AddMustInputFlag(sMustInput, c);

            if (nRow > maxRow) maxRow = nRow;
            if (nPosition > maxCol) maxCol = nPosition;
        }

        /// <summary>
        /// Adds a red "(*)" label named "Flag" plus the control's name, at the control's top and
        /// ending at its left edge.
        /// </summary>
        private void AddMustInputFlag(string sMustInput, Control c) {
            if (sMustInput == "0" || sMustInput == "")
                return;
            Label lb = new Label();
            lb.Name = "Flag" + c.Name;
            lb.AutoSize = true;
            lb.Text = "(*)";
            lb.Top = c.Top;
            lb.Left = c.Left - lb.Width;
            lb.ForeColor = Color.Red;
            this.Controls.Add(lb);
        }

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        protected override void Dispose(bool disposing) {
            if (disposing) {
                if (components != null) {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region Windows 窗体设计器生成的代码

        /// <summary>
        /// 设计器支持所需的方法 - 不要使用代码编辑器修改
        /// 此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmModify));
            this.btnOk = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.flowLayoutPanelCommand = new System.Windows.Forms.FlowLayoutPanel();
            this.flowLayoutPanelCommand.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnOk
            // 
            this.btnOk.AutoSize = true;
            this.btnOk.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            
            this.btnOk.Image = ((System.Drawing.Image)(resources.GetObject("btnOk.Image")));
            this.btnOk.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnOk.Location = new System.Drawing.Point(278, 3);
            this.btnOk.Name = "btnOk";
            this.btnOk.Size = new System.Drawing.Size(79, 28);
            this.btnOk.TabIndex = 0;
            this.btnOk.Text = "确定(&O)";
            this.btnOk.TextAlign = System.Drawing.ContentAlignment.BottomRight;
            this.btnOk.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnOk.Click += new System.EventHandler(this.btnOk_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.AutoSize = true;
            this.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            
            this.btnCancel.Image = ((System.Drawing.Image)(resources.GetObject("btnCancel.Image")));
            this.btnCancel.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnCancel.Location = new System.Drawing.Point(363, 3);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(79, 28);
            this.btnCancel.TabIndex = 1;
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.TextAlign = System.Drawing.ContentAlignment.BottomRight;
            this.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // flowLayoutPanelCommand
            // 
            this.flowLayoutPanelCommand.Controls.Add(this.btnCancel);
            this.flowLayoutPanelCommand.Controls.Add(this.btnOk);
            this.flowLayoutPanelCommand.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.flowLayoutPanelCommand.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft;
            this.flowLayoutPanelCommand.Location = new System.Drawing.Point(0, 203);
            this.flowLayoutPanelCommand.Name = "flowLayoutPanelCommand";
            this.flowLayoutPanelCommand.Padding = new System.Windows.Forms.Padding(10, 0, 0, 0);
            this.flowLayoutPanelCommand.Size = new System.Drawing.Size(455, 41);
            this.flowLayoutPanelCommand.TabIndex = 4;
            // 
            // frmModify
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(455, 244);
            this.ControlBox = false;
            this.Controls.Add(this.flowLayoutPanelCommand);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmModify";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "frmModify";
            this.Load += new System.EventHandler(this.frmModify_Load);
            this.flowLayoutPanelCommand.ResumeLayout(false);
            this.flowLayoutPanelCommand.PerformLayout();
            this.ResumeLayout(false);
        }

        #endregion

        private void btnCancel_Click(object sender, System.EventArgs e) {
            // Closing with Cancel leaves the grid and the database unchanged.
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        private void btnOk_Click(object sender, System.EventArgs e) {
            // A configured OnClosing hook returning false keeps the dialog open and saves nothing.
            if (!OnClosing()) {
                return;
            }
            string strSql = string.Empty;
            string strSql2 = string.Empty;
            string strWhere = "";
            List<SqlParameter> parameters = new List<SqlParameter>();
            SqlParameter whereParam = null;

            Type fType = initForm.ListGrid.GetType();
            ExUltraGrid uGrid = (ExUltraGrid)fType.InvokeMember("DataGrid", BindingFlags.GetProperty, null, initForm.ListGrid, null);
            DataSet ds = (DataSet)fType.InvokeMember("DataSource", BindingFlags.GetProperty, null, initForm.ListGrid, null);

            string DataSource = initForm.DataSource;
            bool bSingleFocusedCtrl = false;
            string sSingleFocusedValue = string.Empty;
            // Only top-level controls with a non-empty Tag take part. The Tag is a comma list: [0]
            // is "V" for a value column or "P" for the key, [1] the column name; [2] to [4]
            // describe an exclusive flag.
            for (int i = 0; i < this.Controls.Count; i++) {
                if (this.Controls[i].Tag != null && this.Controls[i].Tag.ToString() != string.Empty) {
                    string strTag = this.Controls[i].Tag.ToString();
                    string[] sTags = strTag.Split(',');
                    Type ctlType = this.Controls[i].GetType();
                    

                    // The value is cast to string, so ControlValue must return a string here.
                    string sControlValue = (string)ctlType.InvokeMember("ControlValue", BindingFlags.GetProperty, null, this.Controls[i], null);

                    if (sTags[0] == "V") {
                        // The grid row is updated by control name before any database work, so it
                        // keeps the new value even if the later update is rolled back.
                        ds.Tables[0].Rows[uGrid.CurrentRowIndex][this.Controls[i].Name] = sControlValue;
                        //当为布尔值时修改update语句时将其改为1或0
                        if(sControlValue.ToUpper() == "TRUE")
                            sControlValue="1";
                        if(sControlValue.ToUpper() == "FALSE")
                            sControlValue="0";
                        // Parameters are numbered in order. Example: two V controls give
                        // "colA=@v0,colB=@v1".
                        string sParamName = "@v" + parameters.Count.ToString();
                        strSql += string.Format("{0}{1}={2}", strSql == string.Empty ? string.Empty : ",", sTags[1], sParamName);
                        parameters.Add(new SqlParameter(sParamName, sControlValue));
                        //有指定控件单独校验
                        if (sTags.Length >= 4 && sControlValue == "1") {
                            if (sTags[3] == "S") {
                                sSingleFocusedValue = sTags[4];
                                strSql2 += string.Format("{0}{1}={2}{3}{2}", strSql2 == string.Empty ? string.Empty : ",", sTags[1], sTags[2], 0);
                            }
                            if (sTags[3] == "M") {
                                bSingleFocusedCtrl = true;
                            }
                        }
                    }
                    if (sTags[0] == "P") {
                        // The key column and its value come from a P control; if several exist the
                        // last one wins.
                        strWhere = string.Format("{0}=@pk", sTags[1]);
                        whereParam = new SqlParameter("@pk", sControlValue);
                    }
                }
            }

            // An "M" control set to 1 together with an "S" message blocks the save and shows that
            // message.
            if (bSingleFocusedCtrl && sSingleFocusedValue != string.Empty) {
                RetailMessageBox.ShowExclamation(sSingleFocusedValue);
                return;
            }

            // The database is touched only when there is a SET list, a key and a table name;
            // otherwise the dialog simply closes.
            if (strSql != "" && strWhere != "" && DataSource != string.Empty ) {
                #region 用事务保存
                SqlConnection conn = new SqlConnection(Tools.GetStringSysPara("SysConn"));
                SqlAccess.Open(conn);
                System.Data.IDbTransaction Trans = SqlAccess.BeginTransaction(conn);
                string errMsg = string.Empty;
                try {
                    //取消之前选择的状态值
                    if (strSql2 != string.Empty) {
                        // This statement has no WHERE clause, so it resets the column on every row
                        // of the table before the keyed update sets it again.
                        strSql2 = string.Format("UPDATE {0} SET {1}", DataSource, strSql2);
                        SqlAccess.ExecuteNonQuery(Trans, CommandType.Text, strSql2);
                    }

                    //更新状态
                    strSql = string.Format("UPDATE {0} SET {1} WHERE {2}", DataSource, strSql, strWhere);
                    // The key parameter is added last, after the @v parameters.
                    parameters.Add(whereParam);
                    int n = ExecuteUpdate(Trans, strSql, parameters);
                    // Zero affected rows means no row matched the key, which is treated as a
                    // failure and rolled back.
                    if (n == 0) {
                        errMsg = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0241, UFIDA_Retail_Components.RES_STR_INFO_0242);
                    }
                }
                catch (Exception ex) {
                    errMsg = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0241, ex.Message);
                }
                finally { 
                    // Commit or rollback is decided in finally, so any error message set above,
                    // including from an exception, causes a rollback before the connection is
                    // closed.
                    if (errMsg != string.Empty) {
                        RetailMessageBox.ShowExclamation(errMsg);
                        Trans.Rollback();
                    }
                    else {
                        Trans.Commit();
                    }
                    SqlAccess.Close(conn);
                }
                #endregion
            }

            // The dialog returns Cancel whether or not the save ran.
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        /// <summary>
        /// Runs the statement on the transaction's own connection with the given parameters and
        /// returns the affected row count.
        /// </summary>
        private static int ExecuteUpdate(IDbTransaction trans, string sql, List<SqlParameter> parameters) {
            using (IDbCommand cmd = trans.Connection.CreateCommand()) {
                cmd.Transaction = trans;
                cmd.CommandType = CommandType.Text;
                cmd.CommandText = sql;
                foreach (SqlParameter p in parameters) {
                    cmd.Parameters.Add(p);
                }
                return cmd.ExecuteNonQuery();
            }
        }

        private bool OnClosing() {
            try {
                // The attribute has the form "Assembly,Class,Method"; the class is created with
                // its parameterless constructor and the method is called with this form, and must
                // return bool.
                string sOnClosing = configNode.Attributes["OnClosing"].Value;
                string[] sall = sOnClosing.Split(',');
                string sAssembly = sall[0].Trim();
                string sClass = sall[1].Trim();
                string sMethod = sall[2].Trim();
                Assembly sQty = Assembly.Load(sAssembly);
                Type typeQty = sQty.GetType(sClass);
                System.Reflection.MethodInfo meQty = typeQty.GetMethod(sMethod);
                object instance = Activator.CreateInstance(typeQty);
                object bInput = meQty.Invoke(instance, new object[] { this });
                return (bool) bInput;
            } catch (Exception ex) {
                UFIDA.Retail.Utility.Logger.WriteLine(ex.Message);
            }
            return true;
        }

        private void frmModify_Load(object sender, EventArgs e) {
            // Applies the control marked Focused in the config once the form loads, if it can take
            // focus.
            if (_o_focused != null && _o_focused.CanSelect) {
                _o_focused.Select();
            }
        }

        private Control _o_focused = null;

        #region 国际化定制函数

        /// <summary>
        /// 自定义翻译函数
        /// </summary>
        private void CustomApplyUIText() {
            
        }

        /// <summary>
        /// 翻译多语化窗体
        /// </summary>
        private void ApplyUIText()
        {
            #region 自动翻译
            
            

            #region 翻译控件
            
            // Localized texts replace the designer strings; the title is later replaced again by
            // Init.
            btnOk.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmModify_btnOk_Text;
            btnCancel.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmModify_btnCancel_Text;
            this.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmModify_Text;



            #endregion

            #endregion

            #region 人工翻译
            
            CustomApplyUIText();
            #endregion
        }
        #endregion

      
    }
}
