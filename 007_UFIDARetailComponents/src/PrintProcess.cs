/*
 * Builds two XML strings for the retail print control and hands them over for printing, preview or
 * page setup: a data document taken from a form's grid and query-condition controls, and a style
 * document rewritten from a template file. Print, PrintPreview and PrintSetup each call
 * GetPrintStyle first and GetPrintData second, stop with an error box if either returns false, and
 * only then call PrintControl.Instance. The data side fills a fixed skeleton with a print time,
 * title, condition fields, column captions, one row per detail-table row and a summary row. The
 * style side places header fields from on-screen control coordinates and writes body column widths
 * and alignments. Both sides walk the first grid band's visible columns and the container's
 * controls in the same order, so captions, cells, widths and alignments pair up by position rather
 * than by name.
 */
using System;
using System.Data;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.RetailPrint;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Interfaces;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 打印过程
    /// </summary>
    public class PrintProcess
    {
        /// <summary>
        /// Shared by every method: the grid (DataGrid), the form holding the condition controls
        /// (PrintForm), the template name (TemplateFile) and saved column widths (PrintWidth) are
        /// all read from here.
        /// </summary>
        private PrintModel printModel;

        /// <summary>
        /// 打印过程
        /// </summary>
        /// <param name="printModel">打印模型</param>
        public PrintProcess(PrintModel printModel)
        {
            // No checks are made here; a null model only shows up as an exception once a print
            // method runs.
            this.printModel = printModel;
        }

        /// <summary>
        /// 装换打印数据
        /// </summary>
        /// <param name="Data">打印数据</param>
        /// <returns>成功与否</returns>
        private bool TransformPrintData(out string Data)
        {
            // Starts as false so the early exit below reports failure, which makes the caller show
            // its error box.
            bool Value = false;
            // An out parameter must be assigned on every path, including the no-grid exit.
            Data = null;

            //无数据
            if (this.printModel.DataGrid == null)
            {
                return Value;
            }

            // DataSource is read through reflection and cast to DataSet; any other source type
            // makes the cast throw, and a null source makes the table lookup below throw.
            Type m_Grid = this.printModel.DataGrid.GetType();
            DataSet da = (DataSet)m_Grid.InvokeMember("DataSource", System.Reflection.BindingFlags.GetProperty, null, this.printModel.DataGrid, null);
            DataTable dt = da.Tables[ApplicationConstraints.DetailTableName];
            // Also used by all the Fill methods, which read column order, visibility, formats and
            // summaries from this grid while the values come from the DataSet.
            ExUltraGrid printGrid = this.printModel.DataGrid;

            XmlDocument xDoc = new XmlDocument();
            // Skeleton whose nodes the Fill methods look up by path: 页眉 gets the print time, 标题 is
            // overwritten with the form title, 表头 receives condition fields, 表体头 the column
            // captions, 表体 the data and summary rows; 表尾 stays empty here and 页脚 is passed through
            // with its %p and %P markers unchanged.
            string xmlText = "<?xml version=\"1.0\" encoding=\"utf-8\"?>"
                             + "<数据 xmlns:msxsl=\"urn:schemas-microsoft-com:xslt\" xmlns:ufsoft=\"urn:ufsoft-retail-scripts\">"
                             + "<任务>"
                             + "<页眉></页眉>"
                             + "<标题>班次档案</标题>"
                             + "<表头 />"
                             + "<表体>"
                             + "<表体头></表体头>"
                             + "</表体>"
                             + "<表尾 />"
                             + "<页脚> 示例公司\\n第 %p 页, 共 %P 页</页脚>"
                             + "</任务>"
                             + "</数据>";
            // Parsing the skeleton must come first, since every Fill method finds its target node
            // with an absolute path into this document.
            xDoc.LoadXml(xmlText);
            // Title and conditions are independent of the grid; the following three steps must
            // stay in this order because body rows and then the summary row are both appended to
            // 表体 after its 表体头 child.
            FillTitle(xDoc);
            FillReportHeader(xDoc);

            //表头
            FillHeader(xDoc, printGrid, da);
            //表身
            FillBody(xDoc, printGrid, da);
            //小计
            FillSummaries(xDoc, printGrid);
            // InnerXml serializes the whole document including the XML declaration; the data is
            // handed over as text, which is why GetPrintData reports IsFile as false.
            Data = xDoc.InnerXml.ToString();
            Value = true;
            return Value;
        }

        /// <summary>
        /// 填充标题
        /// </summary>
        /// <param name="xDoc">文档</param>
        private void FillTitle(XmlDocument xDoc)
        {
            //打印日期
            XmlNode xNod = xDoc.DocumentElement.SelectSingleNode("/数据/任务/页眉");
            // The skeleton already contains 页眉, so this creation branch only matters if the
            // skeleton is changed; the node is re-selected so xNod refers to the element actually
            // in the tree.
            if (xNod == null)
            {
                XmlElement xEle = xDoc.CreateElement("页眉");
                xDoc.DocumentElement.SelectSingleNode("/数据/任务").AppendChild(xEle);
                xNod = xDoc.DocumentElement.SelectSingleNode("/数据/任务/页眉");
            }
            // Format gives four-digit year, two-digit month and day, and 24-hour hour and minute,
            // each followed by its Chinese unit character; the current local time is used.
            xNod.InnerXml = System.DateTime.Now.ToString("yyyy年MM月dd日 HH时mm分");

            //标题
            xNod = xDoc.DocumentElement.SelectSingleNode("/数据/任务/标题");
            // Replaces the placeholder title in the skeleton; because InnerXml is parsed as
            // markup, a form caption containing characters such as < or & makes this throw an
            // XmlException.
            xNod.InnerXml = GetPrintTitle();
        }

        /// <summary>
        /// 填充查询条件
        /// </summary>
        /// <param name="xDoc">文档</param>
        private void FillReportHeader(XmlDocument xDoc)
        {
            // Condition fields are appended here in the order the controls are met below.
            XmlNode xNod = xDoc.DocumentElement.SelectSingleNode("/数据/任务/表头");

            // Only controls directly inside the container named maincontrolcontainer are printed;
            // when it is not found the 表头 node stays empty and printing still goes on.
            Control buttonContainer = HandleEventHelper.FindControl("maincontrolcontainer", this.printModel.PrintForm);
            if (buttonContainer != null)
            {
                // Controls collection order decides the field order, and GetPrintStyle walks the
                // same collection to place one style field per printed control.
                foreach (Control ctl in buttonContainer.Controls)
                {
                    string Caption = "";
                    string Value = "";
                    //控件不可见或者太小 ,将不会打印
                    if (!ctl.Visible || ctl.Width <= 0) continue;
                    // Matching is on the runtime type's short name only, so a subclass with a
                    // different name falls to the default branch and is skipped.
                    switch (ctl.GetType().Name)
                    {
                        case "ExTextBox":
                        case "ExLabel":
                        case "ExNumericText":
                        case "ExNumbericText":
                            // Properties are read by reflection; a control lacking Caption or
                            // ControlValue throws MissingMethodException, and a null property
                            // value throws on ToString; neither is caught in this class.
                            Caption = ctl.GetType().InvokeMember(
                                "Caption",
                                System.Reflection.BindingFlags.GetProperty,
                                null, ctl, null).ToString();
                            Value = ctl.GetType().InvokeMember(
                                "ControlValue",
                                System.Reflection.BindingFlags.GetProperty,
                                null, ctl, null).ToString();
                            break;
                        case "ExCheckBox":
                        case "ExComboBox":
                            // Check boxes and combo boxes print their displayed text (MyText)
                            // rather than an underlying value.
                            Caption = ctl.GetType().InvokeMember(
                                "Caption",
                                System.Reflection.BindingFlags.GetProperty,
                                null, ctl, null).ToString();
                            Value = ctl.GetType().InvokeMember(
                                "MyText",
                                System.Reflection.BindingFlags.GetProperty,
                                null, ctl, null).ToString();
                            break;
                        case "ExDatePicker":
                            Caption = ctl.GetType().InvokeMember(
                                "Caption",
                                System.Reflection.BindingFlags.GetProperty,
                                null, ctl, null).ToString();
                            // The picker's own DateFormat is used so the printed date matches what
                            // the user sees.
                            string dtForma = ctl.GetType().InvokeMember(
                                "DateFormat",
                                System.Reflection.BindingFlags.GetProperty,
                                null, ctl, null).ToString();
                            // Text that cannot be converted to a date, such as an empty string,
                            // throws FormatException and falls back to the raw text in the catch.
                            try
                            {
                                Value = Convert.ToDateTime(ctl.GetType().InvokeMember(
                                "MyText",
                                System.Reflection.BindingFlags.GetProperty,
                                null, ctl, null)).ToString(dtForma);
                            }
                            catch
                            {
                                Value = ctl.GetType().InvokeMember(
                                "MyText",
                                System.Reflection.BindingFlags.GetProperty,
                                null, ctl, null).ToString();
                            }
                            break;
                        case "RefControl":
                            // Reference controls print RefName instead of a code value.
                            Caption = ctl.GetType().InvokeMember(
                                "Caption",
                                System.Reflection.BindingFlags.GetProperty,
                                null, ctl, null).ToString();
                            Value = ctl.GetType().InvokeMember(
                                "RefName",
                                System.Reflection.BindingFlags.GetProperty,
                                null, ctl, null).ToString();
                            break;
                        // Unlisted control types add nothing and skip the append step below.
                        default://不是其他两个控件，直接跳过，continue是直接继续for的下一个步骤
                            continue;
                    }
                    // A field is added when either caption or value is non-empty; a control
                    // captioned with an empty value still prints as a labelled blank. The value
                    // goes into the element text and the caption into the 名字 attribute.
                    if (Value != "" || Caption != "")
                    {
                        XmlElement el = xDoc.CreateElement("字段");
                        el.InnerText = Value;
                        XmlAttribute attb = xDoc.CreateAttribute("名字");
                        attb.InnerXml = Caption;
                        el.Attributes.Append(attb);
                        xNod.AppendChild(el);
                    }
                }
            }
        }

        /// <summary>
        /// 填充表头
        /// </summary>
        /// <param name="xDoc">文档</param>
        /// <param name="ParentGrid">拓展网格</param>
        /// <param name="ds">数据集</param>
        private void FillHeader(XmlDocument xDoc, ExUltraGrid ParentGrid, DataSet ds)
        {
            XmlElement xEl;
            // Column captions become children of 表体头, one 单元 per printed column.
            XmlNode xNod = xDoc.DocumentElement.SelectSingleNode("/数据/任务/表体/表体头");

            // Walks band 0 from the first visible column of the active column scroll region
            // through each next visible column, so the printed order follows the on-screen column
            // order.
            for (UltraGridColumn col = ParentGrid.DisplayLayout.Bands[0].GetFirstVisibleCol(ParentGrid.ActiveColScrollRegion, false);
                col != null; col = col.GetRelatedVisibleColumn(Infragistics.Win.UltraWinGrid.VisibleRelation.Next))
            {
                //隐藏的列将不会打印
                long iColWidth = col.Width;
                // Zero-width or hidden columns are skipped; FillBody uses the same two tests so
                // header and row cells stay aligned.
                if (iColWidth <= 0 || col.Hidden) continue;
                // Grid columns with no matching detail-table column (such as unbound columns) are
                // skipped too, because FillBody reads values by key from that table.
                if (ds.Tables[ApplicationConstraints.DetailTableName].Columns.IndexOf(col.Key) == -1) continue;

                // Example: columns A visible, B hidden, C unbound and D visible yield two cells,
                // captioned A and D.
                xEl = xDoc.CreateElement("单元");
                xEl.InnerText = col.Header.Caption;
                xNod.AppendChild(xEl);
            }
        }

        /// <summary>
        /// 填充表身
        /// </summary>
        /// <param name="xDoc">文档</param>
        /// <param name="grid">拓展网格</param>
        /// <param name="ds">数据集</param>
        private void FillBody(XmlDocument xDoc, ExUltraGrid grid, DataSet ds)
        {
            // Data rows are appended after 表体头 inside 表体.
            XmlNode xNodBody = xDoc.DocumentElement.SelectSingleNode("/数据/任务/表体");

            // Rows come from the DataTable by index, not from the grid, so the printed order and
            // set follow the table regardless of how the grid is sorted or filtered on screen.
            for (int i = 0; i < ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count; i++)
            {
                XmlElement xElRow = xDoc.CreateElement("表体行");

                // Column walk and skip rules repeat FillHeader's, so every row has exactly as many
                // cells as the header.
                for (UltraGridColumn col = grid.DisplayLayout.Bands[0].GetFirstVisibleCol(grid.ActiveColScrollRegion, false);
                col != null; col = col.GetRelatedVisibleColumn(Infragistics.Win.UltraWinGrid.VisibleRelation.Next))
                {
                    //隐藏的列将不会打印
                    if (col.Width <= 0 || col.Hidden || ds.Tables[ApplicationConstraints.DetailTableName].Columns.IndexOf(col.Key) == -1)
                        continue;

                    XmlElement xElColumn = xDoc.CreateElement("单元");
                    //对于布尔类型特殊处理
                    if (ds.Tables[ApplicationConstraints.DetailTableName].Columns[col.Key].DataType == Type.GetType("System.Boolean"))
                    {
                        if (ds.Tables[ApplicationConstraints.DetailTableName].Rows[i][col.Key] != System.DBNull.Value)
                        {
                            xElColumn.InnerText = Convert.ToBoolean(ds.Tables[ApplicationConstraints.DetailTableName].Rows[i][col.Key]) ? "是" : "否";
                        }
                        else
                        {
                            xElColumn.InnerText = "";
                        }
                    }
                    else if (col.DataType == typeof(Decimal))
                    {
                        // Decimal grid columns are formatted with the grid column's Format; an
                        // empty format prints the raw value.
                        string dataFormat = col.Format;

                        if (dataFormat == "")
                        {
                            xElColumn.InnerText = ds.Tables[ApplicationConstraints.DetailTableName].Rows[i][col.Key].ToString();
                        }
                        else
                        {
                            // Value goes through double before formatting; DBNull or any value
                            // that cannot convert throws and prints an empty cell. Example: 12.5
                            // with format 0.00 prints 12.50.
                            try
                            {
                                double dblData = Convert.ToDouble(ds.Tables[ApplicationConstraints.DetailTableName].Rows[i][col.Key]);
                                xElColumn.InnerText = dblData.ToString(dataFormat);
                            }
                            catch
                            {
                                xElColumn.InnerText = "";
                            }
                        }
                    }
                    else if (col.DataType == typeof(string))
                    {
                        // A string-typed grid column can still carry a Format, which is applied
                        // according to the underlying table column type.
                        string dataFormat = col.Format;

                        if (dataFormat == "")
                        {
                            xElColumn.InnerText = ds.Tables[ApplicationConstraints.DetailTableName].Rows[i][col.Key].ToString();
                        }
                        else if (ds.Tables[ApplicationConstraints.DetailTableName].Columns[col.Key].DataType == Type.GetType("System.DateTime"))
                        {
                            // Date table columns print empty for DBNull, otherwise the date in the
                            // column's format.
                            if (ds.Tables[ApplicationConstraints.DetailTableName].Rows[i][col.Key] == System.DBNull.Value)
                                xElColumn.InnerText = "";
                            else
                                xElColumn.InnerText = Convert.ToDateTime(ds.Tables[ApplicationConstraints.DetailTableName].Rows[i][col.Key]).ToString(dataFormat);
                        }
                        else
                        {
                            // Other string columns are tried as numbers: 3 with format 0.00 prints
                            // 3.00, while text such as abc fails to convert and prints unchanged.
                            try
                            {
                                xElColumn.InnerText = Convert.ToDecimal(ds.Tables[ApplicationConstraints.DetailTableName].Rows[i][col.Key]).ToString(dataFormat);
                            }
                            catch
                            {
                                xElColumn.InnerText = ds.Tables[ApplicationConstraints.DetailTableName].Rows[i][col.Key].ToString();
                            }
                        }
                    }
                    else
                    {
                        // Remaining types print their default text; DBNull gives an empty string.
                        xElColumn.InnerText = ds.Tables[ApplicationConstraints.DetailTableName].Rows[i][col.Key].ToString();
                    }
                    // Every walked column gets a cell, even an empty one, to keep positions
                    // aligned with the header.
                    xElRow.AppendChild(xElColumn);
                }
                xNodBody.AppendChild(xElRow);
            }
        }

        /// <summary>
        /// 填充小计
        /// </summary>
        /// <param name="xDoc">文档</param>
        /// <param name="grid">拓展网格</param>
        private void FillSummaries(XmlDocument xDoc, ExUltraGrid grid)
        {
            // The summary row goes into 表体 after the data rows.
            XmlNode xNod = xDoc.DocumentElement.SelectSingleNode("/数据/任务/表体");
            // Without summaries on band 0 no summary row is written.
            if (grid.DisplayLayout.Bands[0].Summaries.Count > 0)
            {
                // A single row holds one cell per visible, non-zero-width column.
                XmlElement xEl = xDoc.CreateElement("表体行");
                UltraGridColumn col = grid.DisplayLayout.Bands[0].GetFirstVisibleCol(grid.ActiveColScrollRegion, false);
                while (col != null)
                {
                    if (col.Width > 0 && !col.Hidden)
                    {
                        // Columns that allow no row summaries still get an empty cell so the
                        // summary values fall under the right headers.
                        XmlElement xElMx = xDoc.CreateElement("单元");
                        if (col.AllowRowSummaries == AllowRowSummaries.True)
                        {
                            // 显示汇总
                            foreach (SummaryValue sumValue in grid.Rows.SummaryValues)
                            {
                                //显示汇总注脚
                                if ((sumValue.SummarySettings.SourceColumn == col))
                                    xElMx.InnerText = sumValue.SummaryText;
                            }
                        }
                        else
                        {
                            xElMx.InnerText = "";
                        }
                        xEl.AppendChild(xElMx);
                    }

                    // Advance to the next visible column; the loop ends when there is none.
                    col = col.GetRelatedVisibleColumn(Infragistics.Win.UltraWinGrid.VisibleRelation.Next);

                    // Appending an element that is already a child moves it to the end instead of
                    // duplicating it, so 表体 ends with a single summary row.
                    xNod.AppendChild(xEl);
                }
            }
        }

        /// <summary>
        /// 填充页脚
        /// </summary>
        /// <param name="xDoc">文档</param>
        /// <param name="dtTotalValue">统计表</param>
        private void FillFooter(XmlDocument xDoc, DataTable dtTotalValue)
        {
            // Footer fields are added under 表尾, one per row of the totals table.
            XmlNode xNod = xDoc.DocumentElement.SelectSingleNode("/数据/任务/表尾");
            foreach (DataRow dr in dtTotalValue.Rows)
            {
                string StrValue = "";
                // The table must supply Caption, Name and Value columns; the Tools helpers turn
                // each cell into a string or double.
                string Caption = Tools.GetStringColumnValue(dr["Caption"]);
                string Name = Tools.GetStringColumnValue(dr["Name"]);
                string strName = Name.ToLower();
                double val = Tools.GetDblColumnValue(dr["Value"]);
                // Name matching is on lower-case substrings and the checks run in sequence, so a
                // later match overwrites an earlier one: totalmoneyprice matches money and price
                // and ends with the price format.
                if (strName.IndexOf("quantity") >= 0)
                {
                    StrValue = val.ToString(SysPara.FormatQuantity());
                }
                if (strName.IndexOf("money") >= 0)
                {
                    StrValue = val.ToString(SysPara.FormatMoney());
                }
                if (strName.IndexOf("price") >= 0)
                {
                    StrValue = val.ToString(SysPara.FormatPrice());
                }
                if (strName.IndexOf("date") >= 0)
                {
                    if (strName.IndexOf("datetime") >= 0)
                    {
                        StrValue = val.ToString(SysPara.FormatDate());
                    }
                    else
                    {
                        StrValue = val.ToString(SysPara.FormatDateTime());
                    }
                }

                // A row whose name matches no keyword still adds a field with empty text as long
                // as Name is non-empty.
                if (StrValue != "" || Name != "")
                {
                    XmlElement el = xDoc.CreateElement("字段");
                    el.InnerText = StrValue;
                    XmlAttribute attb = xDoc.CreateAttribute("名字");
                    attb.InnerXml = Caption;
                    el.Attributes.Append(attb);
                    xNod.AppendChild(el);
                }

            }// for

        }

        /// <summary>
        /// 合并页脚节点
        /// </summary>
        /// <param name="nod">表尾节点</param>
        private void MergeFooterNode(XmlNode nod)
        {
            // 只有0或1条记录，不需要汇总
            if (nod.ChildNodes.Count <= 1)
            {
                // Zero or one footer field needs no merging.
                return;
            }

            // The first field keeps its own 名字 attribute and receives the text of every other
            // field.
            XmlNode footerNode = nod.FirstChild;    // 表尾节点，汇总到此节点
            // Each later field appends three spaces, its 名字 value, three spaces and its text.
            // Example: children (A,1), (B,2), (C,3) leave the first with text 1   B   2   C   3; a
            // later field without 名字 throws.
            for (int i = 1; i < nod.ChildNodes.Count; i++)
            {
                XmlNode childNode = nod.ChildNodes[i];
                footerNode.InnerText = footerNode.InnerText + "   " + childNode.Attributes["名字"].Value;
                footerNode.InnerText = footerNode.InnerText + "   " + childNode.InnerText;
            }

            // 删除多余节点
            for (int j = nod.ChildNodes.Count - 1; j > 0; j--)
            {
                // Removal runs from the last child down to index 1, so removing a node never
                // shifts the index of one still to be removed.
                nod.RemoveChild(nod.ChildNodes[j]);
            }
        }


        /// <summary>
        /// 获取打印标题
        /// </summary>
        /// <returns>标题</returns>
        private string GetPrintTitle()
        {
            // The print title is the form's caption.
            string title = printModel.PrintForm.Text;
            if (title.EndsWith("查看"))
            {
                // Drops the trailing two-character 查看: a caption 销售单查看 becomes 销售单, and other
                // captions are left unchanged.
                title = title.Substring(0, title.Length - 2);   // 去除“查看”二字
            }
            return title;
        }

        /// <summary>
        /// 显示消息
        /// </summary>
        /// <param name="sInfo">信息</param>
        /// <param name="sTitle">标题</param>
        /// <param name="InfoType">信息类型</param>
        private void ShowMessage(string sInfo, string sTitle, StatusMessageType InfoType)
        {
            // The box type comes only from InfoType; Information and any unlisted value show the
            // information box, and only sInfo is displayed.
            switch (InfoType)
            {
                case StatusMessageType.Warning:
                    RetailMessageBox.ShowWarning(sInfo);
                    break;
                case StatusMessageType.Error:
                    RetailMessageBox.ShowError(sInfo);
                    break;
                case StatusMessageType.Information:
                default:
                    RetailMessageBox.ShowInformation(sInfo);
                    break;
            }
        }

        /// <summary>
        /// 获取打印格式
        /// </summary>
        /// <param name="Style">样式</param>
        /// <param name="IsFile">是否文件</param>
        /// <param name="StylePath">样式路径</param>
        /// <returns>成功与否</returns>
        public bool GetPrintStyle(out string Style, ref bool IsFile, out string StylePath)
        {
            // xDoc holds the template to be rewritten; xmlDocPrintcol parses the saved column
            // settings in PrintWidth.
            XmlDocument xDoc = new XmlDocument();
            // With no resolver, loading does not fetch external resources referenced by the XML.
            xDoc.XmlResolver = null;
            XmlDocument xmlDocPrintcol = new XmlDocument();
            xmlDocPrintcol.XmlResolver = null;

            // filed and align collect comma-separated lists with one entry per printed body
            // column, in grid order.
            string filed = "";//表头字段
            string align = "";//字段的对齐方式
            // Reused below as the width of the current body column, not as a page coordinate.
            long PageLeftTopX = 150;
            // Screen pixels are multiplied by 3 for X positions, widths and heights; Y positions
            // use a factor of 2 instead.
            int changeProporion = 3;//水晶报表默认字符宽度为5,系统中是把5除以1.5,所以这里保持3倍
            // Tracks where the lowest placed header field ends; the body is positioned below it.
            long topHight = 0;
            int iCols = 0;
            // col counts the template header fields consumed so far, up to iCols.
            int col = 0;
            string TitleLeft = "";
            long TitleLeftX = 0;
            long TitleHight = 0;

            // Template path is DataPath, then xml\PrintXsl, then TemplateFile plus .xml; StylePath
            // is returned even when the file is missing.
            string TemplateFullPath = SysPara.GetSysPara("DataPath") + "\\xml\\PrintXsl\\" + printModel.TemplateFile + ".xml";
            StylePath = TemplateFullPath;
            // When the file is missing the whole body is skipped and the method returns false,
            // which makes the caller show its error box.
            if (System.IO.File.Exists(TemplateFullPath))
            {
                xDoc.Load(TemplateFullPath);
                //获得表头节点
                XmlNode xNod = xDoc.DocumentElement.SelectSingleNode("/格式/表头");

                // A template without 表头 gets one with default font name, size 12 and a dark red
                // colour; the template must still have the 格式 root or this throws.
                if (xNod == null)
                {
                    XmlElement xEle = xDoc.CreateElement("表头");
                    xDoc.DocumentElement.SelectSingleNode("/格式").AppendChild(xEle);
                    XmlAttribute xAtbFontName = xDoc.CreateAttribute("字体名");
                    xAtbFontName.InnerXml = "宋体";
                    xEle.Attributes.Append(xAtbFontName);
                    XmlAttribute xAtbFontSize = xDoc.CreateAttribute("字体大小");
                    xAtbFontSize.InnerXml = "12";
                    xEle.Attributes.Append(xAtbFontSize);
                    XmlAttribute xAtbFontColor = xDoc.CreateAttribute("颜色");
                    xAtbFontColor.InnerXml = "#800000";
                    xEle.Attributes.Append(xAtbFontColor);
                    xNod = xDoc.DocumentElement.SelectSingleNode("/格式/表头");
                }
                //表头的字段节点
                XmlNodeList xNods = xDoc.DocumentElement.SelectNodes("/格式/表头/字段");
                // Existing header fields are reused in order; controls beyond this count get new
                // fields appended.
                iCols = xNods.Count;
                col = 0;

                // The title's 左顶点 is x,y; the text after the first comma is the Y. Example:
                // 300,100 with 高 80 makes TitleLeftX 180, the title's bottom edge. With no comma
                // the whole text is parsed.
                TitleLeft = xDoc.DocumentElement.SelectSingleNode("/格式/标题").Attributes.GetNamedItem("左顶点").InnerXml;
                TitleLeftX = Convert.ToInt32(TitleLeft.Substring(TitleLeft.IndexOf(",") + 1));
                TitleHight = Convert.ToInt32(xDoc.DocumentElement.SelectSingleNode("/格式/标题").Attributes.GetNamedItem("高").InnerXml);
                TitleLeftX = TitleLeftX + TitleHight;

                // Same container and control order as FillReportHeader, so style fields line up
                // with the data fields it produced.
                Control buttonContainer = HandleEventHelper.FindControl("maincontrolcontainer", this.printModel.PrintForm);
                if (buttonContainer != null)
                {
                    foreach (Control ctl in buttonContainer.Controls)
                    {
                        string Caption = "";
                        string Value = "";
                        //控件不可见或者太小 ,将不会打印
                        if (!ctl.Visible || ctl.Width <= 0)
                        {
                            // A hidden control whose caption equals the 名字 of the current template
                            // field consumes that field, so the next visible control does not take
                            // a slot meant for the hidden one.
                            if (col < iCols && xNods.Item(col).Attributes.GetNamedItem("名字").InnerXml == ctl.GetType().InvokeMember(
                                                                                                           "Caption",
                                                                                                          System.Reflection.BindingFlags.GetProperty,
                                                                                                            null, ctl, null).ToString())
                                col = col + 1;
                            continue;
                        }
                        // Same type switch as FillReportHeader; here the value only decides
                        // whether the control consumes a field, so the date is not reformatted.
                        switch (ctl.GetType().Name)
                        {
                            case "ExTextBox":
                            case "ExLabel":
                            case "ExNumericText":
                            case "ExNumbericText":
                                Caption = ctl.GetType().InvokeMember(
                                    "Caption",
                                    System.Reflection.BindingFlags.GetProperty,
                                    null, ctl, null).ToString();
                                Value = ctl.GetType().InvokeMember(
                                    "ControlValue",
                                    System.Reflection.BindingFlags.GetProperty,
                                    null, ctl, null).ToString();
                                break;
                            case "ExCheckBox":
                            case "ExComboBox":
                                Caption = ctl.GetType().InvokeMember(
                                    "Caption",
                                    System.Reflection.BindingFlags.GetProperty,
                                    null, ctl, null).ToString();
                                Value = ctl.GetType().InvokeMember(
                                    "MyText",
                                    System.Reflection.BindingFlags.GetProperty,
                                    null, ctl, null).ToString();
                                break;
                            case "ExDatePicker":
                                Caption = ctl.GetType().InvokeMember(
                                    "Caption",
                                    System.Reflection.BindingFlags.GetProperty,
                                    null, ctl, null).ToString();
                                Value = ctl.GetType().InvokeMember(
                                    "MyText",
                                    System.Reflection.BindingFlags.GetProperty,
                                    null, ctl, null).ToString();
                                break;
                            case "RefControl":
                                Caption = ctl.GetType().InvokeMember(
                                    "Caption",
                                    System.Reflection.BindingFlags.GetProperty,
                                    null, ctl, null).ToString();
                                Value = ctl.GetType().InvokeMember(
                                    "RefName",
                                    System.Reflection.BindingFlags.GetProperty,
                                    null, ctl, null).ToString();
                                break;
                            default://不是其他两个控件，直接跳过，continue是直接继续for的下一个步骤
                                continue;
                        }
                        // The same non-empty test as the data side keeps the nth data field paired
                        // with the nth style field.
                        if (Value != "" || Caption != "")
                        {
                            // More printable controls than template fields: a new field is built
                            // with font size 11, black text and scaled geometry.
                            if (col + 1 > iCols)//循环到激光打印的列头数小于表头控件的总个数，则需要用节点填充
                            {
                                XmlElement el = xDoc.CreateElement("字段");
                                XmlAttribute attb = xDoc.CreateAttribute("名字");
                                attb.InnerXml = Caption;
                                el.Attributes.Append(attb);

                                XmlAttribute xAtbFontName = xDoc.CreateAttribute("字体名");
                                xAtbFontName.InnerXml = "宋体";
                                el.Attributes.Append(xAtbFontName);
                                XmlAttribute xAtbFontSize = xDoc.CreateAttribute("字体大小");
                                xAtbFontSize.InnerXml = "11";
                                el.Attributes.Append(xAtbFontSize);

                                XmlAttribute xAtbx = xDoc.CreateAttribute("左顶点");
                                // Example: Left 40, Top 10 with TitleLeftX 180 gives 左顶点 120,200;
                                // Width 100 gives 宽 300 and Height 20 gives 高 60.
                                xAtbx.InnerXml = (ctl.Left * changeProporion).ToString() + "," + (ctl.Top * 2 + TitleLeftX).ToString();
                                el.Attributes.Append(xAtbx);
                                XmlAttribute xAtbWidth = xDoc.CreateAttribute("宽");
                                xAtbWidth.InnerXml = (ctl.Width * changeProporion).ToString();
                                el.Attributes.Append(xAtbWidth);
                                XmlAttribute xAtbHeight = xDoc.CreateAttribute("高");
                                xAtbHeight.InnerXml = (ctl.Height * changeProporion).ToString();
                                el.Attributes.Append(xAtbHeight);
                                XmlAttribute xAtbColor = xDoc.CreateAttribute("颜色");
                                xAtbColor.InnerXml = "#000000";//默认设置字段为黑色
                                el.Attributes.Append(xAtbColor);
                                xNod.AppendChild(el);
                            }
                            else
                            {//直接设置
                                //表头节点的位置
                                xNods.Item(col).Attributes.GetNamedItem("名字").InnerXml = Caption;
                                xNods.Item(col).Attributes.GetNamedItem("左顶点").InnerXml = (ctl.Left * changeProporion).ToString() + "," + (ctl.Top * 2 + TitleLeftX).ToString();
                                xNods.Item(col).Attributes.GetNamedItem("宽").InnerXml = (ctl.Width * changeProporion).ToString();
                            }
                            // Only a control whose scaled top lies below the current mark moves
                            // it, to that top plus the unscaled height; a top of 200 and height 20
                            // set it to 220.
                            if (ctl.Top * 2 + TitleLeftX > topHight)//更改表头顶部坐标
                            {
                                topHight = ctl.Top * 2 + TitleLeftX + ctl.Height;
                            }
                            // Advances only for controls that produced a field, matching the data
                            // side's count.
                            col = col + 1;
                        }
                    }
                }
                {
                    //表体的节点,没有设置表头的对齐方式去设置表体的头,添加了表头的对齐方式节点
                    XmlNode xNodBodyHead = xDoc.DocumentElement.SelectSingleNode("/格式/表体/表体头");
                    {
                        if (xNodBodyHead.Attributes.GetNamedItem("对齐方式") == null)
                        {
                            XmlAttribute xAlign1 = xDoc.CreateAttribute("对齐方式");
                            xAlign1.InnerXml = "中";
                            xNodBodyHead.Attributes.Append(xAlign1);
                        }
                        else
                        {
                            xNodBodyHead.Attributes.GetNamedItem("对齐方式").Value = "中";
                        }
                        //表体的节点设置
                        {
                            xNod = xDoc.DocumentElement.SelectSingleNode("/格式/表体");
                        }
                        //左顶点
                        {
                            // The template's 表体 must already carry 左顶点.
                            filed = xNod.Attributes.GetNamedItem("左顶点").InnerXml;
                        }
                        {
                            string[] leftTop = null;
                            leftTop = filed.Split(',');
                            // X is kept and Y moved to 30 below the lowest header field: 150,400
                            // with topHight 220 becomes 150,250.
                            filed = leftTop[0].ToString() + "," + (topHight + 30).ToString();
                            xNod.Attributes.GetNamedItem("左顶点").InnerXml = filed;
                        }
                        {
                            //表行节点的设置
                            XmlNode xNodBodyRow = xDoc.DocumentElement.SelectSingleNode("/格式/表体/表体行");
                            {
                                // Ensures the attribute exists, because the alignment list is
                                // written to it after the width loops.
                                if (xNodBodyRow.Attributes.GetNamedItem("对齐方式") == null)
                                {
                                    XmlAttribute xAlign1 = xDoc.CreateAttribute("对齐方式");
                                    xNodBodyRow.Attributes.Append(xAlign1);
                                }
                            }
                            {
                                // Saved column settings from a previous run; when present they
                                // take priority over the template's widths.
                                string prinCol = printModel.PrintWidth;
                                {
                                    Type m_Grid = this.printModel.DataGrid.GetType();
                                    // The DataSource is fetched again so the column walks below
                                    // can check which grid columns are bound to the detail table.
                                    DataSet ds = (DataSet)m_Grid.InvokeMember("DataSource", System.Reflection.BindingFlags.GetProperty, null, this.printModel.DataGrid, null);
                                    DataTable dt = ds.Tables[ApplicationConstraints.DetailTableName];
                                    filed = "";
                                    //获取工作站上一次列设置, 
                                    //没有以前的设置，则使用表体中的。
                                    {
                                        if (!(prinCol == "" || prinCol == null))//有上一次设置信息，用上一次的设置
                                        {
                                            {
                                                // Expected to be XML whose referset elements carry
                                                // an fchrDescription and optionally an
                                                // fintPrintColumnWidth.
                                                xmlDocPrintcol.LoadXml(prinCol);
                                                for (UltraGridColumn colum = this.printModel.DataGrid.DisplayLayout.Bands[0].GetFirstVisibleCol(this.printModel.DataGrid.ActiveColScrollRegion, false);
                                                    colum != null; colum = colum.GetRelatedVisibleColumn(Infragistics.Win.UltraWinGrid.VisibleRelation.Next))
                                                {
                                                    //数据表中未配置的字段将不会打印
                                                    if (colum.Width <= 0 || colum.Hidden || ds.Tables[ApplicationConstraints.DetailTableName].Columns.IndexOf(colum.Key) == -1) continue;

                                                    string colName = colum.Key;
                                                    // The column key is placed inside a quoted XPath
                                                    // literal, so a key containing an apostrophe makes
                                                    // the query fail with an exception.
                                                    XmlNode xNodTemp = xmlDocPrintcol.DocumentElement.SelectSingleNode("//referset[fchrDescription='" + colName + "']");
                                                    if (xNodTemp != null)
                                                    {
                                                        XmlNode xNodWidth = xNodTemp.SelectSingleNode("fintPrintColumnWidth");
                                                        // Example: a matching entry with 350 gives 350; a
                                                        // match without a width element or no match gives
                                                        // 200.
                                                        if (xNodWidth != null)
                                                            PageLeftTopX = Convert.ToInt32(xNodWidth.InnerXml);
                                                        else
                                                            PageLeftTopX = 200;
                                                    }
                                                    else
                                                        PageLeftTopX = 200;
                                                    // The list is rewritten into 列宽 on every pass, which
                                                    // requires that attribute to exist in the template.
                                                    // Three columns give, for example, 350,200,200.
                                                    filed = filed + (filed == "" ? "" : ",") + PageLeftTopX.ToString();
                                                    xNod.Attributes.GetNamedItem("列宽").Value = filed;

                                                    string dataTypeName = ds.Tables[ApplicationConstraints.DetailTableName].Columns[colum.Key].DataType.ToString();
                                                    // Alignment follows the table column type: Boolean
                                                    // centred, integer and decimal right, everything
                                                    // else including double and dates left; Boolean,
                                                    // Int32, String gives 中,右,左.
                                                    switch (ds.Tables[ApplicationConstraints.DetailTableName].Columns[colum.Key].DataType.ToString())
                                                    {
                                                        case "System.Boolean":
                                                            align = align + (align == "" ? "" : ",") + "中";
                                                            break;
                                                        case "System.Int16":
                                                        case "System.Int32":
                                                        case "System.Int64":
                                                        case "System.Decimal":
                                                            align = align + (align == "" ? "" : ",") + "右";
                                                            break;
                                                        default:
                                                            align = align + (align == "" ? "" : ",") + "左";
                                                            break;
                                                    }
                                                }
                                            }
                                        }
                                        else
                                        {
                                            string strOldColWidth = "";
                                            // Without saved settings, the template's own widths
                                            // are used by position where present.
                                            if (xNod.Attributes.GetNamedItem("列宽") != null)
                                            {
                                                strOldColWidth = xNod.Attributes.GetNamedItem("列宽").Value;
                                            }

                                            //表体的字段间的距离
                                            string[] b = strOldColWidth.Split(',');
                                            //表体的字段列宽
                                            var i = 0;
                                            // This walk skips columns by width and table binding
                                            // only; the default width is the grid width times 3.
                                            for (UltraGridColumn colum = this.printModel.DataGrid.DisplayLayout.Bands[0].GetFirstVisibleCol(this.printModel.DataGrid.ActiveColScrollRegion, false);
                                                               colum != null; colum = colum.GetRelatedVisibleColumn(Infragistics.Win.UltraWinGrid.VisibleRelation.Next))
                                            {
                                                PageLeftTopX = colum.Width * changeProporion;
                                                string colName = colum.Key;
                                                //数据表中未配置的字段将不会打印
                                                if (PageLeftTopX <= 0 || ds.Tables[ApplicationConstraints.DetailTableName].Columns.IndexOf(colName) == -1) continue;

                                                // i counts printed columns, so the nth template
                                                // width replaces the nth printed column's width.
                                                // Example: template 400,250 and grid widths
                                                // 100,80,60 give 400,250,180.
                                                if (i + 1 <= b.Length)
                                                {
                                                    try
                                                    {
                                                        // A non-numeric entry, such as the single empty
                                                        // entry produced when the template has no 列宽,
                                                        // throws; the catch appends a 列宽 attribute so the
                                                        // final assignment below has one to write, and the
                                                        // grid width is kept.
                                                        PageLeftTopX = Convert.ToInt32(b[i]);

                                                    }
                                                    catch
                                                    {
                                                        XmlAttribute xAlign1 = xDoc.CreateAttribute("列宽");
                                                        xNod.Attributes.Append(xAlign1);
                                                    }
                                                }

                                                // After the loop the whole list replaces 列宽, and the
                                                // alignment list goes to 表体行.
                                                filed = filed + (filed == "" ? "" : ",") + PageLeftTopX.ToString();
                                                switch (ds.Tables[ApplicationConstraints.DetailTableName].Columns[colum.Key].DataType.ToString())
                                                {
                                                    case "System.Boolean":
                                                        align = align + (align == "" ? "" : ",") + "中";
                                                        break;
                                                    case "System.Int16":
                                                    case "System.Int32":
                                                    case "System.Int64":
                                                    case "System.Decimal":
                                                        align = align + (align == "" ? "" : ",") + "右";
                                                        break;
                                                    default:
                                                        align = align + (align == "" ? "" : ",") + "左";
                                                        break;
                                                }
                                                // Advanced only for printed columns, keeping the
                                                // index in step with the template's width list.
                                                i = i + 1;
                                            }
                                            //表体的字段列宽赋值
                                            xNod.Attributes.GetNamedItem("列宽").Value = filed;
                                        }
                                        //表体行的节点设置
                                        xNodBodyRow.Attributes.GetNamedItem("对齐方式").Value = align;
                                    }
                                    //表尾的节点
                                    xNod = xDoc.DocumentElement.SelectSingleNode("/格式/表尾");
                                    {
                                        {
                                            //没有表尾节点则创建
                                            if (xNod == null)
                                            {
                                                // A template without 表尾 gets one with the same
                                                // defaults used for a missing 表头.
                                                XmlElement xEle1 = xDoc.CreateElement("表尾");
                                                xDoc.DocumentElement.SelectSingleNode("/格式").AppendChild(xEle1);
                                                XmlAttribute xAtbFontName = xDoc.CreateAttribute("字体名");
                                                xAtbFontName.InnerXml = "宋体";
                                                xEle1.Attributes.Append(xAtbFontName);
                                                XmlAttribute xAtbFontSize = xDoc.CreateAttribute("字体大小");
                                                xAtbFontSize.InnerXml = "12";
                                                xEle1.Attributes.Append(xAtbFontSize);
                                                XmlAttribute xAtbFontColor = xDoc.CreateAttribute("颜色");
                                                xAtbFontColor.InnerXml = "#800000";
                                                xEle1.Attributes.Append(xAtbFontColor);
                                                xNod = xDoc.DocumentElement.SelectSingleNode("/格式/表头");
                                            }
                                            xNods = xDoc.DocumentElement.SelectNodes("/格式/表尾/字段");
                                            iCols = xNods.Count;
                                            col = 0;

                                            TitleLeft = xDoc.DocumentElement.SelectSingleNode("/格式/标题").Attributes.GetNamedItem("左顶点").InnerXml;
                                            TitleLeftX = Convert.ToInt32(TitleLeft.Substring(TitleLeft.IndexOf(",") + 1));
                                            TitleHight = Convert.ToInt32(xDoc.DocumentElement.SelectSingleNode("/格式/标题").Attributes.GetNamedItem("高").InnerXml);
                                            TitleLeftX = TitleLeftX + TitleHight;

                                            // The rewritten template is returned as text and the
                                            // file on disk is never saved; IsFile false tells the
                                            // print control that Style holds XML, not a path.
                                            Style = xDoc.InnerXml;
                                            IsFile = false;
                                            return true;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // Reached only when the template file does not exist.
            Style = null;
            return false;
        }

        /// <summary>
        /// 打印
        /// </summary>
        public void Print()
        {
            // Without a configured report printer a warning is shown and nothing is built.
            if (string.IsNullOrEmpty(AppConfig.Instance.ReportPrinter))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0240);
                return;
            }

            string Style = null;
            string Data = null;
            string StylePath = null;
            // IsFile starts true but a successful GetPrintStyle sets it to false; IsFileData is
            // set to false by GetPrintData.
            bool IsFile = true;
            bool IsFileData = false;
            // Style is built before data; a missing template stops here with the error box before
            // the grid is read.
            if (!GetPrintStyle(out Style, ref IsFile, out StylePath))
            {
                ShowMessage(UFIDA_Retail_Components.RES_STR_INFO_0230, UFIDA_Retail_Components.RES_STR_INFO_0159, StatusMessageType.Error);
                return;
            }
            // Fails only when the model has no grid.
            if (!GetPrintData(out Data, ref IsFileData))
            {
                ShowMessage(UFIDA_Retail_Components.RES_STR_INFO_0230, UFIDA_Retail_Components.RES_STR_INFO_0159, StatusMessageType.Error);
                return;
            }
            // Only the print call is guarded; exceptions thrown while building style or data go to
            // this method's caller.
            try
            {
                // The template path is passed along with the style text.
                PrintControl.Instance.DoPrint(Data, IsFileData, Style, IsFile, StylePath);
            }
            catch (Exception ex)
            {
                ShowMessage(UFIDA_Retail_Components.RES_STR_INFO_0231 + ex.Message, UFIDA_Retail_Components.RES_STR_INFO_0159, StatusMessageType.Error);
                return;
            }
        }

        /// <summary>
        /// 打印预览
        /// </summary>
        public void PrintPreview()
        {
            // Same sequence as Print, without the printer check and with the preview message
            // title.
            string Style = null;
            string Data = null;
            string StylePath = null;
            bool IsFile = true;
            bool IsFileData = false;
            if (!GetPrintStyle(out Style, ref IsFile, out StylePath))
            {
                ShowMessage(UFIDA_Retail_Components.RES_STR_INFO_0230, UFIDA_Retail_Components.RES_STR_INFO_0232, StatusMessageType.Error);
                return;
            }
            if (!GetPrintData(out Data, ref IsFileData))
            {
                ShowMessage(UFIDA_Retail_Components.RES_STR_INFO_0230, UFIDA_Retail_Components.RES_STR_INFO_0232, StatusMessageType.Error);
                return;
            }
            try
            {
                // Exceptions from the preview are shown with their message instead of being
                // rethrown.
                PrintControl.Instance.DoPrintPreview(Data, IsFileData,
                                                        Style, IsFile, StylePath);
            }
            catch (Exception ex)
            {
                ShowMessage(UFIDA_Retail_Components.RES_STR_INFO_0233 + ex.Message, UFIDA_Retail_Components.RES_STR_INFO_0232, StatusMessageType.Error);
                return;
            }
        }

        /// <summary>
        /// 获取打印数据
        /// </summary>
        /// <param name="Data">打印数据</param>
        /// <param name="IsFile">是否文件</param>
        /// <returns>成功与否</returns>
        public bool GetPrintData(out string Data, ref bool IsFile)
        {

            // Data is always returned as XML text, never as a file path.
            IsFile = false;
            return TransformPrintData(out Data);
        }

        /// <summary>
        /// 页面设置
        /// </summary>
        public void PrintSetup()
        {
            // Same sequence as Print and PrintPreview, ending in the page-setup call with its own
            // message title.
            string Style = null;
            string Data = null;
            string StylePath = null;
            bool IsFile = true;
            bool IsFileData = false;

            if (!GetPrintStyle(out Style, ref IsFile, out StylePath))
            {
                ShowMessage(UFIDA_Retail_Components.RES_STR_INFO_0230, UFIDA_Retail_Components.RES_STR_INFO_0234, StatusMessageType.Error);
                return;
            }
            if (!GetPrintData(out Data, ref IsFileData))
            {
                ShowMessage(UFIDA_Retail_Components.RES_STR_INFO_0230, UFIDA_Retail_Components.RES_STR_INFO_0234, StatusMessageType.Error);
                return;
            }
            try
            {
                // Exceptions from page setup are shown with their message and the method returns.
                PrintControl.Instance.DoPageSetup(Data, IsFileData,
                                                        Style, IsFile, StylePath);
            }
            catch (Exception ex)
            {
                ShowMessage(UFIDA_Retail_Components.RES_STR_INFO_0235 + ex.Message, UFIDA_Retail_Components.RES_STR_INFO_0234, StatusMessageType.Error);
                return;
            }
        }
    }
}
