/*
 * Shows a small modal dialog for choosing a voucher date and an expected-arrival date, and applies
 * both to a host document form. ShowMe must run first: it stores the host as fatherForm and hooks
 * its Load and Shown events, and every later step reads that field. When the host is shown, this
 * dialog opens modally. On OK it checks the dates, copies them into the host's header and detail
 * rows, and refreshes each detail row's stock and lunar-quantity columns through database queries.
 * Closing without OK closes the host too. Only after the dialog returns are the host's warehouse,
 * vendor and sale-type reference controls locked against each other.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Windows.Forms;

using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using System.Text;


namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// FrmRequireVouchDatePicker 的摘要说明。
    /// </summary>
    public class FrmRequireVouchDatePicker : System.Windows.Forms.Form
    {
        /// <summary>
        /// Host form set by ShowMe; it stays null until then, and the closing and data-copy code
        /// then does nothing.
        /// </summary>
        private System.Windows.Forms.Form fatherForm;
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Button btnOk;
        private UFIDA.Retail.Components.ExDatePicker exDatePickerVouch;
        private UFIDA.Retail.Components.ExDatePicker exDatePickerItem;
        private System.Windows.Forms.GroupBox groupBox1;

        public FrmRequireVouchDatePicker()
        {
            //
            // Windows 窗体设计器支持所必需的
            //
            InitializeComponent();

            // Must follow InitializeComponent, because it assigns resource texts to controls that
            // only exist once the designer code has created them.
            ApplyUIText();

            // Both pickers start at the login date from system parameters, formatted with the
            // system date format, which replaces the designer's fixed sample date.
            DateTime gLoginTime = SysPara.GetDateTime("LoginDate");

            this.exDatePickerItem.ControlValue = gLoginTime.ToString(SysPara.FormatDate());
            this.exDatePickerVouch.ControlValue = gLoginTime.ToString(SysPara.FormatDate());
        }

        /// <summary>
        /// Entry point called with the host form as sender; it only subscribes to events, so the
        /// dialog appears later when the host raises Shown.
        /// </summary>
        public void ShowMe(Object sender, ExternalMethodCallArgs args)
        {
            fatherForm = sender as Form;

            #region 加载事件
            fatherForm.Load += new EventHandler(fatherForm_Load);
            fatherForm.Shown += new EventHandler(fatherForm_Shown);
            #endregion
        }

        void fatherForm_Shown(object sender, EventArgs e)
        {
            // Blocks until the dialog closes, so FormClosing, together with its copy of dates and
            // stock refresh, finishes before the locking below runs.
            this.ShowDialog();

            #region 预订单锁ptype 不能修改仓库 代销锁ptype
            frmMain objMain = sender as frmMain;
            RefControl rndControl = HandleEventHelper.FindControl("fchrRequireWarehouseID", objMain) as RefControl;
            RefControl vendorControl = HandleEventHelper.FindControl("fchrVenID", objMain) as RefControl;
            RefControl saleTypeControl = HandleEventHelper.FindControl("fchrSaleTypeID", objMain) as RefControl;
            // Locks only when both warehouse and vendor controls are found. A filled vendor
            // disables the warehouse, and a filled warehouse disables the vendor and, if present,
            // the sale type; when both are filled, all of them end up disabled.
            if (rndControl != null && vendorControl != null)
            {
                if (vendorControl.ControlValue != "")
                {
                    rndControl.EnableControl = "False";
                }
                if (rndControl.ControlValue != "")
                {
                    vendorControl.EnableControl = "False";
                    if (saleTypeControl != null)
                    {
                        saleTypeControl.EnableControl = "False";
                    }
                }
            }
            #endregion

        }

        void fatherForm_Load(object sender, System.EventArgs e)
        {
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            #region 20080428 新需求，.当单据日期>本地服务器日期，则不允许作废。提示：单据日期不能大于当前系统日期。
            // Delegates the voucher-date check to a shared utility and leaves the dialog open when
            // it fails.
            if (!(UtilityOperate.BillDateOrCloseOffDateCompare(this.exDatePickerVouch.ControlValue)))
            {
                return;
            }
            #endregion  
            // Both values are parsed as dates; for example, a voucher date of the 10th with an
            // arrival date of the 9th of the same month shows the warning and keeps the dialog
            // open.
            if (DateTime.Parse(this.exDatePickerItem.ControlValue) < DateTime.Parse(this.exDatePickerVouch.ControlValue))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0053);
                return;
            }
          
            // The host's temporary require-date picker is optional; when it is missing, the dialog
            // still closes with OK.
            ExDatePicker objPickDate = HandleEventHelper.FindControl("fdtmTempRequireDate", this.fatherForm) as ExDatePicker;
            if (objPickDate != null)
            {
                Form objFrm = (objPickDate as Control).FindForm();
                //框架原始Label,名字没什么可读性，改成ValueChanged
                Label VC_Label = new Label();
                // Reuses an existing label named "ValueChanged" on the picker's form, or otherwise
                // adds a hidden zero-width one, so the marker exists before the picker value is
                // set below.
                if (objFrm.Controls.ContainsKey("ValueChanged"))
                {
                    VC_Label = (objFrm.Controls["ValueChanged"] as Label);
                }
                else
                {
                    VC_Label.Name = "ValueChanged";
                    VC_Label.Tag = 2;
                    VC_Label.Width = 0;
                    VC_Label.Visible = false;
                    objFrm.Controls.Add(VC_Label);
                }
                
                objPickDate.ControlValue = this.exDatePickerItem.ControlValue;
            }

            // Setting OK before Close is what makes FormClosing copy the data instead of closing
            // the host.
            this.DialogResult = DialogResult.OK;
            this.Close();
        }


        /// <summary>
        /// 本窗口的form关闭时检查本窗口DialogResult,若OK,则将本窗体中的单据日期及DTDetail的希望到货日期变更到主窗口.
        /// </summary>
        private void FrmRequireVouchDatePicker_FormClosing(object sender, FormClosingEventArgs e)
        {
            // A modal dialog closed by the Cancel button or the window's close box reports Cancel,
            // so every close except OK also closes the host form.
            if (fatherForm != null)
            {
                if (this.DialogResult == DialogResult.OK)
                {
                    this.ChangeFatherFormData();
                    frmMain objMain = fatherForm as frmMain;
                    // isCopy is true here, so every counted row gets its out quantity reset to
                    // zero.
                    StockQuantity(objMain, true);
                }
                else
                {
                    fatherForm.Close();
                }
            }
        }

        /// <summary>
        /// 当此窗口OK关闭时,将本窗口控件的值应用到主窗体
        /// </summary>
        private void ChangeFatherFormData()
        {
            if (fatherForm != null)
            {
                //更新单据日期数据
                ExDatePicker fdtmDate = HandleEventHelper.FindControl("fdtmDate", fatherForm) as ExDatePicker;
                // The voucher date is written before the detail-column check, so the header date
                // changes even when the detail rows are left alone.
                fdtmDate.ControlValue = this.exDatePickerVouch.ControlValue;

                // 更新希望到货日期数据
                ExUltraGrid NAME382 = HandleEventHelper.FindControl("NAME382", fatherForm) as ExUltraGrid;
                DataSet dataSet = (DataSet)NAME382.DataSource;

                DataTable dtDetail = dataSet.Tables["DTDetail"];

                // DataTable column names match without regard to case, so this is the same column
                // that later reads call fdtmRequireDate.
                if (!dtDetail.Columns.Contains("fdtmrequiredate"))
                {
                    return;
                }

                foreach (DataRow dr in dtDetail.Rows)
                {
                    dr["fdtmrequiredate"] = this.exDatePickerItem.ControlValue;
                }
            }
        }

        /// <summary>
        /// Works on the DTDetail table bound to the host grid NAME382 and runs up to four database
        /// queries per row, so its cost grows with the row count.
        /// </summary>
        public void StockQuantity(frmMain objMain, bool isCopy)
        {
            ExUltraGrid dg = HandleEventHelper.FindControl("NAME382", objMain) as ExUltraGrid;
            DataSet ds = dg.DataSource as DataSet;
            DataTable dtDetail = ds.Tables["DTDetail"];

            string _itemId = "";
            for (int i = 0; i < dtDetail.Rows.Count; i++)
            {

                // Rows that are deleted, detached or have no item ID are left untouched.
                if (dtDetail.Rows[i].RowState == DataRowState.Deleted || dtDetail.Rows[i].RowState == DataRowState.Detached)
                {
                    continue;
                }

                _itemId = Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrItemID"]);

                if (_itemId.Equals(""))
                {
                    continue;
                }

                //不是主辅计量单位
                if (Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrUnitID"]) != Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrRMUnitID"])
                    && (Tools.GetDblColumnValue(dtDetail.Rows[i]["flotRate"])) != 0)
                {
                    // When the row's unit differs from its fchrRMUnitID and the rate is nonzero,
                    // stock is scaled by the rate: 120 in stock at rate 0.5 gives 60. Otherwise
                    // the raw stock sum is stored.
                    dtDetail.Rows[i]["flotStockQuantity"] = RowsStocks(dtDetail.Rows[i]) * Tools.GetDblColumnValue(dtDetail.Rows[i]["flotRate"]);
                }
                else
                {
                    dtDetail.Rows[i]["flotStockQuantity"] = RowsStocks(dtDetail.Rows[i]);
                }
                // An empty out quantity is set to zero, and when isCopy is true every counted row
                // is set to zero.
                if (dtDetail.Rows[i]["flotOutQuantity"].ToString().Equals("") || isCopy)
                {
                    dtDetail.Rows[i]["flotOutQuantity"] = 0;

                }

                if (dtDetail.Columns.Contains("flotLunarQuantity"))
                {
                    double value = GetLunarQuantityValue(dtDetail.Rows[i]);
                    // A zero sum clears the cell to an empty string. Otherwise the value is
                    // queried a second time, scaled by the same unit rule as the stock, and
                    // formatted with the system quantity format.
                    if (value == 0)
                    {
                        dtDetail.Rows[i]["flotLunarQuantity"] = "";
                    }
                    else
                    {
                        if (Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrUnitID"]) != Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrRMUnitID"])
                       && (Tools.GetDblColumnValue(dtDetail.Rows[i]["flotRate"])) != 0)
                        {
                            dtDetail.Rows[i]["flotLunarQuantity"] = (this.GetLunarQuantityValue(dtDetail.Rows[i]) * Tools.GetDblColumnValue(dtDetail.Rows[i]["flotRate"])).ToString(SysPara.FormatQuantity());
                        }
                        else
                        {
                            dtDetail.Rows[i]["flotLunarQuantity"] = this.GetLunarQuantityValue(dtDetail.Rows[i]).ToString(SysPara.FormatQuantity());
                        }
                    }
                    // Filled only when the table has the flotLunarQuantity column.
                    dtDetail.Rows[i]["fdtmLunarRequireDate"] = GetNLRequireDateValue(dtDetail.Rows[i]);
                }
            }
        }

        /// <summary>
        /// 计算阴历
        /// </summary>
        /// <param name="objRow"></param>
        public double GetLunarQuantityValue(DataRow objRow)
        {
            StringBuilder strSql = new StringBuilder();
            List<SqlParameter> parameters = new List<SqlParameter>();
            // The row's require date is moved back one month; .NET clamps the day, so the 31st of
            // a month whose previous month has 30 days becomes the 30th.
            string fdtmRequireDate = objRow["fdtmRequireDate"].ToString();
            DateTime datRequireDate= Tools.GetDateTime(fdtmRequireDate);
            datRequireDate=datRequireDate.AddMonths(-1);
            //根据当前日期获取上个月的阴历日期
             string lastMonthLunarDate = GetLunarRequireDateValueByDate(datRequireDate);

             // The batch first writes to the database, filling any RetailVouch row that has a null
             // fdtmLunarDate from its fdtmDate, so the filter below can match those vouchers.
             strSql.Append(" update RetailVouch Set fdtmLunarDate=dbo.f_ConvertSolarToLunar(fdtmDate,0) ");
             strSql.Append(" where fdtmLunarDate is null;");
            strSql.Append(" Select  sum(flotQuantity)");
            strSql.Append(" from RetailVouchDetail INNER JOIN RetailVouch ON  ");
            strSql.Append(" dbo.RetailVouch.fchrRetailVouchID = dbo.RetailVouchDetail.fchrRetailVouchID  Where ");
            strSql.Append("fchrItemID=@ItemID ");
            parameters.Add(new SqlParameter("@ItemID", objRow["fchrItemID"].ToString()));
            // The range covers the one converted day, from its start to 23:59:59.
            strSql.Append("And fdtmLunarDate>=@LunarDateFrom ");
            parameters.Add(new SqlParameter("@LunarDateFrom", lastMonthLunarDate));
            strSql.Append("And fdtmLunarDate<=@LunarDateTo ");
            parameters.Add(new SqlParameter("@LunarDateTo", lastMonthLunarDate + " 23:59:59"));
            strSql.Append(" And IsNull(ftinState,0)=1 And IsNull(fbitNegative,9)=0 ");//ftinState=1表示已流转，即已审核 fbitnegative=0表示正单
            strSql.Append(" AND fchrCode<>'LS' AND fchrCode<>'TH' ");//销售单，退货单 
            // All ten free columns must match the row exactly, with NULL treated as empty;
            // RowsStocks, by contrast, filters only on the non-empty ones.
            for (int i = 1; i <= 10; i++)
            {
                strSql.AppendFormat(" And IsNull(fchrFree{0},'')=@Free{0} ", i.ToString());
                parameters.Add(new SqlParameter("@Free" + i.ToString(), objRow["fchrFree" + i.ToString()].ToString()));
            }
            object obj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql.ToString(), parameters.ToArray());
            return Tools.GetDblColumnValue(obj);
        }
        /// <summary>
        /// 根据阳历日期获取阴历日期
        /// </summary>
        /// <param name="fdtmRequireDate"></param>
        /// <returns></returns>
        private string GetLunarRequireDateValueByDate(DateTime fdtmRequireDate)
        {
            StringBuilder strSql = new StringBuilder();
            // The date goes into the SQL text as yyyy-MM-dd with function argument 0. Only the
            // text before the first space of the result is kept.
            strSql.AppendFormat("select dbo.f_ConvertSolarToLunar('{0}',0) ", fdtmRequireDate.ToString("yyyy-MM-dd"));
            object obj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql.ToString());
            return obj.ToString().Split(" ".ToCharArray())[0];
        }
        /// <summary>
        /// 获取阴历日期
        /// </summary>
        /// <param name="fdtmRequireDate"></param>
        /// <returns></returns>
        private DateTime GetLunarRequireDateValueByDate(string fdtmRequireDate)
        {
            StringBuilder strSql = new StringBuilder();
            strSql.Append("select dbo.f_ConvertSolarToLunar(@RequireDate,0) ");
            object obj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql.ToString(), new SqlParameter("@RequireDate", fdtmRequireDate));
            // Same conversion with a parameter instead of inline text, but the first token is
            // parsed into a DateTime.
            return Tools.GetDateTime(obj.ToString().Split(" ".ToCharArray())[0]);
        }

        /// <summary>
        /// 获取阴历日期
        /// </summary>
        /// <param name="objRow"></param>
        /// <returns></returns>
        private string GetNLRequireDateValue(DataRow objRow)
        {
            string fdtmRequireDate = objRow["fdtmRequireDate"].ToString();
            StringBuilder strSql = new StringBuilder();
            // Uses argument 1, unlike the two conversions above, and returns the first
            // space-separated token as text.
            strSql.Append("select dbo.f_ConvertSolarToLunar(@RequireDate,1) ");
            object obj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql.ToString(), new SqlParameter("@RequireDate", fdtmRequireDate));
            return obj.ToString().Split(" ".ToCharArray())[0];
        }

        /// <summary>
        /// Sums ItemStocks quantity for the row's item without waiting on locks (NoLock hint).
        /// </summary>
        private double RowsStocks(DataRow objRow)
        {
            StringBuilder strSql = new StringBuilder();
            List<SqlParameter> parameters = new List<SqlParameter>();
            strSql.Append("Select Sum(flotQuantity) as flotQuantity From ItemStocks  WITH(NoLock)  where ");
            strSql.Append(" fchrItemID=@ItemID");
            parameters.Add(new SqlParameter("@ItemID", objRow["fchrItemID"].ToString()));
            string strSortInfo = "fchrFree";
            string fchrFree = "";
            // Adds a predicate only for non-empty free columns: with just fchrFree1 and fchrFree3
            // set, exactly two extra conditions are added. Column names come from a fixed prefix
            // and index, while the values go in as parameters.
            for (int i = 1; i <= 10; i++)
            {
                fchrFree = Tools.GetStringColumnValue(objRow[strSortInfo + i.ToString()]);
                if (!fchrFree.Equals(""))
                {
                    strSql.AppendFormat(" And {0}=@Free{1}", strSortInfo + i.ToString(), i.ToString());
                    parameters.Add(new SqlParameter("@Free" + i.ToString(), fchrFree));
                }
            }

            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSql.ToString(), parameters.ToArray());

            double dblQty = 0;
            // An aggregate without GROUP BY returns one row, and its value is converted by the
            // shared numeric helper.
            if (ds.Tables[0].Rows.Count > 0)
            {
                dblQty = Tools.GetDblColumnValue(ds.Tables[0].Rows[0]["flotQuantity"]);
            }
            return dblQty;
        }

        /// <summary>
        /// 对界面控件进行赋值操作
        /// </summary>
        private void ApplyUIText()
        {
            // Replaces the designer's built-in texts with resource strings, so display text is
            // changed in resources rather than in InitializeComponent.
            this.btnCancel.Text = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireVouchDatePicker_btnCancel_Text;
            this.btnOk.Text = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireVouchDatePicker_btnOk_Text;
            this.exDatePickerVouch.Caption = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireVouchDatePicker_exDatePickerVouch_Caption;
            this.exDatePickerVouch.ToolTips = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireVouchDatePicker_exDatePickerVouch_ToolTips;
            this.exDatePickerItem.Caption = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireVouchDatePicker_exDatePickerItem_Caption;
            this.exDatePickerItem.ToolTips = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireVouchDatePicker_exDatePickerItem_ToolTips;
            this.Text = UFIDA_Retail_InputData.RES_STR_CONTROL_FrmRequireVouchDatePicker_Text;
        }
        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Only managed designer components are released, and only when called from Dispose
            // rather than from a finalizer.
            if (disposing)
            {
                if (components != null)
                {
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmRequireVouchDatePicker));
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnOk = new System.Windows.Forms.Button();
            this.exDatePickerVouch = new UFIDA.Retail.Components.ExDatePicker();
            this.exDatePickerItem = new UFIDA.Retail.Components.ExDatePicker();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.SuspendLayout();
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnCancel.Image = ((System.Drawing.Image)(resources.GetObject("btnCancel.Image")));
            this.btnCancel.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnCancel.Location = new System.Drawing.Point(151, 86);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnCancel.Size = new System.Drawing.Size(100, 28);
            this.btnCancel.TabIndex = 1;
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.TextAlign = System.Drawing.ContentAlignment.BottomRight;
            this.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;

            // 
            // btnOk
            // 
            this.btnOk.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnOk.Image = ((System.Drawing.Image)(resources.GetObject("btnOk.Image")));
            this.btnOk.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnOk.Location = new System.Drawing.Point(43, 86);
            this.btnOk.Name = "btnOk";
            this.btnOk.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnOk.Size = new System.Drawing.Size(100, 28);
            this.btnOk.TabIndex = 0;
            this.btnOk.Text = "确定(&O)";
            this.btnOk.TextAlign = System.Drawing.ContentAlignment.BottomRight;
            this.btnOk.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnOk.Click += new System.EventHandler(this.btnOk_Click);
            // 
            // exDatePickerVouch
            // 
            this.exDatePickerVouch.AutoCaptionWidth = false;
            this.exDatePickerVouch.AutoTitleWidth = "False";
            this.exDatePickerVouch.Caption = "单据日期:";
            this.exDatePickerVouch.Checked = "True";
            this.exDatePickerVouch.ColSpan = 1;
            this.exDatePickerVouch.ControlValue = "2008-09-11";
            this.exDatePickerVouch.DateFormat = "yyyy-MM-dd";
            this.exDatePickerVouch.EnableControl = "True";
            this.exDatePickerVouch.Format = "yyyy-MM-dd";
            this.exDatePickerVouch.IsTouchPanelStyle = false;
            this.exDatePickerVouch.Location = new System.Drawing.Point(19, 11);
            this.exDatePickerVouch.Name = "exDatePickerVouch";
            this.exDatePickerVouch.QueryValue = "2008-09-11";
            this.exDatePickerVouch.ReturnValueFormat = "";
            this.exDatePickerVouch.ShowCheckBox = "False";
            this.exDatePickerVouch.Size = new System.Drawing.Size(250, 21);
            this.exDatePickerVouch.TabIndex = 3;
            this.exDatePickerVouch.TextMaxLen = "";
            this.exDatePickerVouch.ToolTips = "单据日期";
            // 
            // exDatePickerItem
            // 
            this.exDatePickerItem.AutoCaptionWidth = false;
            this.exDatePickerItem.AutoTitleWidth = "False";
            this.exDatePickerItem.Caption = "希望到货日期:";
            this.exDatePickerItem.Checked = "True";
            this.exDatePickerItem.ColSpan = 1;
            this.exDatePickerItem.ControlValue = "2008-09-11";
            this.exDatePickerItem.DateFormat = "yyyy-MM-dd";
            this.exDatePickerItem.EnableControl = "True";
            this.exDatePickerItem.Format = "yyyy-MM-dd";
            this.exDatePickerItem.IsTouchPanelStyle = false;
            this.exDatePickerItem.Location = new System.Drawing.Point(19, 39);
            this.exDatePickerItem.Name = "exDatePickerItem";
            this.exDatePickerItem.QueryValue = "2008-09-11";
            this.exDatePickerItem.ReturnValueFormat = "";
            this.exDatePickerItem.ShowCheckBox = "False";
            this.exDatePickerItem.Size = new System.Drawing.Size(250, 21);
            this.exDatePickerItem.TabIndex = 4;
            this.exDatePickerItem.TextMaxLen = "";
            this.exDatePickerItem.ToolTips = "希望到货日期:";
            // 
            // groupBox1
            // 
            this.groupBox1.Location = new System.Drawing.Point(-8, 76);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(328, 4);
            this.groupBox1.TabIndex = 5;
            this.groupBox1.TabStop = false;
            // 
            // FrmRequireVouchDatePicker
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(300, 122);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOk);
            this.Controls.Add(this.exDatePickerItem);
            this.Controls.Add(this.exDatePickerVouch);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FrmRequireVouchDatePicker";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "日期选择";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.FrmRequireVouchDatePicker_FormClosing);
            this.ResumeLayout(false);

        }
        #endregion
    }
}
