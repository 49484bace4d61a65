/*
 * Shows the gift items one promotion detail offers, lets the user tick rows and set redemption
 * quantities, and keeps the remaining amount shown in TBoxMoney. The caller sets objFormRetail,
 * PromotionPloyDetailID, AllRealMoney or AllRealQuantity and optionally drLargess, then calls
 * IniForm. IniForm reads whether the detail redeems by money or by quantity, loads candidate rows
 * from procGetLargess, and drops rows whose item-range filter matches none of the receipt items.
 * It then builds the grid from an XML layout and pre-checks rows. Every checkbox click or quantity
 * edit goes through setTextBoxValue, which groups checked rows by minimum threshold, validates
 * their quantities and charges each group against the total. On OK the same check runs again, then
 * the chosen items' details go into LargessItemSet and their quantity limits into dtQuan for the
 * caller.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Xml;

using UFIDA.Retail.Business.Common.Actions;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Promotion;

using UFIDA.Retail.Utility;


namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// IsUserMoney is chosen once in IniForm and decides, in every method, which column pair is
    /// used (flotMinMoney/flotMaxMoney or flotMinQuantity/flotMaxQuantity) and which total the
    /// selection is charged against (AllRealMoney or AllRealQuantity).
    /// </summary>
    public class frmLargessSelect : System.Windows.Forms.Form
    {
        /// <summary>
        /// btnOK replaces this with a DataSet named "Root" holding a "DTDetail" table of the
        /// selected items. If OK closes with no selected row, whatever it held before is left as it
        /// is.
        /// </summary>
        public DataSet LargessItemSet = new DataSet();
        //兑赠选取后点击确认取到的数据集
        /// <summary>
        /// 赠品活动兑换明细ID
        /// </summary>
        public string PromotionPloyDetailID = "";
        /// <summary>
        /// Its columns are added by IniForm. btnOK appends one row per checked row with a nonzero
        /// quantity, holding that row's item ID, quantity and the Min/Max of the active mode.
        /// </summary>
        public DataTable dtQuan = new DataTable();//存放批量兑赠条件中每行的满足的兑换数量
        /// <summary>
        /// Set by the caller before IniForm. In money mode it is sent to procGetLargess, shown as
        /// the starting remaining amount and used as the budget that setTextBoxValue charges
        /// against.
        /// </summary>
        public double AllRealMoney;     //所有单品的满额总和
        /// <summary>
        /// The quantity-mode counterpart of AllRealMoney: sent to procGetLargess, shown and charged
        /// against only when IsUserMoney is false.
        /// </summary>
        public double AllRealQuantity;  //所有单品的满量总和
        /// <summary>
        /// Optional earlier selection to restore. InitCheck reads its fchrItemID, Min and
        /// flotQuantity columns, then sets it to null so it is applied only once.
        /// </summary>
        public DataTable drLargess;
        /// <summary>
        /// Must be set before IniForm. It supplies the VIP consumer ID for the procedure call and
        /// the ItemData table that the item-range filters are run against.
        /// </summary>
        public FormRetail objFormRetail;
        /// <summary>
        /// Starts true, so if the promotion detail query returns no row the dialog stays in money
        /// mode.
        /// </summary>
        private bool IsUserMoney = true;//表达是否按照金额兑换

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.DataGridView dgSelect;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.TextBox TBoxMoney;
        private System.Windows.Forms.Label label1;

        public frmLargessSelect()
        {						
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
            // InitializeComponent gives the buttons, label and form fixed captions. This call
            // comes after it so the resource texts overwrite those captions; IniForm later
            // replaces label1 again depending on the mode.
            this.ApplyUIText();
        }

        /// <summary>
        /// 初始化兑赠选择界面
        /// </summary>
        public void IniForm()
        {
            // VIPUsed is 1 when the receipt has a VIP consumer ID and 0 when that ID is null or
            // empty.
            int VIPUsed = string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.vipConsumerID) ? 0 : 1;
            // Adding these columns again on the same DataTable throws a duplicate-name exception,
            // so IniForm is meant to run once per dialog instance, and it must run before OK
            // because btnOK writes into these columns.
            dtQuan.Columns.Add("fchrItemID");
            dtQuan.Columns.Add("flotQuantity", typeof(double));
            dtQuan.Columns.Add("Min", typeof(double));
            dtQuan.Columns.Add("Max", typeof(double));
            this.dgSelect.AutoGenerateColumns = false;
            DiscountData objDiscountData = new DiscountData();
            string strSQL = "";
            // The ID is spliced into SQL text, so single quotes are doubled; a null ID is treated
            // as an empty string.
            string strPPDetailID = (this.PromotionPloyDetailID ?? "").Replace("'", "''");
            //判断是按金额兑换还是按数量兑换
            strSQL = string.Format(@"SELECT ftinPromotionUnitCondition FROM PromotionployDetail pd WHERE pd.fchrPPDetailID='{0}'",
                                     strPPDetailID);
            object obj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL);
            if (obj != null)
            {
                // A stored value of 1 selects money mode; any other non-null value selects
                // quantity mode.
                if (Convert.ToInt16(obj) == 1)
                {
                    this.IsUserMoney = true;
                }
                else
                {
                    this.IsUserMoney = false;
                }
            }

            if (IsUserMoney)
            {
                // Money mode passes the real money total and a fixed quantity of 1.
                strSQL = string.Format(@"EXEC dbo.procGetLargess @PPDetail='{0}',@AllItemMoney={1},@AllItemQuantity={2},@VIPUsed={3}",
                       strPPDetailID, AllRealMoney, 1, VIPUsed);
            }
            else
            {
                // Quantity mode passes -1 as the money total and the real quantity total.
                strSQL = string.Format(@"EXEC dbo.procGetLargess @PPDetail='{0}',@AllItemMoney={1},@AllItemQuantity={2},@VIPUsed={3}",
                     strPPDetailID, -1, this.AllRealQuantity, VIPUsed);
            }
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
            //去除不满足条件的行
            if (dt != null && dt.Rows.Count > 0 && dt.Columns.Contains("fchrContItemRangeSQL"))
            {
                // A row with an empty fchrContItemRangeSQL is always kept. Otherwise the range is
                // turned into a DataTable filter by FormulaResolver, and the row survives only if
                // at least one receipt item in ItemData matches it.
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    string strRange = dt.Rows[i]["fchrContItemRangeSQL"].ToString();
                    if (!strRange.Equals(""))
                    {
                        bool isExist = false;
                        DataRow[] drs = ((DataTable)this.objFormRetail.ItemData).Select(FormulaResolver.GetFormulaResolvedBy(strRange, FormulaType.Filter));
                        if (drs.Length > 0)
                        {
                            isExist = true;
                        }
                        if (!isExist)
                        {
                            // After Remove the next row moves into index i, so the index is
                            // stepped back to avoid skipping it.
                            dt.Rows.Remove(dt.Rows[i]);
                            i--;
                        }
                    }
                }
            }
            // The range column is dropped here so the loop below does not turn it into a grid
            // column.
            dt.Columns.Remove(dt.Columns["fchrContItemRangeSQL"]);
            // IniGrid hides columns according to IsUserMoney, so it has to run after the mode has
            // been read above.
            IniGrid();

            DataGridViewColumn dvc = new DataGridViewColumn();
            string Columname = "";
            int DisplayIndex = 0;
            // For each result column with no XML-defined grid column of the same lower-case name,
            // a zero-width, unsortable checkbox column bound to it is added. AutoGenerateColumns
            // is off, so without this the grid would carry only the XML columns. The name
            // comparison is lower-case because GetColumn lower-cases every XML column name.
            for (int i = 0; i < dt.Columns.Count; i++)
            {
                Columname = dt.Columns[i].ColumnName;
                if (!(dgSelect.Columns.Contains(Columname.ToLower())))
                {
                    dvc = new System.Windows.Forms.DataGridViewCheckBoxColumn();
                    dvc.HeaderText = Columname;
                    dvc.DataPropertyName = Columname;
                    dvc.SortMode = DataGridViewColumnSortMode.NotSortable;
                    dvc.Width = 0;
                    dvc.DisplayIndex = DisplayIndex;
                    this.dgSelect.Columns.Add(dvc);
                    DisplayIndex++;
                }
            }
            // This bound DataTable is also what setTextBoxValue copies and what it calls
            // AcceptChanges on.
            dgSelect.DataSource = dt;
            // Before InitCheck runs, the remaining amount shown is the full total of the active
            // mode, formatted with the system money or quantity format.
            if (IsUserMoney)
            {
                label1.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0354;
                TBoxMoney.Text = AllRealMoney.ToString(SysPara.FormatMoney());
            }
            else
            {
                label1.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0355;
                TBoxMoney.Text = AllRealQuantity.ToString(SysPara.FormatQuantity());
            }
            // InitCheck walks dgSelect.Rows, so it has to follow the DataSource binding.
            InitCheck();
        }

        /// <summary>
        /// Rebuilds the grid's columns from Ref_LargessSelect.xml under the DataPath system
        /// parameter, localised with the resource file for the UICultureName culture. The root's
        /// Caption becomes the form title, and each child of Root/Grid becomes one column through
        /// GetColumn.
        /// </summary>
        private void IniGrid()
        {
            DataGridView uctrlGrid = new DataGridView();
            DataGridViewColumn dvc = new DataGridViewColumn();

            XmlDocument dom = new XmlDocument();
            string file = String.Format("{0}\\xml\\Refer\\Ref_LargessSelect.xml", Tools.GetStringSysPara("DataPath"));
            dom.Load(file);
            Tools.ApplyXmlResource(dom, Tools.GetResFile(file, new CultureInfo(SysPara.GetString("UICultureName"))));
            System.Xml.XmlNode xmldnGrids = dom.SelectSingleNode("Root/Grid");

            this.Text = Tools.GetStringAttribute(dom.DocumentElement, "Caption");

            // Existing columns are cleared first, so after this call only XML-defined columns
            // exist until IniForm adds its extra bound columns.
            this.dgSelect.Columns.Clear();
            foreach (System.Xml.XmlNode node in xmldnGrids.ChildNodes)
            {
                dvc = GetColumn(node as System.Xml.XmlElement);
                dvc.SortMode = DataGridViewColumnSortMode.NotSortable;
                string strHidden = Tools.GetStringAttribute(node as XmlElement, "Hidden");
                // A Hidden value of "1" always hides the column. "IsMoney" hides it in quantity
                // mode and "IsQuantity" hides it in money mode, so only the active mode's
                // threshold columns are visible.
                if (strHidden.Equals("1"))
                    dvc.Visible = false;
                if (strHidden.Equals("IsMoney") && !IsUserMoney)
                {
                    dvc.Visible = false;
                }
                if (strHidden.Equals("IsQuantity") && IsUserMoney)
                {
                    dvc.Visible = false;
                }
                this.dgSelect.Columns.Add(dvc);
            }

            // With EditProgrammatically, a cell enters edit mode only when dgSelect_CellEnter
            // calls BeginEdit, which it does for columns 0 and 6.
            dgSelect.EditMode = DataGridViewEditMode.EditProgrammatically;
            dgSelect.RowHeadersVisible = false;
        }

        /// <summary>
        /// Pre-checks grid rows. If drLargess has rows, each of them re-checks the first grid row
        /// whose threshold equals its Min and whose fchrItemID matches, restores its quantity and
        /// recalculates; otherwise one default row is checked.
        /// </summary>
        private void InitCheck()
        {
            if (drLargess != null && drLargess.Rows.Count > 0)
            {
                for (int i = 0; i < drLargess.Rows.Count; i++)
                {
                    for (int j = 0; j < dgSelect.Rows.Count; j++)
                    {
                        if (IsUserMoney)
                        {
                            // Matching needs both the active mode's minimum threshold and the item
                            // ID. The break stops at the first match, so each drLargess row
                            // restores at most one grid row.
                            if (Convert.ToDouble(dgSelect.Rows[j].Cells["flotMinMoney"].Value) == Convert.ToDouble(drLargess.Rows[i]["Min"])
                                && dgSelect.Rows[j].Cells["fchrItemID"].Value.ToString().Equals(drLargess.Rows[i]["fchrItemID"].ToString()))
                            {
                                dgSelect.Rows[j].Cells["fbitCheckBox"].Value = true;
                                dgSelect.Rows[j].Cells["flotRealQuantity"].Value = drLargess.Rows[i]["flotQuantity"];
                                // Passing column 0 makes setTextBoxValue re-read the checkbox just
                                // set, fill in a quantity if it is blank or 0, and refresh
                                // TBoxMoney after each restored row.
                                setTextBoxValue(j, 0);
                                break;
                            }
                        }
                        else
                        {
                            if (Convert.ToDouble(dgSelect.Rows[j].Cells["flotMinQuantity"].Value) == Convert.ToDouble(drLargess.Rows[i]["Min"])
                               && dgSelect.Rows[j].Cells["fchrItemID"].Value.ToString().Equals(drLargess.Rows[i]["fchrItemID"].ToString()))
                            {
                                dgSelect.Rows[j].Cells["fbitCheckBox"].Value = true;
                                dgSelect.Rows[j].Cells["flotRealQuantity"].Value = drLargess.Rows[i]["flotQuantity"];
                                setTextBoxValue(j, 0);
                                break;
                            }
                        }
                    }
                }
                // The restore branch returns here, so the default check below does not run when an
                // earlier selection was restored.
                drLargess = null;
                return;
            }
            // Rows are scanned from the last to the first, and only the first row found whose
            // minimum fits the total is checked. Example: thresholds 100, 200, 300 in grid order
            // with AllRealMoney 250 — 300 is skipped, 200 is checked, and the loop stops. If no
            // threshold fits, nothing is checked.
            for (int i = (int)dgSelect.Rows.Count - 1; i >= 0; i--)
            {
                if (IsUserMoney)
                {
                    if (Convert.ToDouble(dgSelect.Rows[i].Cells["flotMinMoney"].Value) <= AllRealMoney)
                    {
                        dgSelect.Rows[i].Cells["fbitCheckBox"].Value = true;
                        setTextBoxValue(i, 0);
                        return;
                    }
                }
                else
                {
                    if (Convert.ToDouble(dgSelect.Rows[i].Cells["flotMinQuantity"].Value) <= AllRealQuantity)
                    {
                        dgSelect.Rows[i].Cells["fbitCheckBox"].Value = true;
                        setTextBoxValue(i, 0);
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Builds one grid column from an XML element. ControlType, Caption, Desc, Width, Align and
        /// Format attributes decide its kind, header, bound field, width, alignment and display
        /// format.
        /// </summary>
        private DataGridViewColumn GetColumn(System.Xml.XmlElement element)
        {
            System.Windows.Forms.DataGridViewColumn dvc = new System.Windows.Forms.DataGridViewColumn();
            DataGridViewCellStyle dg_style = new DataGridViewCellStyle();
            // "C" gives a checkbox column; "T" and any other value give a text column.
            switch (Tools.GetStringAttribute(element, "ControlType"))
            {
                case "C":
                    dvc = new System.Windows.Forms.DataGridViewCheckBoxColumn();
                   break;
                case "T":
                    dvc = new System.Windows.Forms.DataGridViewTextBoxColumn();
                    break;
                default:
                    dvc = new System.Windows.Forms.DataGridViewTextBoxColumn();
                    break;
            }
            dvc.HeaderText = Tools.GetStringAttribute(element, "Caption");
            dvc.DataPropertyName = Tools.GetStringAttribute(element, "Desc");
            // The column name is the lower-cased Desc. IniForm relies on this when it checks
            // whether a result column already has a grid column.
            dvc.Name = dvc.DataPropertyName.ToLower();
            dvc.Width = Tools.GetIntAttribute(element, "Width");			

            string strAlign = Tools.GetStringAttribute(element, "Align");
            // Left alignment is the default, so an Align value other than L, R or C keeps it.
            dg_style.Alignment = DataGridViewContentAlignment.MiddleLeft;
            switch (strAlign)
            {
                case "L":
                    dg_style.Alignment = DataGridViewContentAlignment.MiddleLeft;
                    break;
                case "R":
                    dg_style.Alignment = DataGridViewContentAlignment.MiddleRight;
                    break;
                case "C":
                    dg_style.Alignment = DataGridViewContentAlignment.MiddleCenter;
                    break;
                default:
                    break;
            }

            string strFormat = Tools.GetStringAttribute(element, "Format");
            // Q, M, D and T pick the system quantity, money, date and date-time formats. Any other
            // value leaves the cell style with no format.
            switch (strFormat)
            {
                case "Q":
                    dg_style.Format = SysPara.FormatQuantity();
                    break;
                case "M":
                    dg_style.Format = SysPara.FormatMoney();					
                    break;
                case "D":
                    dg_style.Format = SysPara.FormatDate();					
                    break;
                case "T":
                    dg_style.Format = SysPara.FormatDateTime();					
                    break;
                default:
                    break;
            }
            dvc.DefaultCellStyle = dg_style;

            return dvc;
        }

        /// <summary>
        /// Selects the row of the current cell. It opens edit mode for columns 0 and 6, the two
        /// columns setTextBoxValue handles as the checkbox and the flotRealQuantity entry.
        /// </summary>
        private void dgSelect_CellEnter(object sender, DataGridViewCellEventArgs e)
        {
            if (dgSelect.Rows == null)
            {
                return;
            }
            if (dgSelect.CurrentRow == null)
            {
                return;
            }
            dgSelect.Rows[dgSelect.CurrentRow.Index].Selected = true;
            if (e.ColumnIndex == 6 || e.ColumnIndex == 0)
            {
                dgSelect.BeginEdit(true);
            }
        }

        private void dgSelect_CellLeave(object sender, DataGridViewCellEventArgs e)
        {
        }

        /// <summary>
        /// Gives the text box used to edit a cell a 3D border. Checkbox cells produce no TextBox,
        /// so they are left as they are.
        /// </summary>
        private void dgSelect_EditingControlShowing(object sender, DataGridViewEditingControlShowingEventArgs e)
        {
            TextBox txt = e.Control as TextBox;
            if (txt != null)
            {
                txt.BorderStyle = BorderStyle.Fixed3D;
            }
        }

        /// <summary>
        /// Recalculates and validates the selection, refuses a negative remaining amount, then
        /// loads the details of every checked item with a nonzero quantity into LargessItemSet and
        /// closes with OK.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            // Re-running the calculation with row 0 and column 0 re-applies row 0's checkbox state
            // and recomputes every group. A false result means a warning was already shown, so the
            // dialog stays open.
            bool isLargess = setTextBoxValue(0, 0);
            if (!isLargess)
            {
                return;
            }
            // TBoxMoney holds the remaining amount written by setTextBoxValue; a negative value
            // shows a mode-specific warning and keeps the dialog open.
            if (Convert.ToDouble(TBoxMoney.Text) < 0)
            {
                if (IsUserMoney)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0356);
                }
                else
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0357);
                }
                return;
            }

            string Str = string.Empty;
            
            //组合存储过程中需要返回的列
            string strRefParam = string.Format(@"SELECT * FROM ReferSet WITH(NOLOCK)  WHERE fchrReferName='{0}';SELECT * FROM ReferSets WITH(NOLOCK)  WHERE fchrReferName='{0}'", "ItemForSale");
            // This uses the SysConn system parameter, not SysPara.ConnectionString as IniForm
            // does. The first result table gives the source table name and the second gives the
            // field list, both for the "ItemForSale" refer.
            using (SqlConnection connection = new SqlConnection(Tools.GetStringSysPara("SysConn")))
            {
                DataSet DtRef = SqlAccess.ExecuteDataset(connection, CommandType.Text, strRefParam);
                StringBuilder objFields = new StringBuilder();
                // Str is empty only for the first field, so the list has no leading comma.
                // Example: fields A and B with descriptions X and Y give "A AS X,B AS Y".
                foreach (DataRow dr in DtRef.Tables[1].Rows)
                {
                    objFields.AppendFormat("{0}{1} AS {2}", Str, dr["fchrFieldName"], dr["fchrDescription"]);
                    if (Str == string.Empty)
                    {
                        Str = ",";
                    }
                }

                string itemIDs = "";
                #region 找出满足选择的兑换方式的primakey：itemid

                // A row is taken only if it is checked and its flotRealQuantity is not 0. Its ID
                // goes into a quoted, comma-separated list, and its limits go into dtQuan.
                for (int i = 0; i < dgSelect.Rows.Count; i++)
                {
                    if (Convert.ToBoolean(dgSelect.Rows[i].Cells["fbitCheckBox"].Value)
                        && Convert.ToDouble(dgSelect.Rows[i].Cells["flotRealQuantity"].Value) != 0)
                    {
                        //只要被选中，且兑换数量不为0的行

                        if (itemIDs.Equals(""))
                        {
                            // Each ID is quoted and its single quotes doubled because the list is
                            // spliced into the IN clause below.
                            itemIDs += "'" + dgSelect.Rows[i].Cells["fchrItemID"].Value.ToString().Replace("'", "''") + "'";
                        }
                        else
                        {
                            itemIDs += ",'" + dgSelect.Rows[i].Cells["fchrItemID"].Value.ToString().Replace("'", "''") + "'";

                        }
                        //批量兑赠数量复核
                        DataRow dtQuanRow = dtQuan.NewRow();
                        dtQuanRow["fchrItemID"] = dgSelect.Rows[i].Cells["fchrItemID"].Value.ToString();
                        dtQuanRow["flotQuantity"] = Convert.ToDouble(dgSelect.Rows[i].Cells["flotRealQuantity"].Value);
                        // Min and Max come from the active mode's column pair. A blank Max cell is
                        // stored as -1.
                        if (IsUserMoney)
                        {
                            dtQuanRow["Min"] = Convert.ToDouble(dgSelect.Rows[i].Cells["flotMinMoney"].Value);
                            if (!dgSelect.Rows[i].Cells["flotMaxMoney"].Value.ToString().Equals(""))
                            {
                                dtQuanRow["Max"] = Convert.ToDouble(dgSelect.Rows[i].Cells["flotMaxMoney"].Value);
                            }
                            else
                            {
                                dtQuanRow["Max"] = -1; //-1:不限制
                            }

                        }
                        else
                        {
                            dtQuanRow["Min"] = Convert.ToDouble(dgSelect.Rows[i].Cells["flotMinQuantity"].Value);
                            if (!dgSelect.Rows[i].Cells["flotMaxQuantity"].Value.ToString().Equals(""))
                            {
                                dtQuanRow["Max"] = Convert.ToDouble(dgSelect.Rows[i].Cells["flotMaxQuantity"].Value);
                            }
                            else
                            {
                                dtQuanRow["Max"] = -1; //-1:不限制
                            }

                        }
                        dtQuan.Rows.Add(dtQuanRow);
                    }
                }
                
                #endregion

                #region 找出满足primary key的行从详细赠品信息中筛选出来

                // With no qualifying row there is nothing to look up, so the dialog closes with OK
                // without querying.
                if (itemIDs == null || itemIDs.Equals(""))
                {
                    this.DialogResult = DialogResult.OK;
                    this.Close();
                    return;
                }
                else
                {
                    // The table name comes from the first row of the ReferSet result, so that
                    // result must have at least one row.
                    strRefParam = string.Format(@"SELECT {0} FROM {1} WITH(NOLOCK) WHERE fchrItemID in ({2})", objFields, DtRef.Tables[0].Rows[0]["fchrTableName"], itemIDs);
                    LargessItemSet = new DataSet("Root");

                    SqlAccess.FillDataset(connection, CommandType.Text, strRefParam, LargessItemSet, "DTDetail");
                    // If none of the IDs is found, a warning is shown and the dialog stays open.
                    // LargessItemSet has already been replaced by the empty result at this point.
                    if (LargessItemSet.Tables["DTDetail"].Rows.Count <= 0)
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0358);
                        return;
                    }
                }
                #endregion
            }
            //将需要的字段数据返回


            this.DialogResult = DialogResult.OK;
            this.Close();
        }


        /// <summary>
        /// A click on a checkbox in column 0 recalculates right away, so TBoxMoney follows each
        /// tick and untick.
        /// </summary>
        private void dgSelect_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            if (e.ColumnIndex == 0)
            {
                setTextBoxValue(e.RowIndex, e.ColumnIndex);
            }
        }
        /// <summary>
        /// 根据所选赠品类型计算所剩金额、数量--计算完毕返回, true = 成功, false = 失败
        /// </summary>
        /// <param name="RowIndex"></param>
        /// <param name="ColIndex"></param>
        /// <returns></returns>
        private bool setTextBoxValue(int RowIndex, int ColIndex)
        {
            // Works on a copy of the bound table so it can hold the pending checkbox and quantity
            // values for the Select and Compute calls below. Each change is also written to the
            // grid cell itself.
            DataTable con = (dgSelect.DataSource as DataTable).Copy();
            if (ColIndex == 0)
            {
                // During a click the new state is only in EditedFormattedValue. The edited state
                // wins when it differs from the stored one; otherwise the stored state is kept.
                bool oldValue = Convert.ToBoolean(dgSelect.Rows[RowIndex].Cells["fbitCheckBox"].FormattedValue);
                bool newValue = Convert.ToBoolean(dgSelect.Rows[RowIndex].Cells["fbitCheckBox"].EditedFormattedValue);
                bool isCheck = false;
                if (oldValue != newValue)
                {
                    isCheck = newValue;
                }
                else
                {
                    isCheck = oldValue;
                }

                dgSelect.Rows[RowIndex].Cells["fbitCheckBox"].Value = isCheck;
                con.Rows[RowIndex]["fbitCheckBox"] = isCheck;
                if (isCheck)
                {
                    // A newly checked row with a blank or 0 quantity gets its flotQuantity, the
                    // quantity of one redemption, as the default.
                    if (dgSelect.Rows[RowIndex].Cells["flotRealQuantity"].Value.ToString().Equals("")
                        || dgSelect.Rows[RowIndex].Cells["flotRealQuantity"].Value.ToString().Equals("0"))
                    {
                        dgSelect.Rows[RowIndex].Cells["flotRealQuantity"].Value = dgSelect.Rows[RowIndex].Cells["flotQuantity"].Value;
                        con.Rows[RowIndex]["flotRealQuantity"] = dgSelect.Rows[RowIndex].Cells["flotQuantity"].Value;
                    }
                }
                //选中时如果兑赠数量不为空或不为0则不将兑赠数量设为默认值
                if (isCheck)
                {
                    if (!dgSelect.Rows[RowIndex].Cells["flotRealQuantity"].Value.ToString().Equals("")
                     && !dgSelect.Rows[RowIndex].Cells["flotRealQuantity"].Value.ToString().Equals("0"))
                    {
                        con.Rows[RowIndex]["flotRealQuantity"] = dgSelect.Rows[RowIndex].Cells["flotRealQuantity"].Value;
                    }
                }
                if (!isCheck)//如果未选中则将兑赠数量变为0
                {
                    dgSelect.Rows[RowIndex].Cells["flotRealQuantity"].Value = 0;
                    con.Rows[RowIndex]["flotRealQuantity"] = 0;
                }
                (dgSelect.DataSource as DataTable).AcceptChanges();
            }

            // For a quantity edit the typed text is parsed and written to the cell and the copy. A
            // value that cannot be parsed is logged, warned about and cancelled, and the method
            // returns false before any total is computed.
            if (ColIndex == 6)
            {
                try
                {
                    double RealQuantity;
                    RealQuantity = Convert.ToDouble(dgSelect.CurrentRow.Cells["flotRealQuantity"].EditedFormattedValue);

                    //表格赋值
                    dgSelect.CurrentRow.Cells["flotRealQuantity"].Value = RealQuantity;
                    con.Rows[RowIndex]["flotRealQuantity"] = RealQuantity;
                }
                catch (Exception ex)
                {
                    UFIDA.Retail.Utility.Logger.WriteLine("dgSelect_CellLeave:" + ex.ToString());
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0359);
                    this.dgSelect.CancelEdit();
                    return false;
                }
            }
            // sumText gathers the amount charged by all checked groups. isUseUp becomes true once
            // the charge has reached or passed the total, and changes how later groups are
            // charged.
            double sumText = 0;
            bool isUseUp = false;//用来判断兑换的金额或者数量，是否已经使用完了
            //按金额兑赠
            if (this.IsUserMoney)
            {
                #region 按金额兑赠
                DataTable dtTemp = new DataTable();
                dtTemp = con.Clone();
                // Groups the checked rows by flotMinMoney: each threshold's checked quantities are
                // summed and checked, and one summary row per threshold goes into dtTemp.
                for (int i = 0; i < dgSelect.Rows.Count; i++)
                {
                    double dmin = Convert.ToDouble(dgSelect.Rows[i].Cells["flotMinMoney"].Value);
                    double dnum = Convert.ToDouble(dgSelect.Rows[i].Cells["flotQuantity"].Value);
                    DataRow[] drMin = con.Select(string.Format("flotMinMoney={0} and fbitCheckBox=true",dmin));
                    if (drMin.Length > 0)
                    {
                        //获取兑赠数量和相等于最小条件的兑赠数量
                        double rqSum = Convert.ToDouble(con.Compute("sum(flotRealQuantity)", string.Format("flotMinMoney={0} and fbitCheckBox=true", dmin)));
                        // A group's summed quantity must be 0 or a whole multiple of flotQuantity
                        // that is at least flotQuantity. Example: flotQuantity 2 with checked
                        // quantities 1 and 3 gives 4, which passes; 1 and 2 gives 3, which is
                        // rejected.
                        if (rqSum != 0 && (rqSum < dnum || rqSum % dnum != 0))
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0360);
                            return false;
                        }
                        //判断临时表中是否存在此行数据
                        if (dtTemp.Select(string.Format("flotMinMoney={0}", dmin)).Length <= 0)
                        {
                            DataRow dr = dtTemp.NewRow();
                            dr["fbitCheckBox"] = true;
                            dr["flotMinMoney"] = dgSelect.Rows[i].Cells["flotMinMoney"].Value;
                            dr["flotMaxMoney"] = dgSelect.Rows[i].Cells["flotMaxMoney"].Value;
                            dr["flotQuantity"] = dgSelect.Rows[i].Cells["flotQuantity"].Value;
                            dr["flotRealQuantity"] = rqSum;
                            dtTemp.Rows.InsertAt(dr, dtTemp.Rows.Count);
                        }
                    }
                }
                //依次到临时表中取数据
                for (int i = 0; i < dtTemp.Rows.Count; i++)
                {
                    bool isCheck = Convert.ToBoolean(dtTemp.Rows[i]["fbitCheckBox"]);
                    if (isCheck)
                    {
                        double minMoney = Convert.ToDouble(dtTemp.Rows[i]["flotMinMoney"]);
                        double maxMoney = 0;
                        if (dtTemp.Rows[i]["flotMaxMoney"].ToString().Equals(""))
                        {
                            // A blank max falls back to the min, so such a group costs exactly its
                            // threshold per redemption.
                            maxMoney = minMoney;
                        }
                        else
                        {
                            maxMoney = Convert.ToDouble(dtTemp.Rows[i]["flotMaxMoney"]);
                        }
                        double num = Convert.ToDouble(dtTemp.Rows[i]["flotQuantity"]);//兑换方式所条件的数量
                        double MustnUseUP = Convert.ToDouble(dtTemp.Rows[i]["flotRealQuantity"]);//兑换方式兑换数量
                        // A group whose summed quantity is 0 adds nothing to the charge.
                        if (MustnUseUP != 0)
                        {
                            if (MustnUseUP <= num)
                            {
                                if (isUseUp)
                                {
                                    // Counting a zero minimum as 1 makes any group charged after
                                    // the total is used up push the remainder below zero.
                                    if (minMoney == 0)
                                    {
                                        sumText += 1;
                                    }
                                    else
                                    {
                                        sumText += minMoney;
                                    }
                                }
                                else
                                {
                                    sumText += maxMoney;
                                }
                            }
                            else
                            {
                                //计算使用几次兑换方式
                                int UseTimes = Convert.ToInt16(Math.Round(MustnUseUP / num, 0));
                                if (MustnUseUP % num != 0)
                                {
                                    UseTimes++;
                                }
                                if (isUseUp)
                                {
                                    if (minMoney == 0)
                                    {
                                        sumText += (UseTimes - 1) * maxMoney + 1;
                                    }
                                    else
                                    {
                                        sumText += (UseTimes - 1) * maxMoney + minMoney;
                                    }
                                }
                                else
                                {
                                    sumText += UseTimes * maxMoney;
                                }
                            }
                            // On the first overshoot, the last redemption may be charged at its
                            // min instead of its max. Example: total 250, first group max 150,
                            // second group min 100 max 150 with one redemption: sum 300, 300 − 50
                            // ≤ 250, so the sum is clamped to 250 and the remainder becomes 0.
                            if (!isUseUp)
                            {
                                if ((AllRealMoney - sumText) < 0)
                                {
                                    double diffMoney = maxMoney - minMoney;
                                    if (sumText - diffMoney <= AllRealMoney)
                                    {
                                        sumText = AllRealMoney;
                                        isUseUp = true;
                                    }
                                    else if ((AllRealMoney - sumText) != 0)
                                    {
                                        // If even the min price leaves the sum over the total, the
                                        // charge becomes the total plus what is left over.
                                        // Example: total 250, first group 150, then min 200 max
                                        // 300 with one redemption: sum 450, over 200, rest 200 −
                                        // 300 + 200 = 100, so sumText is 350 and the remainder is
                                        // −100.
                                        double overMoney = sumText - AllRealMoney;
                                        double restMoney = overMoney - maxMoney + minMoney;
                                        sumText = AllRealMoney + restMoney;
                                        isUseUp = true;
                                    }
                                }
                            }
                        }
                    }
                }
                // The remaining amount is shown even when it is negative, and a negative value
                // then triggers the warning and a false return.
                double dbThisMoney = AllRealMoney - sumText;
                TBoxMoney.Text = (AllRealMoney - sumText).ToString(SysPara.FormatMoney()); //更新界面剩余兑赠总额
                if (dbThisMoney < 0)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0361);
                    return false;
                }
                #endregion
            }
            else //按数量兑赠
            {
                #region 按数量兑赠
                //每行的兑赠选中与否有三种情况
                DataTable dtTemp = new DataTable();
                // The same grouping, validation and charging as money mode, using the
                // flotMinQuantity/flotMaxQuantity columns and AllRealQuantity as the budget.
                dtTemp = con.Clone();
                //算出和相等最小数量的兑赠数量
                for (int i = 0; i < dgSelect.Rows.Count; i++)
                {
                    double dmin = Convert.ToDouble(dgSelect.Rows[i].Cells["flotMinQuantity"].Value);
                    double dnum = Convert.ToDouble(dgSelect.Rows[i].Cells["flotQuantity"].Value);
                    DataRow[] drMin = con.Select(string.Format("flotMinQuantity={0} and fbitCheckBox=true", dmin));
                    if (drMin.Length > 0)
                    {
                        //获取兑赠数量和相等于最小条件的兑赠数量
                        double rqSum = Convert.ToDouble(con.Compute("sum(flotRealQuantity)", string.Format("flotMinQuantity={0} and fbitCheckBox=true", dmin)));
                        // Example: flotQuantity 1 makes any whole summed quantity valid, while
                        // flotQuantity 3 with a summed quantity of 4 is rejected.
                        if (rqSum != 0 && (rqSum < dnum || rqSum % dnum != 0))
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0360);
                            return false;
                        }

                        //判断临时表中是否存在此行数据
                        if (dtTemp.Select(string.Format("flotMinQuantity={0}", dmin)).Length <= 0)
                        {
                            DataRow dr = dtTemp.NewRow();
                            dr["fbitCheckBox"] = true;
                            dr["flotMinQuantity"] = dgSelect.Rows[i].Cells["flotMinQuantity"].Value;
                            dr["flotMaxQuantity"] = dgSelect.Rows[i].Cells["flotMaxQuantity"].Value;
                            dr["flotQuantity"] = dgSelect.Rows[i].Cells["flotQuantity"].Value;
                            dr["flotRealQuantity"] = rqSum;
                            dtTemp.Rows.InsertAt(dr, dtTemp.Rows.Count);
                        }

                    }
                }
                //依次到临时表中取数据
                for (int i = 0; i < dtTemp.Rows.Count; i++)
                {
                    bool isCheck = Convert.ToBoolean(dtTemp.Rows[i]["fbitCheckBox"]);
                    if (isCheck)
                    {

                        double minQuantity = Convert.ToDouble(dtTemp.Rows[i]["flotMinQuantity"]);
                        double maxQuantity = 0;
                        if (dtTemp.Rows[i]["flotMaxQuantity"].ToString().Equals(""))
                        {
                            maxQuantity = minQuantity;
                        }
                        else
                        {
                            maxQuantity = Convert.ToDouble(dtTemp.Rows[i]["flotMaxQuantity"]);
                        }
                        double num = Convert.ToDouble(dtTemp.Rows[i]["flotQuantity"]);//兑换方式所条件的数量
                        double MustnUseUP = Convert.ToDouble(dtTemp.Rows[i]["flotRealQuantity"]);//兑换方式兑换数量
                        if (MustnUseUP != 0)
                        {
                            if (MustnUseUP <= num)
                            {
                                if (isUseUp)
                                {
                                    if (minQuantity == 0)
                                    {
                                        sumText += 1;
                                    }
                                    else
                                    {
                                        sumText += minQuantity;
                                    }
                                }
                                else
                                {
                                    sumText += maxQuantity;
                                }
                            }
                            else
                            {
                                //计算使用几次兑换方式
                                int UseTimes = Convert.ToInt16(Math.Round(MustnUseUP / num, 0));
                                if (MustnUseUP % num != 0)
                                {
                                    UseTimes++;
                                }
                                if (isUseUp)
                                {
                                    if (minQuantity == 0)
                                    {
                                        sumText += (UseTimes - 1) * maxQuantity + 1;
                                    }
                                    else
                                    {
                                        sumText += (UseTimes - 1) * maxQuantity + minQuantity;
                                    }
                                }
                                else
                                {
                                    sumText += UseTimes * maxQuantity;
                                }
                            }
                            // Example: AllRealQuantity 10, a group with min 6 max 8 and one
                            // redemption: sum 8, no overshoot. A second group min 4 max 4 brings
                            // it to 12; 12 − 0 > 10, so sumText becomes 10 + (2 − 4 + 4) = 12 and
                            // the remainder −2 is refused.
                            if (!isUseUp)
                            {
                                if ((AllRealQuantity - sumText) < 0)
                                {
                                    double diffQuantity = maxQuantity - minQuantity;
                                    if (sumText - diffQuantity <= AllRealQuantity)
                                    {
                                        sumText = AllRealQuantity;
                                        isUseUp = true;
                                    }
                                    else if ((AllRealQuantity - sumText) != 0)
                                    {
                                        double overQuantity = sumText - AllRealQuantity;
                                        double restQuantity = overQuantity - maxQuantity + minQuantity;
                                        sumText = AllRealQuantity + restQuantity;
                                        isUseUp = true;
                                    }
                                }
                            }
                        }
                    }
                }
                // The remaining quantity is written back to the same text box, formatted as a
                // quantity.
                double dbThisQuantity = AllRealQuantity - sumText;
                TBoxMoney.Text = (AllRealQuantity - sumText).ToString(SysPara.FormatQuantity()); //更新界面剩余兑赠总额
                if (dbThisQuantity < 0)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0362);
                    return false;
                }
                #endregion
            }
            return true;
        }


        /// <summary>
        /// After a quantity cell in column 6 leaves edit mode, the totals are recomputed from the
        /// new value.
        /// </summary>
        private void dgSelect_CellEndEdit(object sender, DataGridViewCellEventArgs e)
        {
            if (e.ColumnIndex == 6)
            {
                setTextBoxValue(e.RowIndex, e.ColumnIndex);
            }
        }

        /// <summary>
        /// Checks that the text typed into the quantity column parses as both a double and a
        /// decimal. On failure it logs the exception, warns and cancels the edit, so the cell keeps
        /// its previous value.
        /// </summary>
        private void dgSelect_CellValidating(object sender, DataGridViewCellValidatingEventArgs e)
        {
            if (e.ColumnIndex == 6)
            {
                try
                {
                    Convert.ToDouble(dgSelect.CurrentRow.Cells["flotRealQuantity"].EditedFormattedValue);
                    Convert.ToDecimal(dgSelect.CurrentRow.Cells["flotRealQuantity"].EditedFormattedValue);
                }
                catch (Exception ex)
                {
                    UFIDA.Retail.Utility.Logger.WriteLine(ex.ToString());
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0363);
                    this.dgSelect.CancelEdit();
                }
            }
        }

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // components is disposed only on an explicit dispose, not when called from a
            // finalizer.
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmLargessSelect));
            this.dgSelect = new System.Windows.Forms.DataGridView();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnOK = new System.Windows.Forms.Button();
            this.TBoxMoney = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.dgSelect)).BeginInit();
            this.SuspendLayout();
            // 
            // dgSelect
            // 
            this.dgSelect.AllowUserToAddRows = false;
            this.dgSelect.AllowUserToDeleteRows = false;
            this.dgSelect.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgSelect.Location = new System.Drawing.Point(12, 47);
            this.dgSelect.MultiSelect = false;
            this.dgSelect.Name = "dgSelect";
            this.dgSelect.RowTemplate.Height = 23;
            this.dgSelect.Size = new System.Drawing.Size(611, 268);
            this.dgSelect.TabIndex = 0;
            this.dgSelect.CellLeave += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgSelect_CellLeave);
            this.dgSelect.CellValidating += new System.Windows.Forms.DataGridViewCellValidatingEventHandler(this.dgSelect_CellValidating);
            this.dgSelect.CellEndEdit += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgSelect_CellEndEdit);
            this.dgSelect.EditingControlShowing += new System.Windows.Forms.DataGridViewEditingControlShowingEventHandler(this.dgSelect_EditingControlShowing);
            this.dgSelect.CellEnter += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgSelect_CellEnter);
            this.dgSelect.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgSelect_CellContentClick);
            // 
            // groupBox1
            // 
            this.groupBox1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBox1.Location = new System.Drawing.Point(2, 321);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(672, 5);
            this.groupBox1.TabIndex = 27;
            this.groupBox1.TabStop = false;
            // 
            // btnCancel
            // 
            this.btnCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnCancel.Image = ((System.Drawing.Image)(resources.GetObject("btnCancel.Image")));
            this.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.btnCancel.Location = new System.Drawing.Point(543, 332);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(80, 28);
            this.btnCancel.TabIndex = 26;
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // btnOK
            // 
            this.btnOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnOK.Image = ((System.Drawing.Image)(resources.GetObject("btnOK.Image")));
            this.btnOK.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.btnOK.Location = new System.Drawing.Point(457, 332);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(80, 28);
            this.btnOK.TabIndex = 25;
            this.btnOK.Text = "确认(&O)";
            this.btnOK.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // TBoxMoney
            // 
            this.TBoxMoney.Enabled = false;
            this.TBoxMoney.Location = new System.Drawing.Point(523, 12);
            this.TBoxMoney.Name = "TBoxMoney";
            this.TBoxMoney.Size = new System.Drawing.Size(100, 21);
            this.TBoxMoney.TabIndex = 28;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(440, 15);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(77, 12);
            this.label1.TabIndex = 29;
            this.label1.Text = "剩余兑换金额";
            // 
            // frmLargessSelect
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(635, 370);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.TBoxMoney);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.dgSelect);
            this.Name = "frmLargessSelect";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "frmLargessSelect";
            ((System.ComponentModel.ISupportInitialize)(this.dgSelect)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

        /// <summary>
        /// Replaces the designer's fixed captions with resource strings. Called from the
        /// constructor right after InitializeComponent.
        /// </summary>
        private void ApplyUIText()
        {
            this.btnCancel.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmLargessSelect_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmLargessSelect_btnOK_Text;
            this.label1.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmLargessSelect_label1_Text;
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmLargessSelect_Text;

        }

    }
}
