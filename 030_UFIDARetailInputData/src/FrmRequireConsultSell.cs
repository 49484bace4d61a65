/*
 * A modal dialog collects an item type, an item, a date range and two options, then sums retail
 * sales per item and free-attribute combination in one SQL query. It converts those quantities to
 * each item's requisition unit and appends the rows to the detail table behind grid "NAME382" on
 * the calling form. ShowForm is the entry point: it makes sure the filter form has a hidden
 * "QueryInfo" label, whose Tag Hashtable carries the last criteria between openings, and passes
 * that form and the call arguments to a new instance. The Shown handler restores those criteria
 * and btnOK_Click writes them back. CheckDataGrid is a separate check that reports whether the
 * grid already holds live rows.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Components;
namespace UFIDA.Retail.InputData
{
    public class FrmRequireConsultSell : Form
    {
        private IContainer components;
        /// <summary>
        /// Date range whose ControlValue holds the start and end dates joined by "{##}";
        /// btnOK_Click splits it and uses both halves as whole-day bounds.
        /// </summary>
        private ExDatePickerRang exDatePickerRang1;
        /// <summary>
        /// Item type reference; its ControlValue is the selected type ID, which btnOK_Click expands
        /// to that type and every type whose code starts with its code.
        /// </summary>
        private RefControl CtrlItemType;
        /// <summary>
        /// Item reference; its ControlValue, when not empty, limits the query to a single item ID.
        /// </summary>
        private RefControl CtlItemName;
        /// <summary>
        /// When checked, vouchers with fbitNegative = 1 stay in the query, so their lines are
        /// subtracted from the summed quantities and money.
        /// </summary>
        private ExCheckBox exCheckBox1;
        private Button btnCancel;
        private Button btnOK;
        /// <summary>
        /// When checked, the query also accepts vouchers with ftinState 0 whose fintPresellState is
        /// 2, 3 or 5.
        /// </summary>
        private ExCheckBox exCheckBox2;

        /// <summary>
        /// Filter form that owns the "QueryInfo" label; ShowForm sets it before ShowDialog, and
        /// both the Shown handler and btnOK_Click dereference it.
        /// </summary>
        Form objMainFrom;

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout. ApplyUIText later overwrites the captions and tooltips set here, and
        /// the date values are replaced by InitControl and by saved criteria. The OK button has no
        /// DialogResult, so the dialog closes only through this.Close after a successful run.
        /// </summary>
        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(FrmRequireConsultSell));
            this.exDatePickerRang1 = new ExDatePickerRang();
            this.CtrlItemType = new RefControl();
            this.CtlItemName = new RefControl();
            this.exCheckBox1 = new ExCheckBox();
            this.btnCancel = new Button();
            this.btnOK = new Button();
            this.exCheckBox2 = new ExCheckBox();
            this.SuspendLayout();
            // 
            // exDatePickerRang1
            // 
            this.exDatePickerRang1.Caption = "日期范围:";
            this.exDatePickerRang1.ControlValue = "2008-11-22{##}2008-11-30";
            this.exDatePickerRang1.DateFormat = "yyyy-MM-dd";
            this.exDatePickerRang1.EnableControl = "True";
            this.exDatePickerRang1.InincludedSQL = "";
            this.exDatePickerRang1.Location = new Point(37, 88);
            this.exDatePickerRang1.Margin = new Padding(5, 5, 5, 5);
            this.exDatePickerRang1.Name = "exDatePickerRang1";
            this.exDatePickerRang1.QueryValue = "2008-11-22{##}2008-11-30";
            this.exDatePickerRang1.ReturnValueFormat = "";
            this.exDatePickerRang1.Size = new Size(421, 25);
            this.exDatePickerRang1.TabIndex = 0;
            this.exDatePickerRang1.TextMaxLen = "";
            this.exDatePickerRang1.ToolTips = "日期范围:";
            // 
            // CtrlItemType
            // 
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
            this.CtrlItemType.Location = new Point(37, 20);
            this.CtrlItemType.Margin = new Padding(5, 5, 5, 5);
            this.CtrlItemType.MaxSelectCount = int.MaxValue;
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
            this.CtrlItemType.Size = new Size(421, 26);
            this.CtrlItemType.TabIndex = 1;
            this.CtrlItemType.TempalteID = "";
            this.CtrlItemType.TextMaxLen = "256";
            this.CtrlItemType.ToolTips = "商品类别:";
            this.CtrlItemType.TypeTemplateID = "";
            this.CtrlItemType.UseTextValue = false;
            // 
            // CtlItemName
            // 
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
            this.CtlItemName.Location = new Point(37, 54);
            this.CtlItemName.Margin = new Padding(5, 5, 5, 5);
            this.CtlItemName.MaxSelectCount = int.MaxValue;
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
            this.CtlItemName.Size = new Size(421, 26);
            this.CtlItemName.TabIndex = 2;
            this.CtlItemName.TempalteID = "";
            this.CtlItemName.TextMaxLen = "256";
            this.CtlItemName.ToolTips = "商品名称:";
            this.CtlItemName.TypeTemplateID = "";
            this.CtlItemName.UseTextValue = false;
            // 
            // exCheckBox1
            // 
            this.exCheckBox1.AutoSize = true;
            this.exCheckBox1.Caption = "包含退货";
            this.exCheckBox1.Checked = true;
            this.exCheckBox1.CheckState = CheckState.Checked;
            this.exCheckBox1.ColSpan = 1;
            this.exCheckBox1.ControlValue = "True";
            this.exCheckBox1.EnableControl = "True";
            this.exCheckBox1.Location = new Point(37, 121);
            this.exCheckBox1.Margin = new Padding(4, 4, 4, 4);
            this.exCheckBox1.Name = "exCheckBox1";
            this.exCheckBox1.QueryValue = "True";
            this.exCheckBox1.Size = new Size(89, 21);
            this.exCheckBox1.TabIndex = 3;
            this.exCheckBox1.Text = "包含退货";
            this.exCheckBox1.TextMaxLen = "";
            this.exCheckBox1.ToolTips = "包含退货";
            this.exCheckBox1.UseVisualStyleBackColor = true;
            // 
            // btnCancel
            // 
            this.btnCancel.Anchor = AnchorStyles.Bottom;
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.FlatStyle = FlatStyle.Flat;
            this.btnCancel.Image = (Image)resources.GetObject("btnCancel.Image");
            this.btnCancel.ImageAlign = ContentAlignment.TopLeft;
            this.btnCancel.Location = new Point(351, 184);
            this.btnCancel.Margin = new Padding(4, 4, 4, 4);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new Size(107, 35);
            this.btnCancel.TabIndex = 9;
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.TextAlign = ContentAlignment.BottomRight;
            this.btnCancel.TextImageRelation = TextImageRelation.ImageBeforeText;
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Anchor = AnchorStyles.Bottom;
            this.btnOK.FlatStyle = FlatStyle.Flat;
            this.btnOK.Image = (Image)resources.GetObject("btnOK.Image");
            this.btnOK.ImageAlign = ContentAlignment.TopLeft;
            this.btnOK.Location = new Point(233, 184);
            this.btnOK.Margin = new Padding(4, 4, 4, 4);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new Size(107, 35);
            this.btnOK.TabIndex = 8;
            this.btnOK.Text = "确定(&O)";
            this.btnOK.TextAlign = ContentAlignment.BottomRight;
            this.btnOK.TextImageRelation = TextImageRelation.ImageBeforeText;
            this.btnOK.Click += new EventHandler(this.btnOK_Click);
            // 
            // exCheckBox2
            // 
            this.exCheckBox2.AutoSize = true;
            this.exCheckBox2.Caption = "是否包含预订未交货";
            this.exCheckBox2.Checked = true;
            this.exCheckBox2.CheckState = CheckState.Checked;
            this.exCheckBox2.ColSpan = 1;
            this.exCheckBox2.ControlValue = "True";
            this.exCheckBox2.EnableControl = "True";
            this.exCheckBox2.Location = new Point(37, 155);
            this.exCheckBox2.Margin = new Padding(4, 4, 4, 4);
            this.exCheckBox2.Name = "exCheckBox2";
            this.exCheckBox2.QueryValue = "True";
            this.exCheckBox2.Size = new Size(164, 21);
            this.exCheckBox2.TabIndex = 10;
            this.exCheckBox2.Text = "是否包含预订未交货";
            this.exCheckBox2.TextMaxLen = "";
            this.exCheckBox2.ToolTips = "是否包含预订未交货";
            this.exCheckBox2.UseVisualStyleBackColor = true;
            // 
            // FrmRequireConsultSell
            // 
            this.AutoScaleDimensions = new SizeF(8F, 15F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(501, 232);
            this.Controls.Add(this.exCheckBox2);
            this.Controls.Add(this.exDatePickerRang1);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.exCheckBox1);
            this.Controls.Add(this.CtlItemName);
            this.Controls.Add(this.CtrlItemType);
            this.FormBorderStyle = FormBorderStyle.FixedSingle;
            this.Icon = (Icon)resources.GetObject("$this.Icon");
            this.Margin = new Padding(4, 4, 4, 4);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FrmRequireConsultSell";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "参照销售";
            this.Shown += new EventHandler(this.FrmRequireConsultSell_Shown);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        /// <summary>
        /// 构造方法
        /// </summary>
        public FrmRequireConsultSell()
        {
            // ApplyUIText must run after InitializeComponent, because it overwrites the captions
            // and texts that layout assigns.
            InitializeComponent();
            ApplyUIText();
            // MultiSelect 0 keeps each reference control to a single selection, so btnOK_Click can
            // compare its ControlValue to one ID with plain equality.
            CtrlItemType.TempalteID = "Ref_ItemType";
            CtrlItemType.MultiSelect = 0;
            CtrlItemType.FocusOnFilter = false;
            CtlItemName.TempalteID = "Ref_Item";
            CtlItemName.MultiSelect = 0;
            CtlItemName.FocusOnFilter = false;
            // Applies the same ftinItemModel and fbitStopNeedItem filter that the sales query
            // uses, so any item that can be picked here can also appear in the results.
            CtlItemName.ParentCondition = "item.ftinItemModel=1 and item.fbitStopNeedItem =0";

            // Builds an InitParams element (Type=SysPara, Value=LoginDate) and hands it straight
            // to the date range's InitControl; the element is never attached to doc.
            XmlDocument doc = new XmlDocument();
            XmlElement node = doc.CreateElement("InitParams");
            node.SetAttribute("Type", "SysPara");
            node.SetAttribute("Value", "LoginDate");

            exDatePickerRang1.InitControl(node);
        }

        /// <summary>
        /// Doubles single quotes so a value can sit inside a SQL string literal, for example a'b
        /// becomes a''b; null returns null, which string.Format renders as empty text.
        /// </summary>
        private static string SqlText(object value)
        {
            return value == null ? null : value.ToString().Replace("'", "''");
        }

        /// <summary>
        /// Entry point called as an external method. sender must be a control on a form, and the
        /// main form must have an "fdtmTempRequireDate" picker, otherwise a NullReferenceException
        /// is thrown. The dialog actually shown is a fresh instance, which receives the filter
        /// form, the require date and args.
        /// </summary>
        public void ShowForm(object sender, ExternalMethodCallArgs args)
        {
            ExDatePicker exDate = HandleEvent.FindControl("fdtmTempRequireDate", args.HandleEvent.InitFormClass.MainForm) as ExDatePicker;

            // Sets the field on the calling instance only; the dialog gets its own copy further
            // down.
            strRequireDate = exDate.ControlValue;

            FrmRequireConsultSell frm = new FrmRequireConsultSell();
            Label lb = null;
            Form frmFilter = (sender as Control).FindForm();
            // The label is created only the first time for a given filter form, so criteria saved
            // by one opening are restored at the next.
            if (frmFilter.Controls["QueryInfo"] == null)
            {
                lb = new Label();
                Hashtable ht = new Hashtable();
                ht.Add("ItemType", "");
                ht.Add("ItemTypeID", "");
                ht.Add("ItemName", "");
                ht.Add("ItemID", "");
                ht.Add("Date", "");
                // Both flags default to true, matching the checkboxes' designer state on the first
                // opening.
                ht.Add("IsBackItem", true);
                ht.Add("IsPresell", true);

                lb.Name = "QueryInfo";
                // Zero width and invisible: the label exists only to carry the criteria Hashtable
                // in its Tag.
                lb.Width = 0;
                lb.Text = "";
                lb.Visible = false;
                lb.Tag = ht;
                frmFilter.Controls.Add(lb);
            }
            frm.objMainFrom = frmFilter;
            frm.strRequireDate = exDate.ControlValue;
            // btnOK_Click reads these arguments back through FindForm().Tag to reach the source
            // form; without them, binding is skipped but the criteria are still saved.
            frm.Tag = args;
            frm.ShowDialog();
        }

        /// <summary>
        /// Validates the range, builds the type and item filters, runs the aggregate query, adds
        /// unit columns, binds the rows into the source grid, writes the sale dates, saves the
        /// criteria and closes. An exception in any step propagates and leaves the dialog open.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            // RemoveEmptyEntries means that if either end of the range is empty the array has
            // fewer than two entries, and selectedValues[1] throws.
            string[] selectedValues = exDatePickerRang1.ControlValue.Split(new string[] { "{##}" }, StringSplitOptions.RemoveEmptyEntries);
            string fchrItemID = CtlItemName.ControlValue;
            string fchrItemTypeID = CtrlItemType.ControlValue;
            string itemTypeSql = "";

            string itemSql = "";
            // DateTime.Parse uses the current culture. A start date later than the end date shows
            // a message and returns with the dialog still open.
            if (DateTime.Parse(selectedValues[0]) > DateTime.Parse(selectedValues[1]))
            {
                RetailMessageBox.ShowExclamation("日期范围不合法：开始日期应该小于等于结束日期");
                return;
            }
            // Looks up the selected type's code, then collects every type whose code starts with
            // it. For code 01, the types 01, 0101 and 0102 give "ItemType.fchrItemTypeId='…' or …"
            // with three terms. If either lookup finds nothing, itemTypeSql stays empty and no
            // type filter is added.
            if (fchrItemTypeID != "")
            {
                string findItemTypeIDWithFchrItemTypeSql = string.Format("select fchrItemType from itemType where fchrItemTypeId='{0}'",
                   SqlText(fchrItemTypeID));
                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, findItemTypeIDWithFchrItemTypeSql);
                if (dt != null && dt.Rows.Count > 0)
                {
                    findItemTypeIDWithFchrItemTypeSql = string.Format("select fchrItemTypeId from itemType where fchrItemType like '{0}%'", SqlText(dt.Rows[0][0].ToString()));
                    DataTable dtt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, findItemTypeIDWithFchrItemTypeSql);
                    if (dtt != null)
                    {
                        // n counts rows so that " or " is appended between terms but not after the
                        // last one.
                        int n = 1;

                        foreach (DataRow drr in dtt.Rows)
                        {
                            itemTypeSql = itemTypeSql + string.Format(" ItemType.fchrItemTypeId='{0}' ", SqlText(drr[0].ToString()));
                            if (dtt.Rows.Count != n)
                            {
                                itemTypeSql = itemTypeSql + " or ";
                            }
                            n = n + 1;
                        }
                    }
                   
                }
        
            }

            if (fchrItemID != "")
            {
                itemSql = string.Format("item.fchrItemID='{0}'",
                    SqlText(fchrItemID));
            }


            {
                StringBuilder sb = new StringBuilder();

                sb.Append("SELECT Item.fchrItemID, Item.fchrItemName, Item.fchrSpec, Item.fchrProducingArea, Item.fbitOTC, Item.fchrLevel,");
                sb.Append(" Item.fchrItemCode, Item.fchrUnitName, RetailVouchDetail.fchrFree1, RetailVouchDetail.fchrFree2,");
                sb.Append(" RetailVouchDetail.fchrFree3, RetailVouchDetail.fchrFree4, RetailVouchDetail.fchrFree5, RetailVouchDetail.fchrFree7,");
                sb.Append(" RetailVouchDetail.fchrFree6, RetailVouchDetail.fchrFree8, RetailVouchDetail.fchrFree9, RetailVouchDetail.fchrFree10,Item.fchrBarCode,");
                // flotQuantity and flotSaleQuantity are the same signed sum: a sale line of 5 and
                // a return line of 2 give 3. GetRequireUnit later rescales flotQuantity, while
                // flotSaleQuantity keeps the sold figure.
                sb.Append(" sum(case when fbitNegative= 1 then 0 -RetailVouchDetail.flotQuantity  else RetailVouchDetail.flotQuantity end) as flotQuantity,");
                sb.Append(" sum(case when fbitNegative= 1 then 0 -RetailVouchDetail.flotQuantity  else RetailVouchDetail.flotQuantity end) as flotSaleQuantity,");
                sb.Append(" sum(case when fbitNegative= 1 then 0 -RetailVouchDetail.flotMoney  else RetailVouchDetail.flotMoney end) as flotSaleMoney,");
                sb.Append("  fchrItemCDef1,fchrItemCDef2,fchrItemCDef3,fchrItemCDef4,");
                sb.Append(" fchrItemCDef5, fchrItemCDef6,fchrItemCDef7,fchrItemCDef8,fchrItemCDef9,fchrItemCDef10, fchrItemCDef11,fchrItemCDef12,");
                sb.Append(" fchrItemCDef13,fchrItemCDef14,fchrItemCDef15, fchrItemCDef16,Item.fchrItemName as 条码名称,Item.fchrItemCode as 条码,");
                sb.Append(" item.flotQuotePrice,item.flotQuotePrice as 零售价  ");
                // The lunar columns are selected only when a require date was passed in; otherwise
                // the result has no flotLunarQuantity or fdtmLunarRequireDate column.
                if (strRequireDate != null)
                {
                    StringBuilder builder=new StringBuilder();
                    // Mode 0 conversion is expected to return year-month-day and time parts;
                    // splitting on '-' and ' ' must give at least four pieces, or the indexing
                    // below throws.
                    builder.AppendFormat("select dbo.f_ConvertSolarToLunar('{0}',0) ", SqlText(strRequireDate));
                    object val = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, builder.ToString());
                    string fcLunarRequireTime = Tools.GetStringColumnValue(val);
                    string lastYearRequireTime = string.Empty;
                    if (!string.IsNullOrEmpty(fcLunarRequireTime))
                    {
                        string[] str = fcLunarRequireTime.Split(new string[] { "-", " " }, StringSplitOptions.RemoveEmptyEntries);
                        // Building the date on day 1 keeps the constructor valid for any day
                        // value, and AddMonths(-1) then steps back one month. Month 1 of year Y
                        // becomes month 12 of Y-1. The original day and time text are re-attached
                        // unchanged.
                        DateTime t = new DateTime(Tools.GetIntColumnValue(str[0]), Tools.GetIntColumnValue(str[1]), 1);
                        t = t.AddMonths(-1);

                        lastYearRequireTime = t.Year + "-" + t.Month + "-" + str[2] + " " + str[3];
                    }

                    // The shifted date is passed to f_GetLunarQuantity per item and free-attribute
                    // combination; an empty string is passed when the conversion returned nothing.
                    sb.Append(String.Format(",dbo.f_GetLunarQuantity('{0}',Item.fchrItemID,RetailVouchDetail.fchrFree1,RetailVouchDetail.fchrFree2,RetailVouchDetail.fchrFree3,RetailVouchDetail.fchrFree4,RetailVouchDetail.fchrFree5,RetailVouchDetail.fchrFree6,RetailVouchDetail.fchrFree7,RetailVouchDetail.fchrFree8,RetailVouchDetail.fchrFree9,RetailVouchDetail.fchrFree10) as flotLunarQuantity", lastYearRequireTime));
                    sb.Append(String.Format(",dbo.f_ConvertSolarToLunar('{0}',1) as  fdtmLunarRequireDate", SqlText(strRequireDate)));
                }
                // Required quantity over the same whole-day range that filters the vouchers, from
                // 0:00:00 on the start date to 23:59:59 on the end date.
                sb.Append(String.Format(",dbo.f_GetRequiredQuantity('{0}  0:00:00','{1} 23:59:59',Item.fchrItemID,RetailVouchDetail.fchrFree1,RetailVouchDetail.fchrFree2,RetailVouchDetail.fchrFree3,RetailVouchDetail.fchrFree4,RetailVouchDetail.fchrFree5,RetailVouchDetail.fchrFree6,RetailVouchDetail.fchrFree7,RetailVouchDetail.fchrFree8,RetailVouchDetail.fchrFree9,RetailVouchDetail.fchrFree10) as flotRequiredQuantity", selectedValues[0], selectedValues[1]));

                sb.Append(" FROM RetailVouch INNER JOIN");
                sb.Append(" RetailVouchDetail ON RetailVouch.fchrRetailVouchID = RetailVouchDetail.fchrRetailVouchID INNER JOIN");
                sb.Append(" Item ON RetailVouchDetail.fchrItemID = Item.fchrItemID INNER JOIN");
                sb.Append(" ItemType ON Item.fchrItemTypeID = ItemType.fchrItemTypeID");
                // Only vouchers with a nonzero ftinPayment, and only items that pass the same
                // model and stop filter set on the item reference.
                sb.Append(" where  (IsNull(ftinPayment,0)!=0) and item.ftinItemModel=1 and item.fbitStopNeedItem =0");
                sb.AppendFormat(" and (RetailVouch.fdtmDate  BETWEEN '{0} 0:00:00' AND '{1} 23:59:59')", selectedValues[0], selectedValues[1]);

                if (itemTypeSql != "")
                {
                    sb.Append(" and (" + itemTypeSql + ")");
                }
                if (itemSql != "")
                {
                    sb.Append(" and (" + itemSql + ")");
                }


                // Four cases. With returns off, negative vouchers are dropped; with presell on,
                // unsettled presell vouchers with fintPresellState 2, 3 or 5 (above 1, below 6,
                // not 4) are also accepted.
                if (exCheckBox1.Checked == false)
                {
                    if (exCheckBox2.Checked == false) {
                        sb.AppendFormat(" and IsNull(ftinState,0)=1  and RetailVouch.fbitNegative =0 ");
                    }
                    else{
                        sb.AppendFormat(" and ((IsNull(ftinState,0)=1  and RetailVouch.fbitNegative =0) or ( IsNull(ftinState,0)=0 and RetailVouch.fintPresellState > 1 AND RetailVouch.fintPresellState < 6 AND RetailVouch.fintPresellState <> 4 )) ");
                    }
                }
                else
                {
                    if (exCheckBox2.Checked == false)
                    {
                        sb.AppendFormat(" and IsNull(ftinState,0)=1 ");
                    }
                    else {
                        sb.AppendFormat(" and ((IsNull(ftinState,0)=1) or ( IsNull(ftinState,0)=0 and RetailVouch.fintPresellState > 1 AND RetailVouch.fintPresellState < 6 AND RetailVouch.fintPresellState <> 4 )) ");
                    }
                }

                // Keeps lines with no shipment store or with a store listed in StoreDefine.
                sb.Append(" and (fchrShipmentStoreID is null or (fchrShipmentStoreID in (select fchrStoreDefineID from StoreDefine)))");

                // Every non-aggregate column in the select list must be repeated here; a column
                // added above without being added here makes the query fail.
                sb.Append(" group by Item.fchrItemID, Item.fchrItemName, Item.fchrSpec, Item.fchrProducingArea, Item.fbitOTC, ");
                sb.Append(" Item.fchrLevel, Item.fchrItemCode, Item.fchrUnitName, RetailVouchDetail.fchrFree1, RetailVouchDetail.fchrFree2,");
                sb.Append(" RetailVouchDetail.fchrFree3, RetailVouchDetail.fchrFree4, RetailVouchDetail.fchrFree5, RetailVouchDetail.fchrFree7,");
                sb.Append(" RetailVouchDetail.fchrFree6, RetailVouchDetail.fchrFree8, RetailVouchDetail.fchrFree9, RetailVouchDetail.fchrFree10, ");
                sb.Append(" Item.fchrBarCode,fchrItemCDef1,fchrItemCDef2,fchrItemCDef3,fchrItemCDef4,fchrItemCDef5, fchrItemCDef6,");
                sb.Append(" fchrItemCDef7,fchrItemCDef8,fchrItemCDef9,fchrItemCDef10, fchrItemCDef11,fchrItemCDef12,fchrItemCDef13,fchrItemCDef14,");
                sb.Append(" fchrItemCDef15, fchrItemCDef16,item.flotQuotePrice  order by Item.fchrItemCode ");
               

                System.Diagnostics.Stopwatch stopwatch = new System.Diagnostics.Stopwatch();
                stopwatch.Start();

                DataTable RetailVouch = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sb.ToString());

                stopwatch.Stop();
                Logger.WriteLine("数据查询耗时:" + stopwatch.Elapsed.TotalMilliseconds + "ms");

                // The Tag is set only when the dialog was opened through ShowForm, so binding
                // happens only in that case.
                if ((sender as Control).FindForm().Tag != null)
                {
                    
                    // Builds a quoted ID list: for IDs A and B the string grows to 'A','B',' and
                    // the Substring drops the last two characters, giving 'A','B'. An item sold
                    // with several free-attribute combinations is listed more than once, which
                    // does not change the IN test.
                    if (RetailVouch.Rows.Count > 0)
                    {
                        string fchrItemIDs = "'";
                        for (int j = 0; j < RetailVouch.Rows.Count; j++)
                        {
                            fchrItemIDs = fchrItemIDs + SqlText(RetailVouch.Rows[j]["fchrItemID"]) + "','";
                        }
                        fchrItemIDs = fchrItemIDs.Substring(0, fchrItemIDs.Length - 2);
                        GetRequireUnit(RetailVouch,fchrItemIDs);
                    }

                    ExternalMethodCallArgs args = (sender as Control).FindForm().Tag as ExternalMethodCallArgs;
                    // The target is the detail table of the DataSet bound to grid "NAME382" on the
                    // source form; BindData appends to it directly.
                    DataTable retailTab = ((HandleEvent.FindControl("NAME382", args.HandleEvent.SourceForm) as ExUltraGrid).DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName];
                    ExDatePicker exDate = HandleEvent.FindControl("fdtmTempRequireDate", args.HandleEvent.SourceForm) as ExDatePicker;

                    stopwatch.Reset();
                    stopwatch.Start();
                    (HandleEvent.FindControl("NAME382", args.HandleEvent.SourceForm) as ExUltraGrid).SuspendLayout();
                    BindData(RetailVouch, retailTab, exDate.ControlValue, args);
                    (HandleEvent.FindControl("NAME382", args.HandleEvent.SourceForm) as ExUltraGrid).ResumeLayout();
                    stopwatch.Stop();
                    Logger.WriteLine("数据绑定耗时:" + stopwatch.Elapsed.TotalMilliseconds + "ms");

                    // Lets pending UI messages run before the sale-date text boxes are updated.
                    Application.DoEvents();

                    ExTextBox exTextDate = HandleEvent.FindControl("fdtmSaleBeginDate", args.HandleEvent.SourceForm) as ExTextBox;

                    // Copies the chosen range into the source form's sale begin and end text boxes
                    // as the raw date strings.
                    exTextDate.TextBox.Text = selectedValues[0];

                    exTextDate = HandleEvent.FindControl("fdtmSaleEndDate", args.HandleEvent.SourceForm) as ExTextBox;
                    exTextDate.TextBox.Text = selectedValues[1];
                }


                {
                    // Saves the current criteria into the filter form's label so the next
                    // opening's Shown handler restores them; the IDs are taken from RefID.
                    Label lbquery = objMainFrom.Controls["QueryInfo"] as Label;
                    Hashtable ht = lbquery.Tag as Hashtable;
                    ht["ItemType"] = CtrlItemType.TextBox.Text.Trim();
                    ht["ItemTypeID"] = CtrlItemType.RefID.Trim();
                    ht["ItemName"] = CtlItemName.TextBox.Text.Trim();
                    ht["ItemID"] = CtlItemName.RefID.Trim();
                    ht["Date"] = exDatePickerRang1.ControlValue;
                    ht["IsBackItem"] = exCheckBox1.Checked;
                    ht["IsPresell"] = exCheckBox2.Checked;
                    lbquery.Tag = ht;

                    this.Close();
                }

            }
        }

        /// <summary>
        /// Adds ten unit columns to the query result, then fills them per row from each item's base
        /// unit, requisition unit and rate. If the unit lookup fails or returns nothing, the
        /// columns stay DBNull and quantities are left unchanged.
        /// </summary>
        private void GetRequireUnit(DataTable table,string fchrItemIDs)
        {
            DataColumn column3 = new DataColumn();
            column3.DataType = typeof(Guid);
            column3.ColumnName = "fchrUnitID";
            table.Columns.Add(column3);

            DataColumn column5 = new DataColumn();
            column5.DataType = typeof(float);
            column5.ColumnName = "flotRate";
            table.Columns.Add(column5);

            DataColumn column100 = new DataColumn();
            column100.DataType = typeof(float);
            column100.ColumnName = "flotRMUnitQuantity";
            table.Columns.Add(column100);

            DataColumn column101 = new DataColumn();
            column101.DataType = typeof(float);
            column101.ColumnName = "flotUnitQuotePrice";
            table.Columns.Add(column101);

            DataColumn column102 = new DataColumn();
            column102.DataType = typeof(Guid);
            column102.ColumnName = "fchrRMUnitID";
            table.Columns.Add(column102);

            DataColumn column103 = new DataColumn();
            column103.DataType = typeof(string);
            column103.ColumnName = "fchrRMUnitName";
            table.Columns.Add(column103);

            DataColumn column104 = new DataColumn();
            column104.DataType = typeof(Guid);
            column104.ColumnName = "fchrRequireVouchUnitID";
            table.Columns.Add(column104);

            DataColumn column105 = new DataColumn();
            column105.DataType = typeof(string);
            column105.ColumnName = "fchrRequireVouchUnitName";
            table.Columns.Add(column105);

            DataColumn column99 = new DataColumn();
            column99.DataType = typeof(float);
            column99.ColumnName = "flotOutUnitQuantity";
            table.Columns.Add(column99);

            DataColumn column106 = new DataColumn();
            column106.DataType = typeof(float);
            column106.ColumnName = "flotRequiredUnitQuantity";
            table.Columns.Add(column106);
          
            DataSet set3 = null;
            // The requisition unit falls back to the base unit, and flotRate falls back to 1 when
            // no ItemUnit row links the item to its requisition unit.
            string cmdText = string.Format(" select it.fchrItemID,it.fchrUnitID,isnull(u1.fchrUnitName,it.fchrUnitName) as fchrUnitName "
                + " ,isnull(it.fchrRequireVouchUnitID,it.fchrUnitID) as fchrRequireVouchUnitID,isnull(u.fchrUnitName,it.fchrUnitName) "
                + " as fchrRequireVouchUnitName ,isnull(iu.flotRate,1) as flotRate "
                + " from item  it with(nolock) "
                + " left join ItemUnit iu with(nolock) on it.fchrItemID=iu.fchrItemID "
                + " and it.fchrRequireVouchUnitID=iu.fchrUnitID "
                + " left join Unit u with(nolock) on it.fchrRequireVouchUnitID=u.fchrUnitID "
                + " left join Unit u1 with(nolock) on it.fchrUnitID=u1.fchrUnitID"

                + " where it.fchrItemID in {0}", "(" + fchrItemIDs + ")");

            try
            {
                // A null DataSet or any exception shows a message and returns; the columns added
                // above remain empty.
                set3 = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, cmdText);
                if (set3 == null)
                {
                    RetailMessageBox.ShowExclamation("查询失败：返回记录集为空！");
                    return;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                RetailMessageBox.ShowExclamation(ex.Message);
                return;
            }
            // No matching unit rows means no conversion, and the method returns silently.
            if ((set3.Tables.Count == 0) || (set3.Tables[0].Rows.Count == 0))
            {
                return;
            }
            set3.Tables[0].TableName = "ItemUnit";
            table.TableName = "Detail";
       
            for (int i = 0; i < table.Rows.Count; i++)
            {
             
                // Each sales row is matched by item ID. If several unit rows match, each one
                // overwrites the previous, so the last row wins.
                DataRow[] rowArray3 = set3.Tables["ItemUnit"].Select(string.Format("fchrItemID='{0}'", table.Rows[i]["fchrItemID"]));
               
                if (rowArray3 != null)
                {
                    foreach (DataRow row3 in rowArray3)
                    {
                        // Different units: the rate converts the sale figures. With flotQuantity
                        // 24, flotQuotePrice 36 and rate 12, flotRMUnitQuantity becomes 24,
                        // flotQuantity 288, flotUnitQuotePrice 36 and flotQuotePrice 3.
                        // flotRequiredQuantity is scaled the same way after its original value is
                        // kept in flotRequiredUnitQuantity.
                        if (Tools.GetStringColumnValue(row3["fchrUnitID"]) != Tools.GetStringColumnValue(row3["fchrRequireVouchUnitID"]))
                        {
                            table.Rows[i]["fchrUnitID"] = row3["fchrRequireVouchUnitID"];
                            table.Rows[i]["fchrUnitName"] = row3["fchrRequireVouchUnitName"];
                            table.Rows[i]["flotRate"] = row3["flotRate"];
                            table.Rows[i]["fchrRMUnitID"] = row3["fchrUnitID"];
                            table.Rows[i]["fchrRMUnitName"] = row3["fchrUnitName"];
                            table.Rows[i]["fchrRequireVouchUnitID"] = row3["fchrRequireVouchUnitID"];
                            table.Rows[i]["fchrRequireVouchUnitName"] = row3["fchrRequireVouchUnitName"];
                      
                            table.Rows[i]["flotRMUnitQuantity"] = Tools.GetDblColumnValue(table.Rows[i]["flotQuantity"]);
                            table.Rows[i]["flotUnitQuotePrice"] = Tools.GetDblColumnValue(table.Rows[i]["flotQuotePrice"]);
                            table.Rows[i]["flotQuantity"] = Tools.GetDblColumnValue(table.Rows[i]["flotQuantity"]) * Tools.GetDblColumnValue(row3["flotRate"]);
                            table.Rows[i]["flotQuotePrice"] = Tools.GetDblColumnValue(table.Rows[i]["flotQuotePrice"]) / Tools.GetDblColumnValue(row3["flotRate"]);
                            table.Rows[i]["flotRequiredUnitQuantity"] = Tools.GetDblColumnValue(table.Rows[i]["flotRequiredQuantity"]);
                            table.Rows[i]["flotRequiredQuantity"] = Tools.GetDblColumnValue(table.Rows[i]["flotRequiredQuantity"]) * Tools.GetDblColumnValue(row3["flotRate"]);
                        }
                        else
                        {
                            // Same unit: quantities and price stay as they are.
                            // flotOutUnitQuantity is filled only in this branch, and
                            // flotRequiredUnitQuantity is left empty.
                            table.Rows[i]["fchrUnitID"] = row3["fchrRequireVouchUnitID"];
                            table.Rows[i]["fchrUnitName"] = row3["fchrRequireVouchUnitName"];
                            table.Rows[i]["flotRate"] = row3["flotRate"];
                            table.Rows[i]["fchrRMUnitID"] = row3["fchrUnitID"];
                            table.Rows[i]["fchrRMUnitName"] = row3["fchrUnitName"];
                            table.Rows[i]["fchrRequireVouchUnitID"] = row3["fchrRequireVouchUnitID"];
                            table.Rows[i]["fchrRequireVouchUnitName"] = row3["fchrRequireVouchUnitName"];
                        
                            table.Rows[i]["flotRMUnitQuantity"] = Tools.GetDblColumnValue(table.Rows[i]["flotQuantity"]);
                            table.Rows[i]["flotUnitQuotePrice"] = Tools.GetDblColumnValue(table.Rows[i]["flotQuotePrice"]);
                            table.Rows[i]["flotOutUnitQuantity"] = Tools.GetDblColumnValue(table.Rows[i]["flotQuantity"]);
                        }

                    }
                }
            }
        }
 
        /// <summary>
        /// Require date text copied from the caller's "fdtmTempRequireDate" picker; null leaves out
        /// the lunar columns in the query.
        /// </summary>
        public System.String strRequireDate;
        /// <summary>
        /// Appends one new row to sourceTable for each result row. Plain columns are copied by
        /// matching name; expression columns are matched by comparing the two columns' ToString
        /// text, trimmed and upper-cased. A failure on a single column is logged and that value
        /// skipped. A failure outside that loop is logged and the remaining rows are not added.
        /// </summary>
        public void BindData(DataTable table, DataTable sourceTable, string requireDate,ExternalMethodCallArgs args)
        {
            if ((table == null) || (sourceTable == null))
            {
                return;
            }
            try
            {
                ExDatePicker fdtmDate = HandleEvent.FindControl("fdtmDate", args.HandleEvent.SourceForm) as ExDatePicker;

                foreach (DataRow row in table.Rows)
                {
                    DataRow row2 = sourceTable.NewRow();

                    // The require date is written first, and only when the target table has that
                    // column.
                    if (sourceTable.Columns.Contains("fdtmrequiredate"))
                    {
                        row2["fdtmrequiredate"] = requireDate;
                    }
                    for (int i = 0; i < table.Columns.Count; i++)
                    {
                        try
                        {
                            if (string.IsNullOrEmpty(table.Columns[i].Expression))
                            {
                                int index = -1;
                                index = row2.Table.Columns.IndexOf(table.Columns[i].ColumnName);
                                if (index != -1)
                                { 
                                    row2[index] = row[i];
                                }
                            }
                            else
                            {
                                for (int k = 0; k < sourceTable.Columns.Count; k++)
                                {
                                    if (sourceTable.Columns[sourceTable.Columns[k].ColumnName].ToString().Trim().ToUpper() == table.Columns[table.Columns[i].ColumnName].ToString().Trim().ToUpper())
                                    {
                                        row2[k] = row[i];
                                    }
                                }
                            }
                        }
                        catch (System.Exception ex)
                        {
                            Logger.WriteLine(ex.Message);
                        }
                    }

                    // A blank flotOutQuantity is set to 0 so the appended row does not carry an
                    // empty value there.
                    if (sourceTable.Columns.Contains("flotOutQuantity") && row2["flotOutQuantity"].ToString().Equals("")) {
                        row2["flotOutQuantity"] = 0d;
                    }
                    // The source form's date picker is disabled once any row is added; an empty
                    // result leaves it enabled.
                    fdtmDate.EnableControl = "False";
                    sourceTable.Rows.Add(row2);
                }
            }
            catch (Exception ex) {
                Logger.WriteLine(ex.Message);
            }
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.Close();
        }
     
        #region 确定销售数据中是否有商品
        /// <summary>
        /// 确定销售数据中是否有商品
        /// </summary>
        public bool CheckDataGrid(object sender, ExternalMethodCallArgs args)
        {
            try
            {

                ExUltraGrid ulgrid = HandleEventHelper.FindControl("NAME382", args.HandleEvent.SourceForm) as ExUltraGrid;
                DataSet set1 = ulgrid.DataSource as DataSet;
                DataTable table = set1.Tables[ApplicationConstraints.DetailTableName];
                string str = args.ConfigNode.Attributes["ShowMessage"].Value;
                str = Tools.GetXMLEventInfoResourceByKey(args.HandleEvent.InitFormClass.TemplateID, str, new CultureInfo(SysPara.GetString("UICultureName")));
                if ((table.Rows.Count < 1) || ((table.Rows.Count == 1) && HandleEvent.HasEmptyRow(args.HandleEvent.InitFormClass.DGrid, table)))
                {
                    return true;
                }
                foreach (DataRow row in table.Rows)
                {
                    if (row.RowState != DataRowState.Deleted)
                    {
                        RetailMessageBox.ShowWarning(str);
                        return false;
                       
                    }
                }
                return true;
            }
            catch 
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0052);
                return false;
            }
        }
        #endregion

        /// <summary>
        /// Shown fires after the constructor and after ShowForm has set objMainFrom, so the label
        /// exists. An empty saved date keeps the range set by InitControl; otherwise the saved
        /// range replaces it.
        /// </summary>
        private void FrmRequireConsultSell_Shown(object sender, EventArgs e)
        {

            Label lbquery = objMainFrom.Controls["QueryInfo"] as Label;
            Hashtable ht = lbquery.Tag as Hashtable;
            CtrlItemType.TextBox.Text = ht["ItemType"].ToString();
            CtrlItemType.ControlValue = ht["ItemTypeID"].ToString();
            CtrlItemType.RefID = ht["ItemTypeID"].ToString();
            CtlItemName.TextBox.Text = ht["ItemName"].ToString();
            CtlItemName.ControlValue = ht["ItemID"].ToString();
            CtlItemName.RefID = ht["ItemID"].ToString();
            exCheckBox1.Checked = Tools.GetBoolColumnValue(ht["IsBackItem"].ToString());
            exCheckBox2.Checked = Tools.GetBoolColumnValue(ht["IsPresell"].ToString());
            if (!ht["Date"].ToString().Equals(""))
            {
                this.exDatePickerRang1.ControlValue = ht["Date"].ToString();
            }

        }
        /// <summary>
        /// Replaces the designer captions, texts and tooltips with resource strings; exCheckBox2
        /// uses one resource for its caption, text and tooltip.
        /// </summary>
        private void ApplyUIText()
        {
            this.exDatePickerRang1.Caption = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultSell_exDatePickerRang1_Caption;
            this.exDatePickerRang1.ToolTips = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultSell_exDatePickerRang1_ToolTips;
            this.CtrlItemType.Caption = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultSell_CtrlItemType_Caption;
            this.CtrlItemType.ToolTips = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultSell_CtrlItemType_ToolTips;
            this.CtlItemName.Caption = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultSell_CtlItemName_Caption;
            this.CtlItemName.ToolTips = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultSell_CtlItemName_ToolTips;
            this.exCheckBox1.Caption = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultSell_exCheckBox1_Caption;
            this.exCheckBox1.Text = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultSell_exCheckBox1_Text;
            this.exCheckBox1.ToolTips = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultSell_exCheckBox1_ToolTips;
            this.btnCancel.Text = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultSell_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultSell_btnOK_Text;
            this.Text = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireConsultSell_Text;
            exCheckBox2.Caption =UFIDA_Retail_InputData.RES_STR_INFO_0178;
            exCheckBox2.Text = UFIDA_Retail_InputData.RES_STR_INFO_0178;
            exCheckBox2.ToolTips=UFIDA_Retail_InputData.RES_STR_INFO_0178;
        }
    }
}
