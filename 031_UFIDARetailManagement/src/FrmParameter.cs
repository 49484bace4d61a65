/*
 * Presents system settings for editing in a tabbed window. FillDataSet loads every viewsetting row
 * that has a type into paramDS. InitTabPages makes one tab per node row. The Load handler then
 * adds a name label and an editing control for each row whose condition passes, on the tab whose
 * node matches. Each control keeps its DataRow in Tag, so Save copies control values back into
 * those rows, writes the changed ones through Tools.UpdateSetting and accepts the changes. Refresh
 * drops the data and the tabs and runs the same load path again.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using System.Drawing;

using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using UFIDA.Retail.Interfaces;

namespace UFIDA.Retail.Management
{
    /// <summary>
    /// 系统参数类。
    /// </summary>
    public partial class FrmParameter : Form, IDataWindow
    {
        /// <summary>
        /// 参数DataSet。
        /// </summary>
        private DataSet paramDS;

        /// <summary>
        /// Node table read by InitTabPages; the Load handler also treats null here as the signal to
        /// rebuild the tab pages.
        /// </summary>
        DataTable dt;

        /// <summary>
        /// 构造函数。
        /// </summary>
        public FrmParameter()
        {
            InitializeComponent();
            // Runs after InitializeComponent so the resource strings replace the designer texts.
            ApplyUIText();

            // Load is wired in code; Refresh calls the same handler again to rebuild the pages.
            this.Load += new EventHandler(FrmParameter_Load);
            btnRefresh.Click += new EventHandler(btnRefresh_Click);
            // 保存：可修改参数的新值写回 Setting
            btnSave = new Button();
            btnSave.AutoSize = true;
            btnSave.FlatStyle = FlatStyle.Flat;
            btnSave.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmSysMgmt_btn_SaveParam_Text;
            btnSave.Click += new EventHandler(btnSave_Click);
            // Added after the designer's refresh button and combo box, so Save sits at the end of
            // the toolbar row.
            flowLayoutPanel5.Controls.Add(btnSave);
            // 填充数据集
            FillDataSet();
        }

        /// <summary>
        /// Clears the dataset, the node table and every tab, then reloads. With dt null the Load
        /// handler calls InitTabPages, so pages and controls are built anew instead of reusing the
        /// old ones.
        /// </summary>
        void btnRefresh_Click(object sender, EventArgs e)
        {
            paramDS = null;
            dt = null;
            tab.TabPages.Clear();
            FillDataSet();
            FrmParameter_Load(this, e);
        }

        /// <summary>
        /// Saving runs in two steps: first every enabled control writes its value into the DataRow
        /// in its Tag, then each row is compared with its original version.
        /// </summary>
        void btnSave_Click(object sender, EventArgs e)
        {
            foreach (TabPage page in tab.TabPages)
            {
                // Only the control panel is walked; the label panel holds no values.
                IteratorControls(page.Controls["controlFlowLayoutPanel"] as FlowLayoutPanel);
            }
            foreach (DataRow row in paramDS.Tables["param"].Rows)
            {
                // IteratorControls edits every enabled row, marking it Modified even when nothing
                // changed. This comparison keeps unchanged settings from being written: a checkbox
                // loaded as "1" and left checked is skipped.
                if (row.RowState == DataRowState.Modified && row["fchrValue"].ToString() != row["fchrValue", DataRowVersion.Original].ToString())
                {
                    Tools.UpdateSetting(row["fchrCode"].ToString(), row["fchrValue"].ToString());
                }
            }
            // Makes the current values the new originals, so a second save without edits writes
            // nothing.
            paramDS.AcceptChanges();
        }

        #region 窗口加载
        /// <summary>
        /// 窗体加载事件响应函数
        /// </summary>
        void FrmParameter_Load(object sender, EventArgs e)
        {
            // 如果数据集为空则通过数据库重新读取
            if (paramDS == null)
            {
                FillDataSet();
            }

            if (dt == null)
            {
                // Tab pages must exist before rows are placed, because ChoiseTabPage finds a page
                // by the node row in its Tag.
                InitTabPages();
            }

            // 循环读取出数据指定的列值，完成数据填充
            foreach (DataRow row in paramDS.Tables["param"].Rows)
            {
                string fchrCondition = row["fchrCondition"].ToString();
                // An empty condition means the row is always shown; otherwise the row is shown
                // only when Tools.EvaluateExpression returns true.
                if (fchrCondition.Length > 0)
                {
                    bool bRet = Tools.EvaluateExpression(fchrCondition);
                    if (!bRet)
                        continue;
                }
                TabPage page = ChoiseTabPage(row["fchrNode"].ToString());
                if (page != null)
                {
                    FlowLayoutPanel lblPanel = page.Controls["lblFlowLayoutPanel"] as FlowLayoutPanel;
                    FlowLayoutPanel contrlPanel = page.Controls["controlFlowLayoutPanel"] as FlowLayoutPanel;
                    string strType = row["fchrType"].ToString();

                    // Label and control go into two side-by-side top-down panels in the same
                    // order, so each label lines up with its control.
                    ShowParams(row, lblPanel);
                    ChoiseControlType(strType, contrlPanel, row);
                }
            }

            foreach (TabPage page in tab.TabPages)
            {
                FlowLayoutPanel lblPanel = page.Controls["lblFlowLayoutPanel"] as FlowLayoutPanel;
                FlowLayoutPanel contrlPanel = page.Controls["controlFlowLayoutPanel"] as FlowLayoutPanel;

                // About 30 pixels per label: 20 labels need 600, more than the 450 set in
                // InitTabPages, so both panels grow to 600 and the page's AutoScroll scrolls them.
                int ilblFlowLayout = lblPanel.Controls.Count * 30;
                if (ilblFlowLayout > lblPanel.Height)
                {
                    lblPanel.Height = ilblFlowLayout;
                    contrlPanel.Height = ilblFlowLayout;
                }
            }
            tab.SelectedTab.Visible = true;
            tab.SelectedTab.Focus();
        }

        /// <summary>
        /// Shows the parameter name from the row in the label's Tag, which helps when AutoEllipsis
        /// has cut the text short.
        /// </summary>
        void lbl_MouseEnter(object sender, EventArgs e)
        {
            if (tip == null)
            {
                tip = new ToolTip();
            }
            DataRow row = (sender as Label).Tag as DataRow;
            string toolTips = "";
            toolTips = row["fchrName"].ToString();
            if (toolTips == null)
            {
                toolTips = "";
            }
            tip.SetToolTip((sender as Label), toolTips);
        }

        void lbl_MouseLeave(object sender, EventArgs e)
        {
            Label temlabel = sender as Label;
            if (tip == null)
            {
                tip = new ToolTip();
            }
            tip.SetToolTip(temlabel, "");
        }
        #endregion
        /// <summary>
        /// One shared tooltip, created on first hover or leave.
        /// </summary>
        private ToolTip tip;

        /// <summary>
        /// 参数标签控件。
        /// </summary>
        private Label lbl;

        /// <summary>
        /// 参数ComboBox控件。
        /// </summary>
        private ComboBox cbo;

        /// <summary>
        /// 参数TextBox控件。
        /// </summary>
        private TextBox txt;

        /// <summary>
        ///参数CheckBox控件。
        /// </summary>
        private CheckBox cb;
        private System.ComponentModel.IContainer components;
        private FlowLayoutPanel flowLayoutPanel1;
        private FlowLayoutPanel flowLayoutPanel2;
        private GroupBox groupBox3;
        private FlowLayoutPanel flowLayoutPanel3;
        private FlowLayoutPanel flowLayoutPanel4;
        private FlowLayoutPanel flowLayoutPanel5;
        private Button btnRefresh;
        private Button btnSave;
        private TabControl tab;
        private ComboBox comboBox1;
        /// <summary>
        /// Title, CanClose, Description and WindowIcon serve IDataWindow; closing is never blocked
        /// and there is no description.
        /// </summary>
        public String Title
        {
            get
            {
                return UFIDA_Retail_Management.RES_STR_CONTROL_frmSysMgmt_tabPage1_Text;
            }
        }
        public bool CanClose()
        {
            return true;
        }

        #region IDataWindow 成员

        public string Description
        {
            get { return null; }
        }

        public Icon WindowIcon
        {
            get { return this.Icon; }
        }
        #endregion

        #region 初始化TabPage
        /// <summary>
        /// Builds one tab page per node row with two named panels; the names lblFlowLayoutPanel and
        /// controlFlowLayoutPanel are how the Load handler and Save find the panels again.
        /// </summary>
        private void InitTabPages()
        {
            //读取数据库节点表，动态显示页签名称和个数
            dt = ParameterHelper.GetAllNode();

            // With no node table no pages are made, and ChoiseTabPage then finds no page for any
            // parameter row.
            if (dt == null)
                return;

            foreach (DataRow row in dt.Rows)
            {
                TabPage page = new TabPage("  " + row["fchrName"].ToString() + "  ");
                page.BorderStyle = BorderStyle.None;
                page.BackColor = Color.Transparent;
                page.AutoScroll = true;
                page.Tag = row;

                //设置页签上标签参数显示区域
                FlowLayoutPanel lblFlowLayoutPanel = new FlowLayoutPanel();
                lblFlowLayoutPanel.FlowDirection = FlowDirection.TopDown;
                lblFlowLayoutPanel.Location = new Point(65, 22);
                lblFlowLayoutPanel.Size = new Size(320, 450);
                lblFlowLayoutPanel.Name = "lblFlowLayoutPanel";
                lblFlowLayoutPanel.BackColor = Color.Transparent;

                //设置页签上下拉框与单文本参数显示区域
                FlowLayoutPanel contrlFlowLayoutPanel = new FlowLayoutPanel();
                contrlFlowLayoutPanel.FlowDirection = FlowDirection.TopDown;
                contrlFlowLayoutPanel.Location = new Point(410, 22);
                contrlFlowLayoutPanel.Size = new Size(320, 450);
                contrlFlowLayoutPanel.Name = "controlFlowLayoutPanel";
                contrlFlowLayoutPanel.BackColor = Color.Transparent;

                page.Controls.Add(lblFlowLayoutPanel);
                page.Controls.Add(contrlFlowLayoutPanel);

                // Inserting at index 0 reverses the order of the node rows: rows A, B, C give tabs
                // C, B, A, and index 0 is the last row read.
                tab.TabPages.Insert(0, page);
            }
            tab.SelectedIndex = 0;
        }
        #endregion

        #region 获取门店类型

        /// <summary>
        ///  获取门店类型。
        /// </summary>
        /// <returns>门店类型</returns>
        private string GetStoreType()
        {
            // Reads the store type from the first row of StoreDefine; no row or any error gives an
            // empty string, with the error message logged.
            string sCmdText = "SELECT fchrStoreType FROM StoreDefine";

            try
            {
                DataTable dt = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sCmdText);
                if (dt.Rows.Count > 0)
                {
                    return dt.Rows[0][0].ToString();
                }
                else
                {
                    return "";
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                return "";
            }
        }
        #endregion

        #region 得到某页签面板的高度
        private int GetHeight(FlowLayoutPanel lblFlowLayoutPanel, string fchrCode)
        {
            // Counts the node's settings that have a type and whose condition is empty, null or
            // contains the store type. Single quotes are doubled so the values stay inside the SQL
            // string literals.
            string sCmdText = String.Format("SELECT Count(*) FROM Setting WHERE (fchrNode = '{0}') AND (fchrType <> '') and (fchrcondition='' or fchrcondition is null or fchrcondition like '%{1}%')", (fchrCode ?? "").Replace("'", "''"), (this.GetStoreType() ?? "").Replace("'", "''"));

            try
            {
                int iHeight = 0;
                DataTable dt = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sCmdText);
                if (dt.Rows.Count > 0)
                {
                    // 34 pixels per setting, but never below the panel's own height: 15 settings
                    // give 510, while 5 give 170 and fall back to the height, e.g. 450.
                    iHeight = Convert.ToInt32(dt.Rows[0][0].ToString()) * 34;
                    if (iHeight < lblFlowLayoutPanel.Height)
                    {
                        iHeight = lblFlowLayoutPanel.Height;
                    }
                }
                // An empty result returns 0; a query error returns the panel height.
                return iHeight;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                return lblFlowLayoutPanel.Height;
            }
        }
        #endregion

        #region 定位Tab页面
        /// <summary>
        /// Returns the first page whose Tag row has the given fchrNode, or null when none matches.
        /// </summary>
        private TabPage ChoiseTabPage(string fchrNode)
        {
            foreach (TabPage tabpage in tab.TabPages)
            {
                if (tabpage.Tag as DataRow != null && (tabpage.Tag as DataRow)["fchrNode"].ToString() == fchrNode)
                {
                    TabPage tp = tabpage;
                    return tp;
                }
            }
            return null;
        }
        #endregion

        #region 显示参数名
        private void ShowParams(DataRow row, FlowLayoutPanel panel)
        {
            // Controls are looked up by name, which is fchrCode, so an existing label is reused
            // and refreshed rather than added twice.
            lbl = panel.Controls[row["fchrCode"].ToString()] as Label;
            if (lbl == null)
            {
                lbl = new Label();
                lbl.Size = new System.Drawing.Size(318, 20);
                lbl.RightToLeft = RightToLeft.Yes;
                lbl.Name = row["fchrCode"].ToString();
                lbl.AutoSize = false;
                lbl.AutoEllipsis = true;
                lbl.Anchor = AnchorStyles.Right;
                lbl.Margin = new Padding(3);
                lbl.Font = new Font("宋体", 10F);
                lbl.MouseEnter += new EventHandler(lbl_MouseEnter);
                lbl.MouseLeave += new EventHandler(lbl_MouseLeave);
                panel.Controls.Add(lbl);
            }
            lbl.Text = row["fchrName"].ToString();
            lbl.Tag = row;
        }
        #endregion

        #region 显示ComboBox控件
        /// <summary>
        /// 显示ComboBox控件
        /// </summary>
        /// <param name="row">Datarow类型，参数信息集合</param>
        /// <param name="panel">FlowLayoutPanel类型，承载ComboBox控件的容器</param>
        private void ShowComboBoxControl(DataRow row, FlowLayoutPanel panel)
        {
            // Reuses the combo box named by fchrCode when present, else makes a new one; either
            // way its items are rebuilt from fchrValueList.
            cbo = panel.Controls[row["fchrCode"].ToString()] as ComboBox;
            if (cbo == null)
            {
                cbo = new ComboBox();
                cbo.Size = new Size(318, 20);
                cbo.Name = row["fchrCode"].ToString();
                cbo.DropDownStyle = ComboBoxStyle.DropDownList;
                // Rows as high as the box, so Mono draws the Chinese texts of the list.
                cbo.ItemHeight = 20;
                cbo.Margin = new Padding(3);
                panel.Controls.Add(cbo);
            }

            List<CboEntity> list = SplitValueList(row["fchrValueList"].ToString());
            if (cbo.Items.Count > 0)
            {
                cbo.Items.Clear();
            }
            foreach (CboEntity ob in list)
            {
                cbo.Items.Add(ob);
            }
            cbo.DisplayMember = "Text";
            cbo.ValueMember = "Value";
            // Finds the index of the item whose Value equals fchrValue. With values 0, 1, 2, a
            // stored "1" stops at 1, and a stored "9" reaches the last item unmatched and falls
            // back to 0. An empty list leaves -1, so nothing is selected.
            int count = -1;
            foreach (CboEntity cboE in list)
            {
                count++;
                if (cboE.Value == row["fchrValue"].ToString())
                {
                    break;
                }
                else if (count == list.Count - 1)
                {
                    count = 0;
                    break;
                }
            }
            cbo.SelectedIndex = count;
            // Parameters that may not be modified are shown disabled, and IteratorControls skips
            // disabled controls, so their values are never written back.
            cbo.Enabled = Tools.GetBoolColumnValue(row["fbitCanBeModified"].ToString()); ;
            cbo.Tag = row;
        }
        #endregion

        #region 显示TextBox控件
        /// <summary>
        /// 显示TextBox控件
        /// </summary>
        /// <param name="row">Datarow类型，参数信息集合</param>
        /// <param name="panel">FlowLayoutPanel类型，承载TextBox控件的容器</param>
        private void ShowTextBoxControl(DataRow row, FlowLayoutPanel panel)
        {
            txt = panel.Controls[row["fchrCode"].ToString()] as TextBox;
            if (txt == null)
            {
                txt = new TextBox();
                txt.BorderStyle = BorderStyle.Fixed3D;
                txt.Size = new Size(318, 20);
                txt.Name = row["fchrCode"].ToString();
                txt.Margin = new Padding(2);
                panel.Controls.Add(txt);
            }

            try
            {
                // MaxLength is the length of the second comma-separated part of fchrValueList:
                // "0,99999" gives 5. With no comma the index fails and the catch sets 10.
                txt.MaxLength = row["fchrValueList"].ToString().Split(',')[1].Length;
            }
            catch
            {
                txt.MaxLength = 10;
            }
            txt.Text = row["fchrValue"].ToString();
            txt.Enabled = Tools.GetBoolColumnValue(row["fbitCanBeModified"].ToString());
            txt.Tag = row;
        }
        #endregion

        #region 显示CheckBox控件
        /// <summary>
        /// 显示checkBox控件。
        /// </summary>
        /// <param name="row">Datarow类型，参数信息集合</param>
        /// <param name="panel">FlowLayoutPanel类型，承载CheckBox控件的容器</param>
        private void ShowCheckBoxControl(DataRow row, FlowLayoutPanel panel)
        {
            // Reused by name like the other controls; fchrValue is read as a boolean here and
            // written back as "1" or "0" on save.
            cb = panel.Controls[row["fchrCode"].ToString()] as CheckBox;
            if (cb == null)
            {
                cb = new CheckBox();
                cb.AutoSize = false;
                cb.Height = 20;
                cb.FlatStyle = FlatStyle.Standard;
                cb.Name = row["fchrCode"].ToString();
                cb.Margin = new Padding(3);
                panel.Controls.Add(cb);
            }
            cb.Enabled = Tools.GetBoolColumnValue(row["fbitCanBeModified"].ToString());
            cb.Checked = Tools.GetBoolColumnValue(row["fchrValue"].ToString());
            cb.Tag = row;
        }
        #endregion

        #region 选择控件类型
        /// <summary>
        /// 选择控件类型
        /// </summary>
        /// <param name="controlType">表示参数的数据类型</param>
        /// <param name="panel">FlowLayoutPanel类型，承载选择到的相应类型的控件的容器</param>
        /// <param name="row">Datarow类型，参数信息集合</param>
        private void ChoiseControlType(string controlType, FlowLayoutPanel panel, DataRow row)
        {
            // The type is trimmed and lowercased, so "Bool" and " bool " both give a checkbox;
            // English and Chinese type names map to the same controls.
            switch (controlType.Trim().ToLower())
            {
                case "string":
                case "字符串":
                    ShowComboBoxControl(row, panel);
                    break;
                case "int":
                case "datetime":
                case "text":
                case "数字":
                case "日期":
                    ShowTextBoxControl(row, panel);
                    break;
                case "bool":
                case "布尔":
                    ShowCheckBoxControl(row, panel);
                    break;
                // Any other type gets no control, only the label ShowParams has already added.
                default:
                    break;
            }
        }
        #endregion

        #region 分割ComboBox控件的可选值和含义的字符串
        /// <summary>
        /// 分割ComboBox控件的可选值和含义的字符串
        /// </summary>
        /// <param name="valueList">字符串，ComboBox控件的可选值和含义的组合字符串</param>
        /// <returns>泛型键值对列表</returns>
        private List<CboEntity> SplitValueList(string valueList)
        {
            // Entries are "value:text" pairs split by ';': "A:x;B:y" gives A shown as x and B as
            // y. Parts without ':' are dropped, and anything after a second ':' is ignored.
            List<CboEntity> list = new List<CboEntity>();
            list.Clear();

            string[] values = valueList.Split(';');
            for (int i = 0; i < values.Length; i++)
            {
                if (values[i].Contains(":"))
                {
                    string[] groups = values[i].Split(':');
                    CboEntity cbo = new CboEntity();
                    cbo.Value = groups[0];
                    cbo.Text = groups[1];
                    list.Add(cbo);
                }
            }
            return list;
        }
        #endregion

        #region 填充数据集

        /// <summary>
        /// 填充数据集
        /// </summary>
        private void FillDataSet()
        {
            try
            {
                // Uses the connection string under "SysConn", not SysPara.ConnectionString used by
                // the other queries.
                string m_connectionString = SysPara.GetString("SysConn");     // 读取数据库连接字符串
                // 构建数据源查询语句
                string cmdText = "SELECT * FROM viewsetting WHERE IsNull(fchrType,'') <> '' order by fchrNode, fintOrder";

                // 执行查询
                paramDS = new DataSet();
                // Rows go into a table named "param", which the Load handler and Save read; their
                // order by node and fintOrder sets their order on each tab.
                SqlAccess.FillDataset(m_connectionString, CommandType.Text, cmdText, paramDS, "param");
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }
        #endregion

        #region 遍历控件并给tag赋值
        /// <summary>
        /// Writes each enabled control's value into the DataRow in its Tag: the selected item's
        /// Value for a combo box, "1" or "0" for a checkbox, the text for a text box.
        /// </summary>
        private void IteratorControls(FlowLayoutPanel panel)
        {
            foreach (Control ctl in panel.Controls)
            {
                if (ctl is ComboBox)
                {
                    ComboBox cbo = ctl as ComboBox;
                    if (cbo.Enabled)
                    {
                        DataRow row = cbo.Tag as DataRow;
                        // After EndEdit the row is Modified while its Original version still holds
                        // the loaded value, which btnSave_Click compares against.
                        row.BeginEdit();
                        row["fchrValue"] = (cbo.SelectedItem as CboEntity).Value;
                        row.EndEdit();
                    }
                }
                if (ctl is CheckBox)
                {
                    CheckBox cb = ctl as CheckBox;
                    if (cb.Enabled)
                    {
                        DataRow row = cb.Tag as DataRow;
                        row.BeginEdit();
                        row["fchrValue"] = cb.Checked ? "1" : "0";
                        row.EndEdit();
                    }
                }
                if (ctl is TextBox)
                {
                    TextBox txt = ctl as TextBox;
                    if (txt.Enabled)
                    {
                        DataRow row = txt.Tag as DataRow;
                        row.BeginEdit();
                        row["fchrValue"] = txt.Text;
                        row.EndEdit();
                    }
                }
            }
        }
        #endregion

        /// <summary>
        /// After a click on the tab strip, shows and focuses the selected page again; guarded
        /// because no page may be selected.
        /// </summary>
        private void tab_MouseUp(object sender, MouseEventArgs e)
        {
            if (tab != null && tab.SelectedTab != null)
            {
                tab.SelectedTab.Visible = true;
                tab.SelectedTab.Focus();
            }
        }

        #region 多语
        /// <summary>
        /// Overrides the group box, refresh button and window title texts with resource strings.
        /// </summary>
        private void ApplyUIText()
        {
            this.groupBox3.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmParameter_groupBox3_Text;

            this.btnRefresh.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmParameter_btnRefresh_Text;

            this.Text = UFIDA_Retail_Management.RES_STR_CONTROL_FrmParameter_Text;
        }
        #endregion
    }
}
