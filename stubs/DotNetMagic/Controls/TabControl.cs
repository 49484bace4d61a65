// Stand-in for Crownwood DotNetMagic (Crownwood.DotNetMagic.Controls.TabControl): a tab strip
// drawn on WinForms above (or below) the selected page, with a close button, a drop-down list of
// pages and scroll arrows. Written for the program's callers; not the vendor's code.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using Crownwood.DotNetMagic.Common;

namespace Crownwood.DotNetMagic.Controls
{
    public delegate void SelectTabHandler(TabControl sender, TabPage oldPage, TabPage newPage);

    public enum HideTabsModes
    {
        ShowAlways,
        HideAlways,
        HideUsingLogic,
        HideWithoutMouse
    }

    public class TabControl : Control
    {
        private const int HeaderHeight = 35;
        private const int ButtonWidth = 18;

        private readonly TabPageCollection _pages;
        private readonly ToolTip _toolTip = new ToolTip();
        private TabPage _selected;
        private int _pendingIndex = -1;
        private int _firstVisibleTab;
        private int _hotTab = -1;
        private string _shownTip;
        private VisualStyle _style = VisualStyle.IDE2005;
        private HideTabsModes _hideTabsMode = HideTabsModes.ShowAlways;
        private bool _positionTop = true;
        private bool _showClose = true;
        private bool _showCloseButton = true;

        private bool _backColorSet;

        public event SelectTabHandler SelectionChanged;
        public event EventHandler ClosePressed;

        public TabControl()
        {
            _pages = new TabPageCollection(this);
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
            HotTextColor = SystemColors.HotTrack;
            ShowArrows = true;
            TextTips = true;
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public TabPageCollection TabPages { get { return _pages; } }

        /// <summary>Colour of the tab strip; until it is set the style's colour is used.</summary>
        public override Color BackColor
        {
            get { return base.BackColor; }
            set { base.BackColor = value; _backColorSet = value != Color.Empty; Invalidate(); }
        }

        public VisualStyle Style { get { return _style; } set { _style = value; Invalidate(); } }
        public bool Customize { get; set; }
        public Color HotTextColor { get; set; }
        public bool OfficeDockSides { get; set; }
        /// <summary>
        /// Multiline is only stored in this stub and nothing reads it, so the tabs always stay on
        /// one row that scrolls with the arrows, unlike DotNetMagic, where setting it lets the tabs
        /// wrap onto several rows.
        /// </summary>
        public bool Multiline { get; set; }
        public bool TextTips { get; set; }
        public bool IDEPixelBorder { get; set; }
        public bool IDEPixelArea { get; set; }
        public bool ShowArrows { get; set; }
        public bool ShowTabPageClose { get; set; }
        public bool ShowDropSelect { get; set; }

        /// <summary>Tabs take the full width of their titles instead of a bounded width.</summary>
        public bool ShowExtend { get; set; }

        public bool ShowClose { get { return _showClose; } set { _showClose = value; Invalidate(); } }
        public bool ShowCloseButton { get { return _showCloseButton; } set { _showCloseButton = value; Invalidate(); } }

        public bool PositionTop
        {
            get { return _positionTop; }
            set { _positionTop = value; PerformLayout(); Invalidate(); }
        }

        public HideTabsModes HideTabsMode
        {
            get { return _hideTabsMode; }
            set { _hideTabsMode = value; PerformLayout(); Invalidate(); }
        }

        public TabPage SelectedTab
        {
            get { return _selected; }
            set
            {
                if (value == null || value == _selected || !_pages.Contains(value))
                {
                    return;
                }
                TabPage old = _selected;
                if (old != null)
                {
                    old.SetSelected(false);
                    old.Visible = false;
                }
                _selected = value;
                _selected.SetSelected(true);
                LayoutPages();
                _selected.Visible = true;
                _selected.BringToFront();
                EnsureTabVisible(_pages.IndexOf(value));
                Invalidate();
                // A form on a page is deactivated when its page is left and activated when its
                // page is shown, as a top-level form is when its window loses or gains the focus.
                RaiseOnForm(old, "OnDeactivate");
                RaiseOnForm(_selected, "OnActivated");
                if (SelectionChanged != null)
                {
                    SelectionChanged(this, old, _selected);
                }
            }
        }

        private static void RaiseOnForm(TabPage page, string method)
        {
            Form form = page == null ? null : page.Control as Form;
            if (form != null)
            {
                typeof(Form).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(form, new object[] { EventArgs.Empty });
            }
        }

        public int SelectedIndex
        {
            get { return _selected == null ? -1 : _pages.IndexOf(_selected); }
            set
            {
                if (value >= 0 && value < _pages.Count)
                {
                    SelectedTab = _pages[value];
                }
                else
                {
                    _pendingIndex = value;
                }
            }
        }

        private bool TabsShown
        {
            get { return _hideTabsMode != HideTabsModes.HideAlways && !(_hideTabsMode == HideTabsModes.HideUsingLogic && _pages.Count <= 1); }
        }

        private Rectangle HeaderRect
        {
            get
            {
                if (!TabsShown)
                {
                    return Rectangle.Empty;
                }
                return _positionTop ? new Rectangle(0, 0, Width, HeaderHeight) : new Rectangle(0, Height - HeaderHeight, Width, HeaderHeight);
            }
        }

        private Rectangle PageRect
        {
            get
            {
                int h = TabsShown ? HeaderHeight : 0;
                return new Rectangle(0, _positionTop ? h : 0, Width, Math.Max(0, Height - h));
            }
        }

        internal void OnPageAdded(TabPage page)
        {
            page.Visible = false;
            page.Bounds = PageRect;
            Controls.Add(page);
            int index = _pages.IndexOf(page);
            if (_selected == null || page.Selected || index == _pendingIndex)
            {
                if (index == _pendingIndex)
                {
                    _pendingIndex = -1;
                }
                page.SetSelected(false);
                SelectedTab = page;
            }
            Invalidate();
        }

        internal void OnPageRemoved(TabPage page, int oldIndex)
        {
            Controls.Remove(page);
            if (page == _selected)
            {
                _selected = null;
                page.SetSelected(false);
                if (_pages.Count > 0)
                {
                    SelectedTab = _pages[Math.Min(oldIndex, _pages.Count - 1)];
                }
                else if (SelectionChanged != null)
                {
                    SelectionChanged(this, page, null);
                }
            }
            _firstVisibleTab = Math.Max(0, Math.Min(_firstVisibleTab, _pages.Count - 1));
            Invalidate();
        }

        protected override void OnLayout(LayoutEventArgs levent)
        {
            LayoutPages();
            base.OnLayout(levent);
        }

        private void LayoutPages()
        {
            Rectangle rect = PageRect;
            foreach (TabPage page in _pages)
            {
                page.Bounds = rect;
            }
        }

        // ---- tab geometry ----

        private int ButtonsWidth
        {
            get
            {
                int w = 0;
                if (ShowArrows) w += 2 * ButtonWidth;
                if (ShowDropSelect) w += ButtonWidth;
                if (CloseButtonShown) w += ButtonWidth;
                return w;
            }
        }

        private bool CloseButtonShown
        {
            get { return _showClose && _showCloseButton; }
        }

        private int TabWidth(Graphics g, TabPage page)
        {
            int width = (int)g.MeasureString(page.Title, Font).Width + 16;
            if (page.TabImage != null) width += 20;
            if (ShowTabPageClose && page == _selected && !page.ISDeskPage) width += 14;
            return ShowExtend ? width : Math.Min(width, 160);
        }

        private List<Rectangle> TabRects(Graphics g)
        {
            List<Rectangle> rects = new List<Rectangle>();
            Rectangle header = HeaderRect;
            int x = 2 - OffsetOf(g, _firstVisibleTab);
            foreach (TabPage page in _pages)
            {
                int w = TabWidth(g, page);
                rects.Add(new Rectangle(x, header.Top + 8, w, header.Height - 8));
                x += w + 1;
            }
            return rects;
        }

        private int OffsetOf(Graphics g, int tabIndex)
        {
            int offset = 0;
            for (int i = 0; i < tabIndex && i < _pages.Count; i++)
            {
                offset += TabWidth(g, _pages[i]) + 1;
            }
            return offset;
        }

        private Rectangle ButtonRect(int slotFromRight)
        {
            Rectangle header = HeaderRect;
            return new Rectangle(header.Right - (slotFromRight + 1) * ButtonWidth - 2, header.Top + (header.Height - ButtonWidth) / 2 + 4, ButtonWidth, ButtonWidth);
        }

        private Rectangle CloseRect { get { return CloseButtonShown ? ButtonRect(0) : Rectangle.Empty; } }
        private Rectangle DropRect { get { return ShowDropSelect ? ButtonRect(CloseButtonShown ? 1 : 0) : Rectangle.Empty; } }

        private Rectangle ArrowRect(bool right)
        {
            if (!ShowArrows) return Rectangle.Empty;
            int slot = (CloseButtonShown ? 1 : 0) + (ShowDropSelect ? 1 : 0);
            return ButtonRect(right ? slot : slot + 1);
        }

        private Rectangle TabCloseRect(Rectangle tab)
        {
            return new Rectangle(tab.Right - 16, tab.Top + (tab.Height - 10) / 2, 10, 10);
        }

        private void EnsureTabVisible(int index)
        {
            if (index < 0 || !IsHandleCreated)
            {
                return;
            }
            using (Graphics g = CreateGraphics())
            {
                if (index < _firstVisibleTab)
                {
                    _firstVisibleTab = index;
                    return;
                }
                int room = Width - ButtonsWidth - 4;
                while (_firstVisibleTab < index && OffsetOf(g, index + 1) - OffsetOf(g, _firstVisibleTab) > room)
                {
                    _firstVisibleTab++;
                }
            }
        }

        // ---- painting ----

        protected override void OnPaint(PaintEventArgs e)
        {
            Graphics g = e.Graphics;
            Rectangle header = HeaderRect;
            if (header.IsEmpty)
            {
                return;
            }
            using (Brush back = new SolidBrush(_backColorSet ? BackColor : StylePalette.HeaderBack(_style)))
            {
                g.FillRectangle(back, header);
            }
            Region clip = g.Clip;
            g.SetClip(new Rectangle(header.Left, header.Top, Math.Max(0, header.Width - ButtonsWidth - 2), header.Height));
            List<Rectangle> rects = TabRects(g);
            for (int i = 0; i < _pages.Count; i++)
            {
                DrawTab(g, _pages[i], rects[i], i == _hotTab);
            }
            g.Clip = clip;
            using (Pen border = new Pen(StylePalette.Border(_style)))
            {
                int y = _positionTop ? header.Bottom - 1 : header.Top;
                g.DrawLine(border, header.Left, y, header.Right, y);
                if (ShowArrows)
                {
                    DrawGlyph(g, border, ArrowRect(false), "<");
                    DrawGlyph(g, border, ArrowRect(true), ">");
                }
                if (ShowDropSelect)
                {
                    DrawGlyph(g, border, DropRect, "v");
                }
                if (CloseButtonShown && !(_selected != null && _selected.ISDeskPage))
                {
                    DrawGlyph(g, border, CloseRect, "x");
                }
            }
        }

        private void DrawTab(Graphics g, TabPage page, Rectangle rect, bool hot)
        {
            bool selected = page == _selected;
            Color back = selected ? Pick(page.SelectBackColor, StylePalette.TabSelected(_style)) : Pick(page.InactiveBackColor, StylePalette.TabInactive(_style));
            Color text = selected ? Pick(page.SelectTextColor, StylePalette.TabSelectedText(_style)) : Pick(page.InactiveTextColor, ForeColor);
            if (hot && page.MOUSEMove && !selected)
            {
                text = HotTextColor;
            }
            using (Brush b = new SolidBrush(back))
            {
                g.FillRectangle(b, rect);
            }
            using (Pen p = new Pen(StylePalette.Border(_style)))
            {
                g.DrawRectangle(p, rect.X, rect.Y, rect.Width - 1, rect.Height - 1);
            }
            int x = rect.X + 6;
            Image image = page.TabImage;
            if (image != null)
            {
                g.DrawImage(image, new Rectangle(x, rect.Y + (rect.Height - 16) / 2, 16, 16));
                x += 20;
            }
            Color textBack = selected ? page.SelectTextBackColor : page.InactiveTextBackColor;
            Rectangle textRect = new Rectangle(x, rect.Y, rect.Right - x - 4, rect.Height);
            if (ShowTabPageClose && selected && !page.ISDeskPage)
            {
                textRect.Width -= 14;
                using (Pen p = new Pen(text))
                {
                    DrawGlyph(g, p, TabCloseRect(rect), "x");
                }
            }
            if (textBack != Color.Empty)
            {
                using (Brush b = new SolidBrush(textBack))
                {
                    g.FillRectangle(b, textRect);
                }
            }
            TextRenderer.DrawText(g, page.Title, Font, textRect, text, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis | TextFormatFlags.SingleLine);
        }

        private static Color Pick(Color own, Color fallback)
        {
            return own == Color.Empty ? fallback : own;
        }

        private static void DrawGlyph(Graphics g, Pen pen, Rectangle r, string glyph)
        {
            if (r.IsEmpty) return;
            int cx = r.X + r.Width / 2, cy = r.Y + r.Height / 2;
            switch (glyph)
            {
                case "x":
                    g.DrawLine(pen, cx - 4, cy - 4, cx + 4, cy + 4);
                    g.DrawLine(pen, cx + 4, cy - 4, cx - 4, cy + 4);
                    break;
                case "<":
                    g.DrawLines(pen, new[] { new Point(cx + 2, cy - 4), new Point(cx - 2, cy), new Point(cx + 2, cy + 4) });
                    break;
                case ">":
                    g.DrawLines(pen, new[] { new Point(cx - 2, cy - 4), new Point(cx + 2, cy), new Point(cx - 2, cy + 4) });
                    break;
                default:
                    g.DrawLines(pen, new[] { new Point(cx - 4, cy - 2), new Point(cx, cy + 2), new Point(cx + 4, cy - 2) });
                    break;
            }
        }

        // ---- mouse ----

        private int TabAt(Point pt)
        {
            if (!HeaderRect.Contains(pt) || pt.X > Width - ButtonsWidth - 2)
            {
                return -1;
            }
            using (Graphics g = CreateGraphics())
            {
                List<Rectangle> rects = TabRects(g);
                for (int i = 0; i < rects.Count; i++)
                {
                    if (rects[i].Contains(pt)) return i;
                }
            }
            return -1;
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            if (e.Button != MouseButtons.Left)
            {
                return;
            }
            if (CloseRect.Contains(e.Location))
            {
                RaiseClosePressed();
                return;
            }
            if (DropRect.Contains(e.Location))
            {
                ShowPageList();
                return;
            }
            if (ArrowRect(false).Contains(e.Location))
            {
                _firstVisibleTab = Math.Max(0, _firstVisibleTab - 1);
                Invalidate();
                return;
            }
            if (ArrowRect(true).Contains(e.Location))
            {
                _firstVisibleTab = Math.Min(Math.Max(0, _pages.Count - 1), _firstVisibleTab + 1);
                Invalidate();
                return;
            }
            int index = TabAt(e.Location);
            if (index < 0)
            {
                return;
            }
            TabPage page = _pages[index];
            if (page == _selected && ShowTabPageClose && !page.ISDeskPage)
            {
                using (Graphics g = CreateGraphics())
                {
                    if (TabCloseRect(TabRects(g)[index]).Contains(e.Location))
                    {
                        RaiseClosePressed();
                        return;
                    }
                }
            }
            SelectedTab = page;
        }

        private void RaiseClosePressed()
        {
            if (_selected != null && _selected.ISDeskPage)
            {
                return;
            }
            if (ClosePressed != null)
            {
                ClosePressed(this, EventArgs.Empty);
            }
        }

        private void ShowPageList()
        {
            ContextMenuStrip menu = new ContextMenuStrip();
            foreach (TabPage page in _pages)
            {
                TabPage target = page;
                ToolStripMenuItem item = new ToolStripMenuItem(page.Title, page.TabImage, delegate { SelectedTab = target; });
                item.Checked = page == _selected;
                menu.Items.Add(item);
            }
            menu.Closed += delegate { BeginInvoke((MethodInvoker)menu.Dispose); };
            Rectangle r = DropRect;
            menu.Show(this, new Point(r.Left, r.Bottom));
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            int index = TabAt(e.Location);
            if (index != _hotTab)
            {
                _hotTab = index;
                Invalidate(HeaderRect);
            }
            string tip = null;
            if (TextTips && index >= 0)
            {
                tip = string.IsNullOrEmpty(_pages[index].ToolTip) ? _pages[index].Title : _pages[index].ToolTip;
            }
            if (tip != _shownTip)
            {
                _shownTip = tip;
                _toolTip.SetToolTip(this, tip);
            }
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            _hotTab = -1;
            Invalidate(HeaderRect);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                _toolTip.Dispose();
            }
            base.Dispose(disposing);
        }
    }

    /// <summary>The pages of a TabControl, in tab order.</summary>
    public class TabPageCollection : IEnumerable
    {
        private readonly List<TabPage> _list = new List<TabPage>();
        private readonly TabControl _owner;

        internal TabPageCollection(TabControl owner)
        {
            _owner = owner;
        }

        public int Count { get { return _list.Count; } }

        public TabPage this[int index] { get { return _list[index]; } }

        public TabPage Add(TabPage page)
        {
            _list.Add(page);
            _owner.OnPageAdded(page);
            return page;
        }

        public void AddRange(TabPage[] pages)
        {
            foreach (TabPage page in pages)
            {
                Add(page);
            }
        }

        public void Remove(TabPage page)
        {
            int index = _list.IndexOf(page);
            if (index < 0)
            {
                return;
            }
            _list.RemoveAt(index);
            _owner.OnPageRemoved(page, index);
        }

        public void RemoveAt(int index)
        {
            Remove(_list[index]);
        }

        public void Clear()
        {
            while (_list.Count > 0)
            {
                Remove(_list[_list.Count - 1]);
            }
        }

        public bool Contains(TabPage page)
        {
            return _list.Contains(page);
        }

        public int IndexOf(TabPage page)
        {
            return _list.IndexOf(page);
        }

        public IEnumerator GetEnumerator()
        {
            return _list.ToArray().GetEnumerator();
        }
    }
}
