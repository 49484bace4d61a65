// Plain stand-in for the report print ActiveX control (AxPRINTCONTROLLib.AxPrintControl), which
// can't be had here. It prints the program's report data XML (/数据/任务: 标题 title, 页眉 page
// header, 表头/字段 header fields, 表体 table with 表体头 captions, 表体行 rows and 表体尾 footer)
// as a plain titled table through System.Drawing.Printing, with page setup and preview dialogs;
// of the style XML it keeps only the page settings it wrote itself. Written for the program's
// callers; not the vendor's code.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Printing;
using System.Globalization;
using System.Windows.Forms;
using System.Xml;

namespace AxPRINTCONTROLLib
{
    public delegate void _DPrintControlEvents_SettingChangedEventHandler(object sender, _DPrintControlEvents_SettingChangedEvent e);

    public class _DPrintControlEvents_SettingChangedEvent
    {
        public object varLocalSettings;
        public object varModuleSettings;

        public _DPrintControlEvents_SettingChangedEvent(object varLocalSettings, object varModuleSettings)
        {
            this.varLocalSettings = varLocalSettings;
            this.varModuleSettings = varModuleSettings;
        }
    }

    public class AxPrintControl : Control, ISupportInitialize
    {
        private const string PageSetupElement = "PageSetup";
        private readonly PageSettings _pageSettings = new PageSettings();
        private XmlDocument _data;
        private XmlDocument _style;

        public event _DPrintControlEvents_SettingChangedEventHandler SettingChanged;

        /// <summary>
        /// This state is only stored: an AxHost applies saved state to its ActiveX control, but
        /// this Control subclass never reads it.
        /// </summary>
        [Browsable(false)]
        public AxHost.State OcxState { get; set; }

        /// <summary>Whether changed page settings are reported through SettingChanged.</summary>
        public bool EnableSave { get; set; }

        public string LangID { get; private set; }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }

        /// <summary>Takes the data and style, each as XML text or as a file name.</summary>
        public void SetDataStyleXML(string data, bool dataIsFile, string style, bool styleIsFile, string styleName)
        {
            _data = Load(data, dataIsFile);
            _style = Load(style, styleIsFile);
            XmlElement setup = _style.DocumentElement == null ? null : _style.DocumentElement.SelectSingleNode(PageSetupElement) as XmlElement;
            if (setup != null)
            {
                _pageSettings.Landscape = string.Equals(setup.GetAttribute("Landscape"), "True", StringComparison.OrdinalIgnoreCase);
                _pageSettings.Margins = new Margins(Int(setup, "Left"), Int(setup, "Right"), Int(setup, "Top"), Int(setup, "Bottom"));
            }
        }

        public void SetLangID(string langId)
        {
            LangID = langId;
        }

        /// <summary>Shows the page setup dialog; 0 when the user accepted it.</summary>
        public int PageSetup()
        {
            using (PageSetupDialog dialog = new PageSetupDialog())
            {
                dialog.PageSettings = _pageSettings;
                return dialog.ShowDialog(FindForm()) == DialogResult.OK ? 0 : 1;
            }
        }

        /// <summary>Event 0 reports the page settings (local part) and the style (module part) when EnableSave is on.</summary>
        public void TriggerEvent(int eventId)
        {
            if (eventId != 0 || !EnableSave || SettingChanged == null)
            {
                return;
            }
            Margins m = _pageSettings.Margins;
            string local = string.Format(CultureInfo.InvariantCulture, "<{0} Landscape='{1}' Left='{2}' Right='{3}' Top='{4}' Bottom='{5}'/>",
                PageSetupElement, _pageSettings.Landscape, m.Left, m.Right, m.Top, m.Bottom);
            string module = string.Empty;
            if (_style != null && _style.DocumentElement != null)
            {
                foreach (XmlNode child in _style.DocumentElement.ChildNodes)
                {
                    if (child.Name != PageSetupElement) module += child.OuterXml;
                }
            }
            SettingChanged(this, new _DPrintControlEvents_SettingChangedEvent(local, module));
        }

        public void DoPrint()
        {
            using (PrintDocument document = CreateDocument())
            {
                document.Print();
            }
        }

        public void PrintPreview()
        {
            using (PrintDocument document = CreateDocument())
            using (PrintPreviewDialog dialog = new PrintPreviewDialog())
            {
                dialog.Document = document;
                dialog.ShowDialog(FindForm());
            }
        }

        private static XmlDocument Load(string text, bool isFile)
        {
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            if (isFile)
            {
                doc.Load(text);
            }
            else if (!string.IsNullOrEmpty(text))
            {
                doc.LoadXml(text);
            }
            return doc;
        }

        private static int Int(XmlElement e, string name)
        {
            int value;
            return int.TryParse(e.GetAttribute(name), out value) ? value : 50;
        }

        private static string Text(XmlNode root, string path)
        {
            XmlNode node = root == null ? null : root.SelectSingleNode(path);
            return node == null ? string.Empty : node.InnerText;
        }

        private static List<string> Cells(XmlNode row)
        {
            List<string> cells = new List<string>();
            foreach (XmlNode cell in row.SelectNodes("单元"))
            {
                cells.Add(cell.InnerText);
            }
            return cells;
        }

        private PrintDocument CreateDocument()
        {
            if (_data == null || _data.DocumentElement == null)
            {
                throw new InvalidOperationException("No print data was set.");
            }
            XmlNode task = _data.DocumentElement.SelectSingleNode("/数据/任务") ?? _data.DocumentElement;
            List<List<string>> rows = new List<List<string>>();
            XmlNode captionRow = task.SelectSingleNode("表体/表体头");
            List<string> captions = captionRow == null ? new List<string>() : Cells(captionRow);
            foreach (XmlNode row in task.SelectNodes("表体/表体行"))
            {
                rows.Add(Cells(row));
            }
            XmlNode footRow = task.SelectSingleNode("表体/表体尾");
            List<string> foot = footRow == null ? new List<string>() : Cells(footRow);
            List<string> fields = new List<string>();
            foreach (XmlElement field in task.SelectNodes("表头/字段"))
            {
                fields.Add(field.GetAttribute("名字") + ": " + field.InnerText);
            }

            PrintDocument document = new PrintDocument();
            document.DefaultPageSettings = (PageSettings)_pageSettings.Clone();
            document.DocumentName = Text(task, "标题");
            int nextRow = 0;
            document.BeginPrint += delegate { nextRow = 0; };
            document.PrintPage += delegate (object sender, PrintPageEventArgs e)
            {
                Graphics g = e.Graphics;
                // Points: Mono's print graphics place text and shapes alike only in that unit.
                g.PageUnit = GraphicsUnit.Point;
                RectangleF area = new RectangleF(e.MarginBounds.X * 0.72f, e.MarginBounds.Y * 0.72f, e.MarginBounds.Width * 0.72f, e.MarginBounds.Height * 0.72f);
                float y = area.Top;
                using (Font font = new Font(FontFamily.GenericSansSerif, 9f))
                using (Font titleFont = new Font(FontFamily.GenericSansSerif, 14f, FontStyle.Bold))
                using (StringFormat center = new StringFormat { Alignment = StringAlignment.Center })
                using (StringFormat right = new StringFormat { Alignment = StringAlignment.Far })
                {
                    float line = font.GetHeight(g) + 2;
                    g.DrawString(Text(task, "页眉"), font, Brushes.Black, new RectangleF(area.Left, y, area.Width, line), right);
                    y += line;
                    if (nextRow == 0)
                    {
                        g.DrawString(document.DocumentName, titleFont, Brushes.Black, new RectangleF(area.Left, y, area.Width, titleFont.GetHeight(g)), center);
                        y += titleFont.GetHeight(g) + line / 2;
                        foreach (string field in fields)
                        {
                            g.DrawString(field, font, Brushes.Black, area.Left, y);
                            y += line;
                        }
                    }
                    float[] widths = ColumnWidths(g, font, captions, rows, area.Width);
                    DrawRow(g, font, captions, widths, area.Left, ref y, line, true);
                    while (nextRow < rows.Count && y + line <= area.Bottom - line)
                    {
                        DrawRow(g, font, rows[nextRow++], widths, area.Left, ref y, line, false);
                    }
                    e.HasMorePages = nextRow < rows.Count;
                    if (!e.HasMorePages && foot.Count > 0)
                    {
                        DrawRow(g, font, foot, widths, area.Left, ref y, line, false);
                    }
                }
            };
            return document;
        }

        private static float[] ColumnWidths(Graphics g, Font font, List<string> captions, List<List<string>> rows, float total)
        {
            int count = captions.Count;
            foreach (List<string> row in rows) count = Math.Max(count, row.Count);
            float[] widths = new float[count];
            List<List<string>> all = new List<List<string>>(rows);
            all.Add(captions);
            foreach (List<string> row in all)
            {
                for (int i = 0; i < row.Count; i++)
                {
                    widths[i] = Math.Max(widths[i], g.MeasureString(row[i], font).Width + 6);
                }
            }
            float sum = 0f;
            foreach (float w in widths) sum += w;
            for (int i = 0; i < count; i++)
            {
                widths[i] = sum <= 0f ? total / count : widths[i] * total / sum;
            }
            return widths;
        }

        private static void DrawRow(Graphics g, Font font, List<string> cells, float[] widths, float left, ref float y, float height, bool header)
        {
            float x = left;
            for (int i = 0; i < widths.Length; i++)
            {
                RectangleF cell = new RectangleF(x, y, widths[i], height);
                if (header)
                {
                    g.FillRectangle(Brushes.Gainsboro, cell);
                }
                g.DrawRectangle(Pens.Gray, cell.X, cell.Y, cell.Width, cell.Height);
                if (i < cells.Count)
                {
                    g.DrawString(cells[i], font, Brushes.Black, RectangleF.Inflate(cell, -2, -1));
                }
                x += widths[i];
            }
            y += height;
        }
    }
}
