/*
 * Modal lookup dialog that queries material stock-out vouchers by date range, item category and
 * item, and appends the grouped result rows to the detail grid of the calling form. ShowForm opens
 * it, hands it the requirement date and the call arguments, and makes sure the caller has a hidden
 * label whose Hashtable Tag holds the last query conditions. btnOK_Click validates the input,
 * builds and runs one aggregate SQL query, passes the rows to BindData, writes the range back to
 * the caller and saves the conditions into that Hashtable. FrmRequireConsultStuff_Shown reads the
 * same Hashtable back into the controls, and CheckDataGrid is a separate check on the caller's
 * detail table.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Xml;

using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Business.Common;

namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// 			参照材料出库选择界面
    /// </summary>
    public class FrmRequireConsultStuff : Form
    {
        private IContainer components;
        private ExDatePickerRang exDatePickerRang1;
        private RefControl CtrlItemType;
        private RefControl CtlItemName;
        private Button btnCancel;
        private Button btnOK;
        /// <summary>
        /// Requirement date copied from the caller's fdtmTempRequireDate picker by ShowForm; when
        /// it is null, btnOK_Click leaves the lunar columns out of the query.
        /// </summary>
        public string strRequireDate;
        /// <summary>
        /// Form that called ShowForm and holds the hidden QueryInfoStuff label; only ShowForm
        /// assigns it, and btnOK_Click and the Shown handler read it without a null check.
        /// </summary>
        private Form objMainFrom;

        /// <summary>
        /// Disposes the designer component container, then lets the base Form release its own
        /// resources.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout; the literal captions, tooltips and button texts set here are later
        /// replaced by ApplyUIText.
        /// </summary>
        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(FrmRequireConsultStuff));
            this.exDatePickerRang1 = new ExDatePickerRang();
            this.CtrlItemType = new RefControl();
            this.CtlItemName = new RefControl();
            this.btnCancel = new Button();
            this.btnOK = new Button();
            base.SuspendLayout();
            this.exDatePickerRang1.Caption = "日期范围:";
            this.exDatePickerRang1.ControlValue = "2008-11-22{##}2008-11-30";
            this.exDatePickerRang1.DateFormat = "yyyy-MM-dd";
            this.exDatePickerRang1.EnableControl = "True";
            this.exDatePickerRang1.Location = new Point(0x1c, 70);
            this.exDatePickerRang1.Name = "exDatePickerRang1";
            this.exDatePickerRang1.QueryValue = "2008-11-22{##}2008-11-30";
            this.exDatePickerRang1.ReturnValueFormat = "";
            this.exDatePickerRang1.Size = new Size(0x13c, 0x15);
            this.exDatePickerRang1.TabIndex = 0;
            this.exDatePickerRang1.TextMaxLen = "";
            this.exDatePickerRang1.ToolTips = "日期范围:";
            this.CtrlItemType.AllowExclude = false;
            this.CtrlItemType.AllowNull = false;
            this.CtrlItemType.AlwaysShowSelForm = false;
            this.CtrlItemType.AutoCaptionWidth = false;
            this.CtrlItemType.AutoTrim = true;
            this.CtrlItemType.BackText = "";
            this.CtrlItemType.Caption = "商品类别:";
            this.CtrlItemType.ClearTextWhenLeave = "true";
            this.CtrlItemType.ColSpan = 1;
            this.CtrlItemType.ControlValue = "";
            this.CtrlItemType.CustomDataGridDoubleClick = false;
            this.CtrlItemType.CustomSQL = null;
            this.CtrlItemType.CustomWhereCondition = null;
            this.CtrlItemType.EnableControl = "True";
            this.CtrlItemType.FillControlOnTextLeave = true;
            this.CtrlItemType.FocusOnFilter = false;
            this.CtrlItemType.Format = null;
            this.CtrlItemType.FormatType = null;
            this.CtrlItemType.IgnoreTextChange = false;
            this.CtrlItemType.InincludedSQL = "";
            this.CtrlItemType.InitControlValueSQL = null;
            this.CtrlItemType.IsExclude = false;
            this.CtrlItemType.IsGetNameByID = false;
            this.CtrlItemType.IsShowType = false;
            this.CtrlItemType.LMark = "";
            this.CtrlItemType.Location = new Point(0x1c, 0x10);
            this.CtrlItemType.MaxSelectCount = 0x7fffffff;
            this.CtrlItemType.MultiSelect = 0;
            this.CtrlItemType.Name = "CtrlItemType";
            this.CtrlItemType.Operator = "";
            this.CtrlItemType.PageNumber = null;
            this.CtrlItemType.ParentCondition = "";
            this.CtrlItemType.ParserParentCondition = "";
            this.CtrlItemType.QueryValue = "{##}{##}";
            this.CtrlItemType.RefID = "";
            this.CtrlItemType.RefName = "";
            this.CtrlItemType.RefNo = "";
            this.CtrlItemType.ResultXMl = "";
            this.CtrlItemType.RMark = "";
            this.CtrlItemType.SelectedDataSet = null;
            this.CtrlItemType.SelectedPanelHeight = 100;
            this.CtrlItemType.SelectedPanelVisible = false;
            this.CtrlItemType.SelectForm = null;
            this.CtrlItemType.SelectFormHeight = 480;
            this.CtrlItemType.SelectFormWidth = 640;
            this.CtrlItemType.Size = new Size(0x13c, 0x15);
            this.CtrlItemType.TabIndex = 1;
            this.CtrlItemType.TempalteID = "";
            this.CtrlItemType.TextMaxLen = "256";
            this.CtrlItemType.ToolTips = "商品类别:";
            this.CtrlItemType.TypeTemplateID = "";
            this.CtrlItemType.UseTextValue = false;
            this.CtlItemName.AllowExclude = false;
            this.CtlItemName.AllowNull = false;
            this.CtlItemName.AlwaysShowSelForm = false;
            this.CtlItemName.AutoCaptionWidth = false;
            this.CtlItemName.AutoTrim = true;
            this.CtlItemName.BackText = "";
            this.CtlItemName.Caption = "商品名称:";
            this.CtlItemName.ClearTextWhenLeave = "true";
            this.CtlItemName.ColSpan = 1;
            this.CtlItemName.ControlValue = "";
            this.CtlItemName.CustomDataGridDoubleClick = false;
            this.CtlItemName.CustomSQL = null;
            this.CtlItemName.CustomWhereCondition = null;
            this.CtlItemName.EnableControl = "True";
            this.CtlItemName.FillControlOnTextLeave = true;
            this.CtlItemName.FocusOnFilter = false;
            this.CtlItemName.Format = null;
            this.CtlItemName.FormatType = null;
            this.CtlItemName.IgnoreTextChange = false;
            this.CtlItemName.InincludedSQL = "";
            this.CtlItemName.InitControlValueSQL = null;
            this.CtlItemName.IsExclude = false;
            this.CtlItemName.IsGetNameByID = false;
            this.CtlItemName.IsShowType = false;
            this.CtlItemName.LMark = "";
            this.CtlItemName.Location = new Point(0x1c, 0x2b);
            this.CtlItemName.MaxSelectCount = 0x7fffffff;
            this.CtlItemName.MultiSelect = 0;
            this.CtlItemName.Name = "CtlItemName";
            this.CtlItemName.Operator = "";
            this.CtlItemName.PageNumber = null;
            this.CtlItemName.ParentCondition = "";
            this.CtlItemName.ParserParentCondition = "";
            this.CtlItemName.QueryValue = "{##}{##}";
            this.CtlItemName.RefID = "";
            this.CtlItemName.RefName = "";
            this.CtlItemName.RefNo = "";
            this.CtlItemName.ResultXMl = "";
            this.CtlItemName.RMark = "";
            this.CtlItemName.SelectedDataSet = null;
            this.CtlItemName.SelectedPanelHeight = 100;
            this.CtlItemName.SelectedPanelVisible = false;
            this.CtlItemName.SelectForm = null;
            this.CtlItemName.SelectFormHeight = 480;
            this.CtlItemName.SelectFormWidth = 640;
            this.CtlItemName.Size = new Size(0x13c, 0x15);
            this.CtlItemName.TabIndex = 2;
            this.CtlItemName.TempalteID = "";
            this.CtlItemName.TextMaxLen = "256";
            this.CtlItemName.ToolTips = "商品名称:";
            this.CtlItemName.TypeTemplateID = "";
            this.CtlItemName.UseTextValue = false;
            this.btnCancel.Anchor = AnchorStyles.Bottom;
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.FlatStyle = FlatStyle.Flat;
            this.btnCancel.Image = (Image)resources.GetObject("btnCancel.Image");
            this.btnCancel.ImageAlign = ContentAlignment.TopLeft;
            this.btnCancel.Location = new Point(0x107, 0x71);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new Size(80, 0x1c);
            this.btnCancel.TabIndex = 9;
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.TextAlign = ContentAlignment.BottomRight;
            this.btnCancel.TextImageRelation = TextImageRelation.ImageBeforeText;
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
            this.btnOK.Anchor = AnchorStyles.Bottom;
            this.btnOK.FlatStyle = FlatStyle.Flat;
            this.btnOK.Image = (Image)resources.GetObject("btnOK.Image");
            this.btnOK.ImageAlign = ContentAlignment.TopLeft;
            this.btnOK.Location = new Point(0xaf, 0x71);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new Size(80, 0x1c);
            this.btnOK.TabIndex = 8;
            this.btnOK.Text = "确定(&O)";
            this.btnOK.TextAlign = ContentAlignment.BottomRight;
            this.btnOK.TextImageRelation = TextImageRelation.ImageBeforeText;
            this.btnOK.Click += new EventHandler(this.btnOK_Click);
            base.AutoScaleDimensions = new SizeF(6f, 12f);
            base.AutoScaleMode = AutoScaleMode.Font;
            base.ClientSize = new Size(0x178, 0x98);
            base.Controls.Add(this.exDatePickerRang1);
            base.Controls.Add(this.btnCancel);
            base.Controls.Add(this.btnOK);
            base.Controls.Add(this.CtlItemName);
            base.Controls.Add(this.CtrlItemType);
            base.FormBorderStyle = FormBorderStyle.FixedSingle;
            base.Icon = (Icon)resources.GetObject("$this.Icon");
            base.MaximizeBox = false;
            base.MinimizeBox = false;
            base.Name = "FrmRequireConsultStuff";
            base.ShowInTaskbar = false;
            base.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "参照材料出库";
            base.ResumeLayout(false);
        }

        /// <summary>
        /// Control setup has to run after InitializeComponent, because the designer resets
        /// TempalteID, MultiSelect and FocusOnFilter to empty or default values.
        /// </summary>
        public FrmRequireConsultStuff()
        {
            this.InitializeComponent();
            this.ApplyUIText();
            // Template IDs select which reference list each lookup control offers: item categories
            // for the first, items for the second.
            this.CtrlItemType.TempalteID = "Ref_ItemType";
            this.CtrlItemType.MultiSelect = 0;
            this.CtrlItemType.FocusOnFilter = false;
            this.CtlItemName.TempalteID = "Ref_Item";
            this.CtlItemName.MultiSelect = 0;
            this.CtlItemName.FocusOnFilter = false;
            // 需要查询的物料应为原料或加工件
            this.CtlItemName.ParentCondition = "item.ftinItemModel=1 and item.fintProcess=2 and item.fbitStopNeedItem =0";
            //日期范围控件默认值设置
            XmlDocument xdoc = new XmlDocument();
            // Builds the InitParams element that tells the date range picker how to fill its
            // initial value.
            XmlElement xNode = xdoc.CreateElement("InitParams");

            xNode.SetAttribute("Type", "SysPara");
            xNode.SetAttribute("Value", "LoginDate");

            // Begin and end both come from a SQL query that returns today's date with the time
            // removed, so the default range is a single day.
            XmlElement xSQLNode1 = xdoc.CreateElement("BeginDate");
            xSQLNode1.SetAttribute("Type", "SQL");
            xSQLNode1.SetAttribute("Value", "select convert(datetime,convert(varchar(10),getdate(),120))");
            XmlElement xSQLNode2 = xdoc.CreateElement("EndDate");
            xSQLNode2.SetAttribute("Type", "SQL");
            xSQLNode2.SetAttribute("Value", "select convert(datetime,convert(varchar(10),getdate(),120))");

            xNode.AppendChild(xSQLNode1);
            xNode.AppendChild(xSQLNode2);
            // Must run after the element is complete, because the picker reads its children when
            // it is initialised.
            exDatePickerRang1.InitControl(xNode);
        }

        /// <summary>
        /// 显示参照材料出库选择界面
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void ShowForm(object sender, ExternalMethodCallArgs args)
        {
            #region
            // The caller's main form must contain an ExDatePicker named fdtmTempRequireDate;
            // otherwise exDate is null and the next line throws.
            ExDatePicker exDate = HandleEvent.FindControl("fdtmTempRequireDate", args.HandleEvent.InitFormClass.MainForm) as ExDatePicker;
            strRequireDate = exDate.ControlValue;
            FrmRequireConsultStuff newForm = new FrmRequireConsultStuff();

            Label lbl = null;
            // The hidden label is created only once per calling form, so conditions saved by an
            // earlier dialog survive between openings.
            Form formCurrent = (sender as Control).FindForm();
            if (formCurrent.Controls["QueryInfoStuff"] == null)
            {
                lbl = new Label();
                // All five keys start as empty strings so the Shown handler can call ToString on
                // each entry without a null check.
                Hashtable ht = new Hashtable();
                ht.Add("ItemType", "");
                ht.Add("ItemTypeID", "");
                ht.Add("ItemName", "");
                ht.Add("ItemID", "");
                ht.Add("Date", "");
                lbl.Name = "QueryInfoStuff";
                lbl.Width = 0;
                lbl.Text = "";
                lbl.Visible = false;
                lbl.Tag = ht;
                formCurrent.Controls.Add(lbl);
            }
            // The new dialog gets the caller form, the requirement date and the call arguments;
            // btnOK_Click later uses Tag to find the caller's detail grid.
            newForm.objMainFrom = formCurrent;
            newForm.strRequireDate = exDate.ControlValue;
            newForm.Tag = args;
            newForm.ShowDialog();
            #endregion
        }
        private void btnOK_Click(object sender, EventArgs e)
        {
            #region 查询输入条件检查
            string strDate = this.exDatePickerRang1.ControlValue;

            // The range value has the form "start{##}end"; empty parts are dropped, so both dates
            // must be present for strArr[0] and strArr[1] to exist.
            string[] strArr = strDate.Split(new string[] { "{##}" }, StringSplitOptions.RemoveEmptyEntries);
            string strItemName = this.CtlItemName.ControlValue;
            string strIemType = this.CtrlItemType.ControlValue;
            string strwhereitemtype = "";
            string strwhereitem = "";

            // DateTime.Parse throws on text it cannot read; the dialog stays open only when the
            // start date is later than the end date.
            if (DateTime.Parse(strArr[0]) > DateTime.Parse(strArr[1]))
            {
                RetailMessageBox.ShowExclamation("日期范围不合法：开始日期应该小于等于结束日期");
                return;
            }

            if (strIemType != "")
            {
                // Looks up the category code of the selected category ID, doubling single quotes
                // so the value fits inside the SQL literal.
                string strSql = string.Format("select fchrItemType from itemType where fchrItemTypeId='{0}'", strIemType.Replace("'", "''"));
                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                if (dt != null && dt.Rows.Count > 0)
                {
                    // A prefix match on the code selects the chosen category together with every
                    // category whose code starts with it, e.g. code 01 matches 01, 0101 and
                    // 010203.
                    strSql = string.Format("select fchrItemTypeId from itemType where fchrItemType like '{0}%'", dt.Rows[0][0].ToString().Replace("'", "''"));
                    DataTable dtitemtype = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                    if (dtitemtype != null)
                    {
                        // The counter puts " or " between terms but not after the last one, so
                        // three categories give a OR b OR c.
                        int i = 1;
                        foreach (DataRow dr in dtitemtype.Rows)
                        {
                            strwhereitemtype += string.Format(" ItemType.fchrItemTypeId='{0}' ", dr[0].ToString().Replace("'", "''"));
                            if (dtitemtype.Rows.Count != i)
                            {
                                strwhereitemtype += " or ";
                            }
                            i++;
                        }
                    }
                }
            }
            // The item control's value is an item ID and is matched exactly.
            if (strItemName != "")
            {
                strwhereitem = string.Format("item.fchrItemID='{0}'", strItemName.Replace("'", "''"));
            }
            #endregion 

            #region 数据筛选

            StringBuilder sb = new StringBuilder();

            sb.Append("SELECT Item.fchrItemID, Item.fchrItemName, Item.fchrSpec, Item.fchrProducingArea, Item.fbitOTC, Item.fchrLevel,");
            sb.Append(" Item.fchrItemCode, Item.fchrUnitName, Item.fchrUnitID,Item.fchrUnitID as fchrRMUnitID, Item.fchrUnitName as fchrRMUnitName, InOutVouchDetail.fchrFree1, InOutVouchDetail.fchrFree2,");
            sb.Append(" InOutVouchDetail.fchrFree3, InOutVouchDetail.fchrFree4, InOutVouchDetail.fchrFree5, InOutVouchDetail.fchrFree7,");
            sb.Append(" InOutVouchDetail.fchrFree6, InOutVouchDetail.fchrFree8, InOutVouchDetail.fchrFree9, InOutVouchDetail.fchrFree10,Item.fchrBarCode,");
            // Quantity is summed per item and free-item-field combination; every other selected
            // column appears in the GROUP BY below.
            sb.Append(" sum(InOutVouchDetail.flotQuantity) as flotQuantity,");
            sb.Append("  fchrItemCDef1,fchrItemCDef2,fchrItemCDef3,fchrItemCDef4,");
            sb.Append(" fchrItemCDef5, fchrItemCDef6,fchrItemCDef7,fchrItemCDef8,fchrItemCDef9,fchrItemCDef10, fchrItemCDef11,fchrItemCDef12,");
            sb.Append(" fchrItemCDef13,fchrItemCDef14,fchrItemCDef15, fchrItemCDef16");
            sb.Append(",Item.fchrItemName as 条码名称,Item.fchrItemCode as 条码");
            sb.Append(",item.flotQuotePrice,item.flotQuotePrice as 零售价  ");

            // Lunar columns are added only when a requirement date was handed over by ShowForm.
            if (this.strRequireDate != null)
            {
                string safeRequireDate = this.strRequireDate.Replace("'", "''");
                StringBuilder sqlsb = new StringBuilder();
                // Asks the database function for the lunar form of the requirement date; the
                // result is split on '-' and spaces below.
                sqlsb.AppendFormat("select dbo.f_ConvertSolarToLunar('{0}',0) ", safeRequireDate);
                object o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sqlsb.ToString());
                string lunarRequreDate = Tools.GetStringColumnValue(o);
                string rollbackRequireDate = string.Empty;

                if (!string.IsNullOrEmpty(lunarRequreDate))
                {
                    // The lunar text must split into at least four parts (year, month, day,
                    // remainder), otherwise the indexing below throws.
                    string[] tempLunarRequreDate = lunarRequreDate.Split(new string[] { "-", " " }, StringSplitOptions.RemoveEmptyEntries);
                    // The day is fixed to 1 so AddMonths works for any month; month 1 of year Y
                    // becomes month 12 of year Y-1.
                    DateTime tempDate = new DateTime(Tools.GetIntColumnValue(tempLunarRequreDate[0]), Tools.GetIntColumnValue(tempLunarRequreDate[1]), 1);
                    tempDate = tempDate.AddMonths(-1);
                    // Rebuilds the text with the shifted year and month but the original day and
                    // fourth part, so the lunar quantity is taken one month earlier.
                    rollbackRequireDate = tempDate.Year + "-" + tempDate.Month + "-" + tempLunarRequreDate[2] + " " + tempLunarRequreDate[3];
                }

                // If the lunar text was empty, rollbackRequireDate stays empty and that empty
                // string is passed to f_GetLunarQuantity.
                sb.Append(string.Format(",dbo.f_GetLunarQuantity('{0}',Item.fchrItemID,InOutVouchDetail.fchrFree1,InOutVouchDetail.fchrFree2,InOutVouchDetail.fchrFree3,InOutVouchDetail.fchrFree4,InOutVouchDetail.fchrFree5,InOutVouchDetail.fchrFree6,InOutVouchDetail.fchrFree7,InOutVouchDetail.fchrFree8,InOutVouchDetail.fchrFree9,InOutVouchDetail.fchrFree10) as flotLunarQuantity", rollbackRequireDate.Replace("'", "''")));
                sb.Append(string.Format(",dbo.f_ConvertSolarToLunar('{0}',1) as  fdtmLunarRequireDate", safeRequireDate));
            }

            // Required quantity covers the whole chosen range, from midnight on the start day to
            // 23:59:59 on the end day.
            sb.Append(string.Format(",dbo.f_GetRequiredQuantity('{0}  0:00:00','{1} 23:59:59',Item.fchrItemID,InOutVouchDetail.fchrFree1,InOutVouchDetail.fchrFree2,InOutVouchDetail.fchrFree3,InOutVouchDetail.fchrFree4,InOutVouchDetail.fchrFree5,InOutVouchDetail.fchrFree6,InOutVouchDetail.fchrFree7,InOutVouchDetail.fchrFree8,InOutVouchDetail.fchrFree9,InOutVouchDetail.fchrFree10) as flotRequiredQuantity", strArr[0], strArr[1]));

            sb.Append(" FROM InOutVouch INNER JOIN InOutVouchDetail ");
            sb.Append(" ON InOutVouch.fchrInOutVouchID = inoutvouchdetail.fchrInOutVouchID INNER JOIN");
            sb.Append(" Item ON inoutvouchdetail.fchrItemID = Item.fchrItemID INNER JOIN");
            sb.Append(" ItemType ON Item.fchrItemTypeID = ItemType.fchrItemTypeID");

            sb.Append(" where (InOutVouch.fchrVouchType='C31' or InOutVouch.fchrVouchType='C32' )");
            sb.Append(" and item.ftinItemModel=1 and item.fbitStopNeedItem =0");

            // Vouchers are filtered by the same full-day range used for the required quantity
            // column.
            sb.AppendFormat(" and (InOutVouch.fdtmDate  BETWEEN '{0} 0:00:00' AND '{1} 23:59:59')", strArr[0], strArr[1]);

            if (strwhereitemtype != "")
            {
                sb.Append(" and (" + strwhereitemtype + ")");
            }
            if (strwhereitem != "")
            {
                sb.Append(" and (" + strwhereitem + ")");
            }

            // Grouping must list every non-aggregate column of the SELECT, or the SUM above fails;
            // the rows are sorted by item code.
            sb.Append(" group by Item.fchrItemID, Item.fchrItemName, Item.fchrSpec, Item.fchrProducingArea, Item.fbitOTC, ");
            sb.Append(" Item.fchrLevel, Item.fchrItemCode, Item.fchrUnitName,Item.fchrUnitID, InOutVouchDetail.fchrFree1, InOutVouchDetail.fchrFree2,");
            sb.Append(" InOutVouchDetail.fchrFree3, InOutVouchDetail.fchrFree4, InOutVouchDetail.fchrFree5, InOutVouchDetail.fchrFree7,");
            sb.Append(" InOutVouchDetail.fchrFree6, InOutVouchDetail.fchrFree8, InOutVouchDetail.fchrFree9, InOutVouchDetail.fchrFree10, ");
            sb.Append(" Item.fchrBarCode,fchrItemCDef1,fchrItemCDef2,fchrItemCDef3,fchrItemCDef4,fchrItemCDef5, fchrItemCDef6,");
            sb.Append(" fchrItemCDef7,fchrItemCDef8,fchrItemCDef9,fchrItemCDef10, fchrItemCDef11,fchrItemCDef12,fchrItemCDef13,fchrItemCDef14,");
            sb.Append(" fchrItemCDef15, fchrItemCDef16,item.flotQuotePrice  order by Item.fchrItemCode ");

            #endregion

            #region 读取查询数据并给数据集赋值计算

            Stopwatch sw1 = new Stopwatch();
            sw1.Start();
            // The query and its run time are written to the log after it finishes.
            DataTable tb = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sb.ToString());
            sw1.Stop();
            Logger.WriteLine(sb.ToString());
            Logger.WriteLine("数据查询耗时:" + sw1.Elapsed.TotalMilliseconds + "ms");
            #endregion
            #region 数据集绑定
            // Tag holds the ExternalMethodCallArgs set by ShowForm; without it no rows are bound,
            // but the conditions are still saved.
            if ((sender as Control).FindForm().Tag != null)
            {
                ExternalMethodCallArgs excallargs = (sender as Control).FindForm().Tag as ExternalMethodCallArgs;
                // The target is the detail table of the DataSet behind the caller's grid named
                // NAME382.
                DataTable tbl = ((HandleEvent.FindControl("NAME382", excallargs.HandleEvent.SourceForm) as ExUltraGrid).DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName];
                ExDatePicker exDate = HandleEvent.FindControl("fdtmTempRequireDate", excallargs.HandleEvent.SourceForm) as ExDatePicker;
                sw1.Reset();
                sw1.Start();
                (HandleEvent.FindControl("NAME382", excallargs.HandleEvent.SourceForm) as ExUltraGrid).SuspendLayout();
                // Layout of the grid is suspended while rows are appended so it is not redrawn
                // after each row.
                BindData(tb, tbl, exDate.ControlValue, excallargs);
                (HandleEvent.FindControl("NAME382", excallargs.HandleEvent.SourceForm) as ExUltraGrid).ResumeLayout();
                sw1.Stop();
                Logger.WriteLine("数据绑定耗时:" + sw1.Elapsed.TotalMilliseconds + "ms");

                // Lets the grid process pending messages before the range is written into the
                // caller's text boxes.
                Application.DoEvents();

                //保存查询条件
                ExTextBox textboxfrom = HandleEvent.FindControl("fdtmSaleBeginDate", excallargs.HandleEvent.SourceForm) as ExTextBox;
                // The chosen start and end dates are copied into the caller's fdtmSaleBeginDate
                // and fdtmSaleEndDate boxes.
                textboxfrom.TextBox.Text = strArr[0];
                textboxfrom = HandleEvent.FindControl("fdtmSaleEndDate", excallargs.HandleEvent.SourceForm) as ExTextBox;
                textboxfrom.TextBox.Text = strArr[1];
            }
            //保存查询条件
            Label lbl = (this.objMainFrom.Controls["QueryInfoStuff"] as Label);
            // Writes the current control text and IDs into the hidden label's Hashtable so the
            // next dialog can restore them.
            Hashtable ht = lbl.Tag as Hashtable;
            ht["ItemType"] = this.CtrlItemType.TextBox.Text.Trim();
            ht["ItemTypeID"] = this.CtrlItemType.RefID.Trim();
            ht["ItemName"] = this.CtlItemName.TextBox.Text.Trim();
            ht["ItemID"] = this.CtlItemName.RefID.Trim();
            ht["Date"] = this.exDatePickerRang1.ControlValue;
            lbl.Tag = ht;
            #endregion
            // Closing only after binding and saving keeps the dialog open when the date check
            // above fails.
            this.Close();
        }


        /// <summary>
        /// 绑定配比明细数据集
        /// </summary>
        /// <param name="table"></param>
        /// <param name="sourceTable"></param>
        public void BindData(DataTable table,DataTable sourceTable, string requireDate,ExternalMethodCallArgs args)
        {
            // Returns without changes when either table is missing.
            if (table == null || sourceTable == null)
            {
                return;
            }
            try
            {


                // The caller's fdtmDate picker is disabled once at least one result row has been
                // appended.
                ExDatePicker exDate = HandleEvent.FindControl("fdtmDate", args.HandleEvent.SourceForm) as ExDatePicker;


                // Each result row becomes one new row of the detail table, copied by column name.
                foreach (DataRow dr in table.Rows)
                {
                    DataRow drTemp = sourceTable.NewRow();
                    // The requirement date is set only if the detail table has that column.
                    if (sourceTable.Columns.Contains("fdtmrequiredate"))
                    {

                        drTemp["fdtmrequiredate"] = requireDate;
                    }
                    for (int i = 0; i < table.Columns.Count; i++)
                    {
                        try
                        {
                            // Plain columns are matched by name; columns of the detail table that
                            // the query lacks stay at their default values.
                            if (string.IsNullOrEmpty(table.Columns[i].Expression))
                            {
                                int column = -1;
                                column = drTemp.Table.Columns.IndexOf(table.Columns[i].ColumnName);
                                if (column != -1)
                                {
                                    drTemp[column] = dr[i];
                                }
                            }
                            else
                            {
                                // For computed query columns, every detail column whose trimmed,
                                // upper-cased string form equals that of the query column gets the
                                // value.
                                for (int j = 0; j < sourceTable.Columns.Count; j++)
                                {
                                    if (sourceTable.Columns[sourceTable.Columns[j].ColumnName].ToString().Trim().ToUpper() == table.Columns[table.Columns[i].ColumnName].ToString().Trim().ToUpper())
                                    {
                                        drTemp[j] = dr[i];
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Errors are logged per column, so one failing value leaves the other
                            // columns of the row filled.
                            Logger.WriteLine(ex.Message);
                        }
                    }
                    // An empty or DBNull outgoing quantity is set to 0 so every appended row has a
                    // number there.
                    if (sourceTable.Columns.Contains("flotOutQuantity") && drTemp["flotOutQuantity"].ToString().Equals(""))
                    {
                        drTemp["flotOutQuantity"] = 0d;
                    }
              
                    //将日期范围控件不可编辑.
                    exDate.EnableControl = "False";
                    // Rows are added one by one; if the outer catch fires, rows added before the
                    // error remain in the table.
                    sourceTable.Rows.Add(drTemp);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// Closes the dialog without querying or saving conditions.
        /// </summary>
        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// 检测DataGrid中的数据合法性
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public bool CheckDataGrid(object sender, ExternalMethodCallArgs args)
        {
            // Any failure while finding the grid, its table or the config attribute is caught
            // below and reported as a failed check.
            try
            {
                ExUltraGrid exgrid = HandleEventHelper.FindControl("NAME382", args.HandleEvent.SourceForm) as ExUltraGrid;
                DataSet ds = exgrid.DataSource as DataSet;
                DataTable table = ds.Tables[ApplicationConstraints.DetailTableName];

                // The warning text is taken from the ShowMessage attribute of the config node and
                // localised by template ID and UI culture.
                string strActionMessage = args.ConfigNode.Attributes["ShowMessage"].Value;

                strActionMessage = Tools.GetXMLEventInfoResourceByKey(args.HandleEvent.InitFormClass.TemplateID, strActionMessage, new System.Globalization.CultureInfo(SysPara.GetString("UICultureName")));

                /*判断当前明细数据表中有没有数据行。
                 * 条件：记录总数为0；或者 记录总数为1且是空行
             */
                if ((table.Rows.Count < 1)
                || (table.Rows.Count == 1 && HandleEvent.HasEmptyRow(args.HandleEvent.InitFormClass.DGrid, table)))
                {
                    // An empty table, or a single row that counts as empty, passes the check.
                    return true;
                }
                else
                {
                    // The first row that is not marked Deleted triggers the warning and fails the
                    // check; a table whose rows are all deleted passes.
                    foreach (DataRow dr in table.Rows)
                    {
                        if (dr.RowState != DataRowState.Deleted)
                        {
                            RetailMessageBox.ShowWarning(strActionMessage);
                            return false;
                        }
                    }
                    return true;
                }
            }
            catch
            {
                // Any exception gives a generic warning and a failed check.
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0052);
                return false;
            }
        }

        /// <summary>
        /// Restores the conditions saved by the last OK click; objMainFrom and its QueryInfoStuff
        /// label must exist, as ShowForm ensures.
        /// </summary>
        private void FrmRequireConsultStuff_Shown(object sender, EventArgs e)
        {
           
                Label lbl = (this.objMainFrom.Controls["QueryInfoStuff"] as Label);
                Hashtable ht = lbl.Tag as Hashtable;
                this.CtrlItemType.TextBox.Text = ht["ItemType"].ToString();
                this.CtrlItemType.ControlValue = ht["ItemTypeID"].ToString();
                this.CtrlItemType.RefID = ht["ItemTypeID"].ToString();
                this.CtlItemName.TextBox.Text = ht["ItemName"].ToString();
                this.CtlItemName.ControlValue = ht["ItemID"].ToString();
                this.CtlItemName.RefID = ht["ItemID"].ToString();
                // An empty saved date keeps the default range set by the constructor.
                if (!ht["Date"].ToString().Equals(""))
                {
                    this.exDatePickerRang1.ControlValue = ht["Date"].ToString();
                }
                
           
        }

        /// <summary>
        /// Replaces the designer's literal texts with localised resource strings; the constructor
        /// calls it right after InitializeComponent.
        /// </summary>
        private void ApplyUIText()
        {
            this.exDatePickerRang1.Caption = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultStuff_exDatePickerRang1_Caption;
            this.exDatePickerRang1.ToolTips = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultStuff_exDatePickerRang1_ToolTips;
            this.CtrlItemType.Caption = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultStuff_CtrlItemType_Caption;
            this.CtrlItemType.ToolTips = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultStuff_CtrlItemType_ToolTips;
            this.CtlItemName.Caption = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultStuff_CtlItemName_Caption;
            this.CtlItemName.ToolTips = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultStuff_CtlItemName_ToolTips;
            this.btnCancel.Text = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultStuff_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultStuff_btnOK_Text;
            this.Text = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultStuff_Text;
        }
    }
}
