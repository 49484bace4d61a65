/*
 * Builds a comma-separated export of the current retail form and writes it to a file the user
 * picks. ExportToCSVFile first gathers up to four tables into one DataSet: a title row with the
 * form caption, a header grid of control captions and texts, a body copied from the detail table
 * through the visible grid columns, and a footer of grid summaries. Only after that does it ask
 * for a path. Export then writes them in the fixed order title, header, body captions, body rows,
 * footer, with a blank line after the title and after the header. Failures while building or
 * writing are logged through Logger and not raised to the caller.
 */
using System;
using System.Data;
using System.Windows.Forms;
using System.Xml;
using System.IO;
using System.Diagnostics;
using System.Text;
using System.Globalization;
using UFIDA.Retail.DBResource;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Components
{
    public class CustomPrint
    {
        public CustomPrint()
        {
        }

        /// <summary>
        /// All four table builders run before the save dialog opens. A missing config node, header
        /// element, grid or detail table therefore throws into the catch below, and the user never
        /// sees the dialog. A builder that returns null, such as the footer when there are no
        /// summaries, is left out of the DataSet.
        /// </summary>
        public void ExportToCSVFile(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                if (sender == null)
                {
                    return; //这个虽然不应该出现, 但是不检查就会出异常信息.
                }
                DataSet ds = new DataSet();
                DataTable dt = GetTitleDataTable(args);
                if (dt != null)
                {
                    ds.Tables.Add(dt);
                }
                dt = GetHeaderDataTable(args);
                if (dt != null)
                {
                    ds.Tables.Add(dt);
                }
                dt = GetBodyDataTable(args);
                if (dt != null)
                {
                    ds.Tables.Add(dt);
                }
                dt = GetFooterDataTable(args);
                if (dt != null)
                {
                    ds.Tables.Add(dt);
                }

                // A null path means the dialog was not confirmed, so nothing is written.
                string filePath = GetExportFilePath();
                if (filePath == null)
                {
                    return;
                }
                Export(filePath, ds, args);
            }
            catch (Exception e)
            {
                Logger.WriteLine(e.Message);
            }
        }

        /// <summary>
        /// Builds one row of summary texts with the same column selection as the body, so each
        /// summary lines up under its body column. It returns null when there is no grid or when
        /// band 0 has no summaries, and Export then writes no footer.
        /// </summary>
        private DataTable GetFooterDataTable(ExternalMethodCallArgs args)
        {
            ExUltraGrid dataGrid = args.HandleEvent.GetDataGrid();
            if (dataGrid == null)
            {
                return null;
            }
            if (dataGrid.DisplayLayout.Bands[0].Summaries.Count == 0)
            {
                return null;
            }

            DataTable dt = new DataTable("Footer");
            // Walks the visible columns of band 0 in display order, starting from the first one in
            // the active column scroll region. Columns with zero width or an empty caption are
            // left out.
            for (Infragistics.Win.UltraWinGrid.UltraGridColumn col = dataGrid.DisplayLayout.Bands[0].GetFirstVisibleCol(dataGrid.ActiveColScrollRegion, false);
                col != null;
                col = col.GetRelatedVisibleColumn(Infragistics.Win.UltraWinGrid.VisibleRelation.Next)
                )
            {
                if (col.Width != 0 && col.Header.Caption != "")
                {
                    dt.Columns.Add(col.Key, typeof(string));
                }
            }
            DataRow row = dt.NewRow();
            foreach (DataColumn col in dt.Columns)
            {
                Infragistics.Win.UltraWinGrid.UltraGridColumn columnStyle = dataGrid.DisplayLayout.Bands[0].Columns[col.ColumnName];
                // Only columns that allow row summaries get a value. If several summaries share
                // one source column, the last one in SummaryValues wins. All other cells stay
                // empty.
                if (columnStyle.AllowRowSummaries == Infragistics.Win.UltraWinGrid.AllowRowSummaries.True)
                {
                    foreach (Infragistics.Win.UltraWinGrid.SummaryValue summary in dataGrid.Rows.SummaryValues)
                    {
                        if ( summary.SummarySettings.SourceColumn == columnStyle)
                        {
                            string value = GetCellValue(summary.SummaryText, columnStyle);
                            row[col] = value;
                        }
                    }
                }
            }
            dt.Rows.Add(row);
            return dt;
        }

        /// <summary>
        /// Makes a six-column, one-row table with the form caption in column 3. The written line is
        /// ",,,caption,,", so the caption lands in the fourth cell.
        /// </summary>
        private DataTable GetTitleDataTable(ExternalMethodCallArgs args)
        {
            DataTable dt = CreateEmptyTable(6);
            dt.Rows.Add(dt.NewRow());
            dt.TableName = "Title";
            dt.Rows[0][3] = args.HandleEvent.SourceForm.Text;
            return dt;
        }

        /// <summary>
        /// Shows a save dialog whose filter comes from a resource string. It returns the chosen
        /// path, or null for any result other than OK.
        /// </summary>
        private string GetExportFilePath()
        {
            SaveFileDialog saveDlg = new SaveFileDialog();
            saveDlg.DefaultExt = ".csv";
            saveDlg.Filter = UFIDA_Retail_Components.RES_STR_INFO_0347;
            DialogResult result = saveDlg.ShowDialog();
            if (result == DialogResult.OK)
            {
                string filePath = saveDlg.FileName;
                // The check is case-sensitive, so a name ending in ".CSV" gets a second extension.
                if (!filePath.EndsWith(".csv"))
                {
                    filePath += ".csv";
                }
                return filePath;
            }
            return null;
        }

        /// <summary>
        /// Lays out the kept controls of the main container as caption/text pairs, with columnCount
        /// pairs per row. The table therefore has twice columnCount columns.
        /// </summary>
        private DataTable GetHeaderDataTable(ExternalMethodCallArgs args)
        {
            if (args.ConfigNode == null)
            {
                throw new Exception("Can't find config node.");
            }
            XmlDocument configXmlDocument = args.ConfigNode.OwnerDocument;
            // Takes the first ExportSettingsHeader element anywhere in the config document, not
            // only under the config node.
            XmlElement headerSettings = configXmlDocument.GetElementsByTagName("ExportSettingsHeader")[0] as XmlElement;
            if (headerSettings == null)
            {
                throw new Exception("Can't find <ExportSettingsHeader> node.");
            }
            int columnCount = Tools.GetIntAttribute(headerSettings, "ColumnCount");
            // A ColumnCount of zero is treated as three pairs per row.
            if (columnCount == 0)
            {
                columnCount = 3;
            }

            DataTable dt = CreateEmptyTable(columnCount * 2);
            dt.TableName = "Header";
            int index = 0;
            Control.ControlCollection mainControlContainer = HandleEventHelper.GetMainControlContainerFromMainForm(args.HandleEvent.SourceForm);
            foreach (Control ctrl in mainControlContainer)
            {
                // Controls that have zero width, are hidden or have no name are skipped and do not
                // use up a slot.
                if (ctrl.Width != 0 && ctrl.Visible && ctrl.Name != "")
                {
                    string captionText = HandleEventHelper.GetControlCaption(ctrl);
                    string controlText = HandleEventHelper.GetControlText(ctrl);
                    // With columnCount 3, the fifth kept control has index 4. A new row was added
                    // at index 3, so this control goes to row 1, slot 1, with its caption in
                    // column 2 and its text in column 3.
                    if (index % columnCount == 0)
                    {
                        dt.Rows.Add(dt.NewRow());
                    }
                    int row = index / columnCount;
                    int col = index % columnCount;
                    dt.Rows[row][col * 2] = captionText;
                    dt.Rows[row][col * 2 + 1] = controlText;
                    index++;
                }
            }
            return dt;
        }

        /// <summary>
        /// Columns are named "0", "1" and so on, all typed as string. The title and header builders
        /// fill cells by position.
        /// </summary>
        private DataTable CreateEmptyTable(int columnCount)
        {
            DataTable emptyTable = new DataTable("EmptyTable");
            for (int i = 0; i < columnCount; i++)
            {
                emptyTable.Columns.Add(i.ToString(), typeof(string));
            }
            return emptyTable;
        }

        /// <summary>
        /// Copies every row of the detail table into string columns keyed by grid column key. It
        /// throws when either the grid or the detail table is missing.
        /// </summary>
        private DataTable GetBodyDataTable(ExternalMethodCallArgs args)
        {
            ExUltraGrid dataGrid = args.HandleEvent.GetDataGrid();
            if (dataGrid == null)
            {
                throw new Exception("Can't find datagrid.");
            }
            DataTable detailTable = args.HandleEvent.GetDetailTable();
            if (detailTable == null)
            {
                throw new Exception("Can't find detail table.");
            }

            DataTable dt = new DataTable("Body");
            for (Infragistics.Win.UltraWinGrid.UltraGridColumn col = dataGrid.DisplayLayout.Bands[0].GetFirstVisibleCol(dataGrid.ActiveColScrollRegion, false);
                col != null;
                col = col.GetRelatedVisibleColumn(Infragistics.Win.UltraWinGrid.VisibleRelation.Next)
                )
            {
                if (col.Width != 0 && col.Header.Caption != "")
                {
                    dt.Columns.Add(col.Key, typeof(string));
                }
            }

            for (int i = 0; i < detailTable.Rows.Count; i++)
            {
                DataRow row = dt.NewRow();
                foreach (DataColumn col in dt.Columns)
                {
                    Infragistics.Win.UltraWinGrid.UltraGridColumn columnStyle = dataGrid.DisplayLayout.Bands[0].Columns[col.ColumnName];
                    // A grid column with no matching detail column stays empty in every row.
                    if (detailTable.Columns.Contains(col.ColumnName))
                    {
                        string value = GetCellValue(detailTable.Rows[i][col.ColumnName], columnStyle);
                        // When the UI culture is anything other than zh-CN and the grid column
                        // supports multiple languages, the formatted value is passed to
                        // DatabaseResourceHelper.GetString, and its result replaces the value.
                        if (!CultureInfo.CurrentUICulture.Name.Equals("zh-CN",
                            StringComparison.OrdinalIgnoreCase) && columnStyle.SupportMultiLanguage)
                        {
                            value = DatabaseResourceHelper.GetString(value);
                        }
                        row[col] = value;
                    }
                }
                dt.Rows.Add(row);
            }
            return dt;
        }

        /// <summary>
        /// DBNull becomes an empty string. DateTime columns use the grid column's Format. For bool
        /// columns, "true" in any letter case maps to the yes text and anything else to the no
        /// text. Other types use ToString.
        /// </summary>
        private string GetCellValue(object rawCellValue, Infragistics.Win.UltraWinGrid.UltraGridColumn columnStyle)
        {
            if (rawCellValue == System.DBNull.Value)
            {
                return "";
            }
            if (columnStyle.DataType.Equals(typeof(DateTime)))
            {
                return Convert.ToDateTime(rawCellValue).ToString(columnStyle.Format);
            }
            if (columnStyle.DataType.Equals(typeof(bool)))
            {
                if (rawCellValue.ToString().ToLower() == "true")
                {
                    return "是";
                }
                else
                {
                    return "否";
                }
            }
            return rawCellValue.ToString();
        }

        private void Export(string filePath, DataSet dsExport, ExternalMethodCallArgs args)
        {
            StreamWriter streamWriter = null;
            try
            {
                // Overwrites any existing file and uses the system's default ANSI code page.
                streamWriter = new StreamWriter(filePath, false, Encoding.Default);
                ExportDataTable(streamWriter, dsExport.Tables["Title"]);
                streamWriter.WriteLine();
                ExportDataTable(streamWriter, dsExport.Tables["Header"]);
                streamWriter.WriteLine();
                // The body gets a caption line taken from the grid headers. The footer follows the
                // body rows directly, with no separating line.
                ExportColumnNames(streamWriter, dsExport.Tables["Body"], args);
                ExportDataTable(streamWriter, dsExport.Tables["Body"]);
                ExportDataTable(streamWriter, dsExport.Tables["Footer"]);
                // The writer is closed before the question, so the file is complete when
                // Process.Start opens it with the program associated with its extension.
                streamWriter.Close();

                if (RetailMessageBox.ShowQuestion(UFIDA_Retail_Components.RES_STR_INFO_0001) == DialogResult.Yes)
                {
                    Process.Start(filePath);
                }
            }
            catch (Exception e)
            {
                // Write errors are only logged; the finally block still closes the writer.
                Logger.WriteLine(e.Message);
            }
            finally
            {
                if (streamWriter != null)
                {
                    streamWriter.Close();
                }
            }
        }

        /// <summary>
        /// Writes the grid header caption of each body column, separated by commas, in body column
        /// order. It looks up each body column key in band 0, which matches because the body
        /// columns were created from that band.
        /// </summary>
        private void ExportColumnNames(StreamWriter streamWriter, DataTable dataTable, ExternalMethodCallArgs args)
        {
            for (int i = 0; i < dataTable.Columns.Count; i++)
            {
                ExUltraGrid datagrid = args.HandleEvent.GetDataGrid();
                string columnName = dataTable.Columns[i].ColumnName;
                string caption = datagrid.DisplayLayout.Bands[0].Columns[columnName].Header.Caption;
                streamWriter.Write(caption);
                if (i != dataTable.Columns.Count - 1)
                {
                    streamWriter.Write(",");
                }
            }
            streamWriter.WriteLine();
        }

        /// <summary>
        /// A null table, such as a missing footer, writes nothing. Otherwise each row is written as
        /// its cell values joined by commas, followed by a newline, and empty cells produce nothing
        /// between the commas.
        /// </summary>
        private void ExportDataTable(StreamWriter streamWriter, DataTable dataTable)
        {
            if (dataTable == null)
            {
                return;
            }
            foreach (DataRow row in dataTable.Rows)
            {
                for (int i = 0; i < dataTable.Columns.Count; i++)
                {
                    streamWriter.Write(row[i]); 
                    if (i != dataTable.Columns.Count - 1)
                    {
                        streamWriter.Write(",");
                    }
                }
                streamWriter.WriteLine();
            }
        }

        /// <summary>
        /// Maps "true" and "false" in any letter case to the yes and no texts, and returns any
        /// other value's ToString unchanged.
        /// </summary>
        private string FormatData(object value)
        {
            if (value.ToString().ToLower() == "true")
            {
                return "是";
            }
            if (value.ToString().ToLower() == "false")
            {
                return "否";
            }
            return value.ToString();
        }

    }
}
