/*
 * Builds a membership growth report that counts new members per card class in month or week
 * periods. GetVidCardClassColumns gives the report one column definition per selected card class.
 * ProcessVipApplyTable swaps the query result for a period-by-class table: CreateTargetTable adds
 * the columns, FillPeriod adds the period rows, and FillTargetTable adds up the counts, in that
 * order. Both paths read the classes through GetVIPCardClassTable, so column mapping names match
 * the target table's class code columns. VipReportApplyLoaded wires the period-type combo so the
 * week-start combo is enabled only for weekly periods (value "1").
 */
using System;
using UFIDA.Retail.Report;
using System.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;
namespace UFIDA.Retail.VipDoWith
{
    /// <summary>
    /// 会员发展情况报表
    /// </summary>
    public class VIPReportApply
    {
        #region 会员发展情况
        /// <summary>
        /// 获取所需列
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        /// <returns></returns>
        public DataTable GetVidCardClassColumns(object sender, ReportEventArgs e)
        {
            try
            {
                // Each row of this table describes one report column; the fields set below are its
                // column properties.
                DataTable dtReturn = ReportHelper.CreateReportColumnsTable();
                //获取参数
                DataTable dtVIPCardClasses = GetVIPCardClassTable(e);
                DataRow drColumn;
                // Adds one column per selected card class, in the class-code order returned by the
                // query.
                foreach (DataRow drClass in dtVIPCardClasses.Rows)
                {
                    drColumn = dtReturn.NewRow();
                    //添加列信息到列属性表
                    drColumn = dtReturn.NewRow();
                    drColumn["Caption"] = drClass["fchrVIPCardClassName"];
                    // The mapping name is the class code, which is also the name of the matching
                    // int column that CreateTargetTable adds to the presentation table.
                    drColumn["MappingName"] = drClass["fchrVIPCardClassCode"];
                    drColumn["Format"] = "";
                    drColumn["Width"] = "100";
                    drColumn["Align"] = "2";
                    drColumn["AllowSort"] = "0";
                    drColumn["AllowTotal"] = "0";
                    drColumn["Hidden"] = "0";
                    drColumn["AllowColLock"] = "1";
                    drColumn["ColLockState"] = "0";
                    drColumn["AllowRowSummary"] = "1";
                    drColumn["ShowSummary"] = "1";
                    drColumn["ShowSummaryType"] = "1";
                    drColumn["AllowFilter"] = "1";
                    dtReturn.Rows.Add(drColumn);
                }
                return dtReturn;

            }
            catch (Exception exp)
            {
                // On any failure the error is shown to the user and null is returned instead of a
                // column table.
                RetailMessageBox.ShowError(exp.Message);
                return null;
            }
        }
        /// <summary>
        /// 获取会员卡类型
        /// </summary>
        /// <param name="e"></param>
        private DataTable GetVIPCardClassTable(ReportEventArgs e)
        {
            RefControl rcVipClasses = e.QueryControls["vipCardClassIDs"] as RefControl;
            // The control value is a single string holding the selected class IDs; doubling single
            // quotes keeps it inside the SQL string literal below.
            string vipClassIDs = rcVipClasses.ControlValue;
            vipClassIDs = (vipClassIDs ?? string.Empty).Replace("'", "''");
            // A class matches when its ID text appears anywhere in the selected-ID string; an
            // empty string matches every class.
            string sqlVipClass = string.Format("select * from VIPCardClass where patindex('%' + cast(fchrVIPCardClassID as varchar(100)) +'%' , '{0}') > 0 or '{0}' = '' order by fchrVIPCardClassCode", vipClassIDs);
            DataTable dtVIPCardClasses = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlVipClass);
            return dtVIPCardClasses;
        }
        /// <summary>
        /// 加工成呈现表
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        /// <returns></returns>
        public DataSet ProcessVipApplyTable(object sender, ReportEventArgs e)
        {
            try
            {
                // Each raw row must carry fchrVIPCardClassCode, VIPCount and ApplyDate, which
                // FillTargetTable reads.
                DataTable dtReceive = e.DataSource.Tables[0];
                //数据处理
                DataTable dtTarget = CreateTargetTable(e);
                // Period rows must exist before FillTargetTable runs, because it only adds counts
                // to rows that are already there.
                this.FillPeriod(dtTarget, e);
                FillTargetTable(dtTarget, dtReceive);
                //替换返回数据集表
                e.DataSource.Tables.Clear();
                e.DataSource.Tables.Add(dtTarget);
            }
            catch (Exception exp)
            {
                // A failure only raises a warning, and the data set is returned as far as it got.
                RetailMessageBox.ShowWarning(exp.Message);
            }
            return e.DataSource;
        }
        /// <summary>
        /// 填写期间
        /// </summary>
        /// <param name="dtTarget"></param>
        /// <param name="e"></param>
        private void FillPeriod(DataTable dtTarget, ReportEventArgs e)
        {
            ExComboBox cmbPeriod = e.QueryControls["periodType"] as ExComboBox;
            string period = cmbPeriod.ControlValue;
            ExDatePicker dtStart = e.QueryControls["startDate"] as ExDatePicker;
            DateTime dtStartDate = Convert.ToDateTime(dtStart.ControlValue);
            ExDatePicker dtEnd = e.QueryControls["endDate"] as ExDatePicker;
            DateTime dtEndDate = Convert.ToDateTime(dtEnd.ControlValue);
            ExComboBox cmbWeekStart = e.QueryControls["weekStart"] as ExComboBox;
            string weekStart = cmbWeekStart.ControlValue;
            DayOfWeek weekStartDay = DayOfWeek.Monday;
            DayOfWeek weekEndDay = DayOfWeek.Sunday;
            // The Monday-to-Sunday defaults stay when weekStart matches none of the cases.
            SetWeekStartAndEnd(weekStart, ref weekStartDay, ref weekEndDay);
            // "0" selects calendar months; any other value selects weeks.
            if (period == "0")
            {
                FillMonthPeriod(dtTarget, dtStartDate, dtEndDate);
            }
            else
            {
                FillWeekPeriod(dtTarget, dtStartDate, dtEndDate, weekStartDay, weekEndDay);
            }
        }

        /// <summary>
        /// 设置周开始和周结束
        /// </summary>
        /// <param name="weekStart"></param>
        /// <param name="weekStartDay"></param>
        /// <param name="weekEndDay"></param>
        private void SetWeekStartAndEnd(string weekStart, ref DayOfWeek weekStartDay, ref DayOfWeek weekEndDay)
        {
            // In each case the end day is the day before the start day, so a full week spans seven
            // days.
            switch (weekStart)
            { 
                case "0":
                    weekStartDay = DayOfWeek.Sunday;
                    weekEndDay = DayOfWeek.Saturday;
                    break;
                case "1":
                    weekStartDay = DayOfWeek.Monday;
                    weekEndDay = DayOfWeek.Sunday;
                    break;
                case "2":
                    weekStartDay = DayOfWeek.Tuesday;
                    weekEndDay = DayOfWeek.Monday;
                    break;
                case "3":
                    weekStartDay = DayOfWeek.Wednesday;
                    weekEndDay = DayOfWeek.Tuesday;
                    break;
                case "4":
                    weekStartDay = DayOfWeek.Thursday;
                    weekEndDay = DayOfWeek.Wednesday;
                    break;
                case "5":
                    weekStartDay = DayOfWeek.Friday;
                    weekEndDay = DayOfWeek.Thursday;
                    break;
                case "6":
                    weekStartDay = DayOfWeek.Saturday;
                    weekEndDay = DayOfWeek.Friday;
                    break;
            }
        }

        /// <summary>
        /// 填写周期间
        /// </summary>
        /// <param name="dtTarget"></param>
        /// <param name="dtStartDate"></param>
        /// <param name="dtEndDate"></param>
        /// <param name="weekStartDay"></param>
        /// <param name="weekEndDay"></param>
        private void FillWeekPeriod(DataTable dtTarget, DateTime dtStartDate, DateTime dtEndDate, DayOfWeek weekStartDay, DayOfWeek weekEndDay)
        {
            // Starting at the range start means the first row may be a partial week that begins
            // mid-week.
            DateTime periodStart = dtStartDate;
            DateTime periodEnd = dtEndDate;
            for (DateTime dtCurrent = dtStartDate; dtCurrent <= dtEndDate; dtCurrent = dtCurrent.AddDays(1))
            {
                if (dtCurrent.DayOfWeek == weekStartDay)
                {
                    periodStart = dtCurrent;
                }
                // A row closes on the week's end day or on the last day of the range. Example: a
                // range from a Wednesday to the Tuesday two weeks later, with Monday-start weeks,
                // gives three rows: Wed–Sun, Mon–Sun and Mon–Tue. A last day that is also the end
                // day adds only one row.
                if (dtCurrent.DayOfWeek == weekEndDay || dtCurrent == dtEndDate)
                {
                    periodEnd = dtCurrent;
                    DataRow dr = dtTarget.NewRow();
                    dr["PeriodStart"] = periodStart;
                    dr["PeriodEnd"] = periodEnd;
                    dr["Period"] = string.Format("{0} -- {1}", periodStart.ToString("yyyy-MM-dd"), periodEnd.ToString("yyyy-MM-dd"));
                    dtTarget.Rows.Add(dr);
                }
            }
        }

        /// <summary>
        /// 填写月期间
        /// </summary>
        /// <param name="dtTarget"></param>
        /// <param name="dtStartDate"></param>
        /// <param name="dtEndDate"></param>
        private void FillMonthPeriod(DataTable dtTarget, DateTime dtStartDate, DateTime dtEndDate)
        {
            // The loop steps through the first day of each month from the start month to the end
            // month.
            DateTime dtStartPeriod = new DateTime(dtStartDate.Year, dtStartDate.Month, 1);
            DateTime dtEndPeriod = new DateTime(dtEndDate.Year, dtEndDate.Month, 1);
            for (DateTime dtCurrent = dtStartPeriod; dtCurrent <= dtEndPeriod; dtCurrent = dtCurrent.AddMonths(1))
            {
                // The first month begins at the actual start date, and later months begin on the
                // 1st.
                DateTime periodStart = dtStartDate;
                if (dtCurrent > dtStartPeriod)
                {
                    periodStart = new DateTime(dtCurrent.Year, dtCurrent.Month, 1);
                }
                DateTime periodEnd = dtEndDate;
                // Every month but the last ends on its last calendar day, and the last month ends
                // at the actual end date. Example: from the 15th of one month to the 10th of two
                // months later gives three rows. The first runs from the 15th to month end, the
                // second is the full middle month, and the third runs from the 1st to the 10th. A
                // range within one month gives one row.
                if (dtCurrent < dtEndPeriod)
                {
                    periodEnd = new DateTime(dtCurrent.Year, dtCurrent.Month, DateTime.DaysInMonth(dtCurrent.Year, dtCurrent.Month));
                }
                DataRow dr = dtTarget.NewRow();
                dr["PeriodStart"] = periodStart;
                dr["PeriodEnd"] = periodEnd;
                // The label is the month of the anchor date, not the clipped bounds.
                dr["Period"] = dtCurrent.ToString("yyyy-MM");
                dtTarget.Rows.Add(dr);
            }
        }

        /// <summary>
        /// 填写目标表
        /// </summary>
        /// <param name="dtTarget"></param>
        /// <param name="dtSource"></param>
        private void FillTargetTable(DataTable dtTarget, DataTable dtSource)
        {
            foreach (DataRow dr in dtTarget.Rows)
            {
                // Columns 0–2 are Period, PeriodStart and PeriodEnd. Every later column is an int
                // count, so each is set to zero first and the additions below start from 0.
                for (int index = 3; index < dtTarget.Columns.Count; index++)
                {
                    dr[index] = 0;
                }
            }
            foreach (DataRow dr in dtSource.Rows)
            {
                string vipClassCode = dr["fchrVIPCardClassCode"].ToString();
                int count = Convert.ToInt32(dr["VIPCount"]);
                DateTime applyDate = Convert.ToDateTime(dr["ApplyDate"]);
                // Periods from either filler do not overlap, so each source row adds its count to
                // at most one period row.
                foreach(DataRow drTarget in dtTarget.Rows)
                {
                    DateTime flag1 = Convert.ToDateTime(drTarget["PeriodStart"]);
                    DateTime flag2 = Convert.ToDateTime(drTarget["PeriodEnd"]);
                    // The match is inclusive at both ends; a date outside every period is not
                    // counted.
                    if (applyDate.Date >= flag1 && applyDate.Date <= flag2)
                    {
                        // The source class code must name a column from CreateTargetTable, or this
                        // indexer throws and ProcessVipApplyTable turns that into a warning.
                        drTarget[vipClassCode] = Convert.ToInt32(drTarget[vipClassCode]) + count;
                        // The total adds the same count, so it equals the sum of the class columns
                        // in that row.
                        drTarget["VIPCountTotal"] = Convert.ToInt32(drTarget["VIPCountTotal"]) + count;
                    }
                }
            }
        }

        /// <summary>
        /// 创建目标表
        /// </summary>
        /// <returns></returns>
        private DataTable CreateTargetTable(ReportEventArgs e)
        {
            DataTable dtVIPCardClasses = GetVIPCardClassTable(e);
            DataTable dtTarget = new DataTable();
            // Period has no type given, so it is a string column holding the month or week label.
            dtTarget.Columns.Add("Period");
            dtTarget.Columns.Add("PeriodStart",typeof(DateTime));
            dtTarget.Columns.Add("PeriodEnd", typeof(DateTime));
            foreach (DataRow dr in dtVIPCardClasses.Rows)
            {
                string code = dr["fchrVIPCardClassCode"].ToString();
                // The guard adds a repeated class code only once, so two classes with the same
                // code share one column.
                if (!dtTarget.Columns.Contains(code))
                {
                    dtTarget.Columns.Add(code, typeof(int));
                }
            }
            // The total is added after the class columns, so it falls in the zeroed range starting
            // at index 3.
            dtTarget.Columns.Add("VIPCountTotal", typeof(int));
            return dtTarget;
        }
        #endregion
        #region 磁卡类型应用动态
        /// <summary>
        /// 业务报表，资料加载后事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void VipReportApplyLoaded(object sender, ReportEventArgs e)
        {
            ExComboBox cmbPeriod = e.QueryControls["periodType"] as ExComboBox;
            // Subscribing here lets later changes to the period type toggle the week-start combo.
            cmbPeriod.ValueChanged += new EventHandler(cmbPeriodType_ValueChanged);
            string period = cmbPeriod.ControlValue;
            ExComboBox cmbWeekStart = e.QueryControls["weekStart"] as ExComboBox;
            // Sets the combo's first enabled state from the period type already selected.
            cmbWeekStart.Enabled = (period == "1");
        }

        /// <summary>
        /// 时间类型改变
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void cmbPeriodType_ValueChanged(object sender, EventArgs e)
        {
            ExComboBox cmb = sender as ExComboBox;
            string period = cmb.ControlValue;
            // The handler gets only the sender, so the week-start combo is looked up by name under
            // the same parent. When it is not found, nothing changes.
            ExComboBox cmbWeekStart = HandleEventHelper.GetControlByName("weekStart", cmb.Parent) as ExComboBox;
            if (cmbWeekStart != null)
            {
                cmbWeekStart.Enabled = (period == "1");
            }
        }
        #endregion
    }
}
