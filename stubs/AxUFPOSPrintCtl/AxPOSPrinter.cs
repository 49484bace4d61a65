// Plain stand-in for the receipt printer ActiveX control (AxUFPOSPrintCtl.AxPOSPrinter), which
// can't be had here: it prints plain text, or a receipt layout XML (<layout> with <item> and
// <list cols colswidth> elements), line by line through System.Drawing.Printing on the printer
// it was opened with. Written for the program's callers; not the vendor's code.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Printing;
using System.Globalization;
using System.Windows.Forms;
using System.Xml;

namespace AxUFPOSPrintCtl
{
    /// <summary>
    /// The class derives from Control rather than AxHost, so no ActiveX object is created, and the
    /// designer's BeginInit, EndInit and OcxState calls reach only empty or stored members.
    /// </summary>
    public class AxPOSPrinter : Control, ISupportInitialize
    {
        private string _printerName;

        /// <summary>Saved ActiveX state from the designer's resources; the stand-in keeps it unused.</summary>
        [Browsable(false)]
        public AxHost.State OcxState { get; set; }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }

        /// <summary>The build date of the control, as the real control reports it.</summary>
        public string CreateDate()
        {
            return typeof(AxPOSPrinter).Assembly.GetName().Version.ToString();
        }

        /// <summary>Chooses the printer (an empty or unknown name leaves the default printer).</summary>
        public void OpenPOSPrinter(string printerName)
        {
            _printerName = printerName;
        }

        public void ClosePOSPrinter()
        {
            _printerName = null;
        }

        /// <summary>Whether the text is a receipt layout this control can print.</summary>
        public bool ValidateXML(string xml)
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(xml);
                string root = doc.DocumentElement.Name;
                return root == "layout" || root == "list" || root == "item";
            }
            catch (XmlException)
            {
                return false;
            }
        }

        public void PrintText(string text)
        {
            List<ReceiptLine> lines = new List<ReceiptLine>();
            foreach (string line in (text ?? string.Empty).Replace("\r\n", "\n").Split('\n'))
            {
                lines.Add(ReceiptLine.Single(line, "left"));
            }
            Print(lines);
        }

        public void PrintReceipt(string xml)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xml);
            List<ReceiptLine> lines = new List<ReceiptLine>();
            AddLines(doc.DocumentElement, lines);
            Print(lines);
        }

        private static void AddLines(XmlElement element, List<ReceiptLine> lines)
        {
            switch (element.Name)
            {
                case "item":
                    lines.Add(ReceiptLine.Single(element.GetAttribute("title") + element.GetAttribute("value"), element.GetAttribute("align")));
                    break;
                case "list":
                    AddList(element, lines);
                    break;
                default:
                    foreach (XmlNode child in element.ChildNodes)
                    {
                        if (child is XmlElement) AddLines((XmlElement)child, lines);
                    }
                    break;
            }
        }

        /// <summary>A list's items fill rows of "cols" columns (an item may span several), sized by "colswidth".</summary>
        private static void AddList(XmlElement list, List<ReceiptLine> lines)
        {
            int cols;
            if (!int.TryParse(list.GetAttribute("cols"), out cols) || cols < 1) cols = 1;
            float[] widths = new float[cols];
            string[] given = list.GetAttribute("colswidth").Split(',');
            for (int i = 0; i < cols; i++)
            {
                float w;
                widths[i] = i < given.Length && float.TryParse(given[i], NumberStyles.Float, CultureInfo.InvariantCulture, out w) && w > 0 ? w : 1f;
            }
            ReceiptLine line = new ReceiptLine();
            int col = 0;
            foreach (XmlNode node in list.ChildNodes)
            {
                XmlElement item = node as XmlElement;
                if (item == null || item.Name != "item") continue;
                int span;
                if (!int.TryParse(item.GetAttribute("colspan"), out span) || span < 1) span = 1;
                span = Math.Min(span, cols);
                if (col + span > cols)
                {
                    lines.Add(line);
                    line = new ReceiptLine();
                    col = 0;
                }
                float width = 0f;
                for (int i = col; i < col + span; i++) width += widths[i];
                line.Cells.Add(new ReceiptCell(item.GetAttribute("title") + item.GetAttribute("value"), item.GetAttribute("align"), width));
                col += span;
            }
            if (line.Cells.Count > 0)
            {
                float used = 0f;
                foreach (ReceiptCell cell in line.Cells) used += cell.Width;
                float total = 0f;
                foreach (float w in widths) total += w;
                if (used < total) line.Cells.Add(new ReceiptCell(string.Empty, "left", total - used));
                lines.Add(line);
            }
        }

        private void Print(List<ReceiptLine> lines)
        {
            using (PrintDocument document = new PrintDocument())
            using (Font font = new Font(FontFamily.GenericMonospace, 9f))
            {
                if (!string.IsNullOrEmpty(_printerName))
                {
                    document.PrinterSettings.PrinterName = _printerName;
                }
                document.DocumentName = "Receipt";
                int next = 0;
                document.PrintPage += delegate (object sender, PrintPageEventArgs e)
                {
                    RectangleF area = PrintArea(e);
                    float y = area.Top;
                    float height = font.GetHeight(e.Graphics);
                    while (next < lines.Count && y + height <= area.Bottom)
                    {
                        lines[next++].Draw(e.Graphics, font, area.Left, y, area.Width);
                        y += height;
                    }
                    e.HasMorePages = next < lines.Count;
                };
                document.Print();
            }
        }

        /// <summary>
        /// Switches the page to points and gives the margin bounds in points: Mono's print graphics
        /// place text and shapes alike only in that unit.
        /// </summary>
        private static RectangleF PrintArea(PrintPageEventArgs e)
        {
            e.Graphics.PageUnit = GraphicsUnit.Point;
            Rectangle m = e.MarginBounds;
            return new RectangleF(m.X * 0.72f, m.Y * 0.72f, m.Width * 0.72f, m.Height * 0.72f);
        }

        private sealed class ReceiptCell
        {
            public ReceiptCell(string text, string align, float width)
            {
                Text = text;
                Align = align;
                Width = width;
            }

            public readonly string Text;
            public readonly string Align;
            public readonly float Width;
        }

        private sealed class ReceiptLine
        {
            public readonly List<ReceiptCell> Cells = new List<ReceiptCell>();

            public static ReceiptLine Single(string text, string align)
            {
                ReceiptLine line = new ReceiptLine();
                line.Cells.Add(new ReceiptCell(text, align, 1f));
                return line;
            }

            public void Draw(Graphics g, Font font, float left, float top, float width)
            {
                float total = 0f;
                foreach (ReceiptCell cell in Cells) total += cell.Width;
                float x = left;
                foreach (ReceiptCell cell in Cells)
                {
                    float w = total <= 0f ? width : width * cell.Width / total;
                    using (StringFormat format = new StringFormat(StringFormatFlags.NoWrap))
                    {
                        string align = (cell.Align ?? string.Empty).ToLowerInvariant();
                        format.Alignment = align == "center" ? StringAlignment.Center : align == "right" ? StringAlignment.Far : StringAlignment.Near;
                        format.Trimming = StringTrimming.Character;
                        g.DrawString(cell.Text, font, Brushes.Black, new RectangleF(x, top, w, font.GetHeight(g)), format);
                    }
                    x += w;
                }
            }
        }
    }
}
