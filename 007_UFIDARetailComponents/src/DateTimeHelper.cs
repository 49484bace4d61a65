/*
 * Supplies the date start values a template names by method. Each value is computed from the local
 * clock at the moment it is called.
 */
using System;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 模板中 Type="FUNCTION" 的日期初值：Value 为本类的方法名（无参数，返回日期）
    /// </summary>
    public class DateTimeHelper
    {
        public DateTime Now()
        {
            return DateTime.Now;
        }

        public DateTime Today()
        {
            return DateTime.Today;
        }

        public DateTime Yesterday()
        {
            return DateTime.Today.AddDays(-1);
        }

        public DateTime FirstDayOfMonth()
        {
            return new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
        }

        public DateTime LastDayOfMonth()
        {
            // Adding a month to the first of the month and stepping back one day gives the last
            // day; for February in a leap year, the first of March minus one day is the 29th.
            return FirstDayOfMonth().AddMonths(1).AddDays(-1);
        }

        public DateTime FirstDayOfYear()
        {
            return new DateTime(DateTime.Today.Year, 1, 1);
        }
    }
}
