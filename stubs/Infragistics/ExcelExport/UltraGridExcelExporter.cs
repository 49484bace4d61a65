// Stand-in for Infragistics (Infragistics.Win.UltraWinGrid.ExcelExport): copies what a grid shows
// (the shown columns in screen order, with their captions, the rows and the summary line) into a
// worksheet of a new workbook. Written for the program's callers; not the vendor's code.
using System;
using System.Collections.Generic;
using System.Globalization;
using Infragistics.Excel;
using NPOI.SS.UserModel;

namespace Infragistics.Win.UltraWinGrid.ExcelExport
{
    public class UltraGridExcelExporter
    {
        /// <summary>A new workbook holding the grid in one worksheet of the given name.</summary>
        public Workbook ExportNew(UltraGridBase grid, string worksheetName)
        {
            Workbook workbook = new Workbook();
            ISheet sheet = workbook.AddWorksheet(worksheetName);
            ICellStyle headerStyle = workbook.Book.CreateCellStyle();
            IFont bold = workbook.Book.CreateFont();
            bold.Boldweight = (short)FontBoldWeight.Bold;
            headerStyle.SetFont(bold);

            // Only band 0 is written, and columns of zero width are left out. The library's
            // exporter also writes the rows of child bands and raises export events, which this
            // class does not have.
            List<UltraGridColumn> columns = grid.DisplayLayout.Bands[0].VisibleColumnsInOrder().FindAll(c => c.Width > 0);
            IRow header = sheet.CreateRow(0);
            for (int i = 0; i < columns.Count; i++)
            {
                ICell cell = header.CreateCell(i);
                cell.SetCellValue(columns[i].Header.Caption);
                cell.CellStyle = headerStyle;
                sheet.SetColumnWidth(i, Math.Min(255, Math.Max(4, columns[i].Width / 7 + 2)) * 256);
            }

            int rowIndex = 1;
            foreach (UltraGridRow row in grid.Rows)
            {
                if (row.Hidden)
                {
                    continue;
                }
                IRow target = sheet.CreateRow(rowIndex++);
                for (int i = 0; i < columns.Count; i++)
                {
                    UltraGridCell source = row.Cells[columns[i]];
                    WriteCell(target.CreateCell(i), columns[i], source.Value, source.Text);
                }
            }

            SummaryValuesCollection summaries = grid.Rows.SummaryValues;
            if (summaries.Count > 0)
            {
                IRow total = sheet.CreateRow(rowIndex);
                foreach (SummaryValue value in summaries)
                {
                    int index = columns.IndexOf(value.SummarySettings.SourceColumn);
                    if (index >= 0)
                    {
                        ICell cell = total.CreateCell(index);
                        cell.SetCellValue(value.SummaryText);
                        cell.CellStyle = headerStyle;
                    }
                }
            }
            return workbook;
        }

        private static void WriteCell(ICell cell, UltraGridColumn column, object value, string text)
        {
            if (value == null || value == DBNull.Value)
            {
                return;
            }
            if (column.Formula.Length > 0)
            {
                cell.SetCellValue(text);
            }
            else if (value is bool)
            {
                cell.SetCellValue((bool)value);
            }
            else if (value is decimal || value is double || value is float || value is int || value is long || value is short)
            {
                cell.SetCellValue(Convert.ToDouble(value, CultureInfo.InvariantCulture));
            }
            else
            {
                cell.SetCellValue(text);
            }
        }
    }
}
