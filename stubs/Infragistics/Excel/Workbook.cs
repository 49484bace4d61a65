// Stand-in for Infragistics (Infragistics.Excel): a workbook and the writer that saves it as an
// Excel 97-2003 (.xls, BIFF8) file, both on NPOI's HSSF workbook. Written for the program's
// callers; not the vendor's code.
using System;
using System.IO;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;

namespace Infragistics.Excel
{
    public class Workbook
    {
        private readonly HSSFWorkbook _book = new HSSFWorkbook();

        internal HSSFWorkbook Book { get { return _book; } }

        /// <summary>Number of worksheets.</summary>
        public int WorksheetCount { get { return _book.NumberOfSheets; } }

        /// <summary>Adds a worksheet; characters Excel does not allow in a sheet name are replaced.</summary>
        internal ISheet AddWorksheet(string name)
        {
            string safe = string.IsNullOrEmpty(name) ? "Sheet" + (_book.NumberOfSheets + 1) : name;
            foreach (char c in new[] { '\\', '/', '?', '*', '[', ']', ':' })
            {
                safe = safe.Replace(c, '_');
            }
            if (safe.Length > 31)
            {
                safe = safe.Substring(0, 31);
            }
            return _book.CreateSheet(safe);
        }
    }

    public static class BIFF8Writer
    {
        /// <summary>Writes the workbook to the file as an .xls workbook, replacing the file.</summary>
        public static void WriteWorkbookToFile(Workbook workbook, string fileName)
        {
            if (workbook == null)
            {
                throw new ArgumentNullException("workbook");
            }
            using (FileStream stream = new FileStream(fileName, FileMode.Create, FileAccess.Write))
            {
                workbook.Book.Write(stream);
            }
        }
    }
}
