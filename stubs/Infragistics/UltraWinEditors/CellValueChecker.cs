// Stand-in for Infragistics (Infragistics.Win.UltraWinEditors): checks a value typed into a cell
// against the column's MinValue and MaxValue. Written for the program's callers; not the
// vendor's code.
using System;
using System.Globalization;
using Infragistics.Win.UltraWinGrid;

namespace Infragistics.Win.UltraWinEditors
{
    internal static class CellValueChecker
    {
        /// <summary>Null when the text is acceptable for the column, else the reason it is not.</summary>
        public static string Check(UltraGridColumn column, string text)
        {
            if (string.IsNullOrEmpty(text) || (column.MinValue == null && column.MaxValue == null))
            {
                return null;
            }
            decimal value;
            if (!decimal.TryParse(text, NumberStyles.Any, CultureInfo.CurrentCulture, out value))
            {
                return null;
            }
            if (column.MinValue != null && value < Convert.ToDecimal(column.MinValue, CultureInfo.InvariantCulture))
            {
                return string.Format(CultureInfo.CurrentCulture, "{0} < {1}", text, column.MinValue);
            }
            if (column.MaxValue != null && value > Convert.ToDecimal(column.MaxValue, CultureInfo.InvariantCulture))
            {
                return string.Format(CultureInfo.CurrentCulture, "{0} > {1}", text, column.MaxValue);
            }
            return null;
        }
    }
}
