// Stand-in for Crownwood DotNetMagic (Crownwood.DotNetMagic.Docking.Window and Zone): a zone is a
// panel docked at one side of the form that holds windows side by side, each window showing one
// content under a caption bar. Written for the program's callers; not the vendor's code.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Crownwood.DotNetMagic.Docking
{
    public class Window : Panel
    {
        internal const int CaptionHeight = 22;
        private readonly DockingManager _manager;
        private readonly Content _content;
        private decimal _zoneArea = 100m;
        internal Zone Zone;

        internal Window(DockingManager manager, Content content)
        {
            _manager = manager;
            _content = content;
            content.ParentWindow = this;
            SetStyle(ControlStyles.ResizeRedraw | ControlStyles.OptimizedDoubleBuffer, true);
            SetControl(content.Control);
        }

        public Content Content { get { return _content; } }

        public Zone ParentZone { get { return Zone; } }

        /// <summary>Share of the zone, in percent of the zone's length; 0 leaves the window out.</summary>
        public decimal ZoneArea
        {
            get { return _zoneArea; }
            set { _zoneArea = Math.Max(0m, value); if (Zone != null) Zone.PerformLayout(); }
        }

        /// <summary>Where the window is docked; setting it moves the window into a zone at that side.</summary>
        public State State
        {
            get { return Zone == null ? State.Floating : Zone.State; }
            set { if (value != State) _manager.MoveWindow(this, value); }
        }

        /// <summary>Height of the window; at the top or bottom this is the height of its zone.</summary>
        public new int Height
        {
            get { return base.Height; }
            set
            {
                if (Zone != null && (Zone.State == State.DockTop || Zone.State == State.DockBottom))
                {
                    Zone.Height = value + Zone.Padding.Vertical;
                }
                else
                {
                    base.Height = value;
                }
            }
        }

        internal void SetControl(Control control)
        {
            foreach (Control c in Controls)
            {
                if (c != control) Controls.Remove(c);
            }
            if (control == null)
            {
                return;
            }
            control.Dock = DockStyle.Fill;
            if (!Controls.Contains(control))
            {
                Controls.Add(control);
            }
            Form form = control as Form;
            if (form != null)
            {
                form.TopLevel = false;
                form.FormBorderStyle = FormBorderStyle.None;
                form.Visible = true;
            }
        }

        protected override void OnLayout(LayoutEventArgs levent)
        {
            Padding = new Padding(0, _content.CaptionBar ? CaptionHeight : 0, 0, 0);
            base.OnLayout(levent);
        }

        private Rectangle CloseButton { get { return new Rectangle(Width - 20, 3, 16, 16); } }
        private Rectangle PinButton { get { return new Rectangle(Width - 38, 3, 16, 16); } }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (!_content.CaptionBar)
            {
                return;
            }
            Rectangle caption = new Rectangle(0, 0, Width, CaptionHeight);
            bool active = ContainsFocus;
            Color back = active ? (_manager.ActiveColor == Color.Empty ? Color.FromArgb(71, 129, 203) : _manager.ActiveColor) : _manager.BackColor;
            Color text = active ? Color.White : _manager.InactiveTextColor;
            using (Brush b = new SolidBrush(back))
            {
                e.Graphics.FillRectangle(b, caption);
            }
            Rectangle textRect = new Rectangle(4, 0, Math.Max(0, Width - 44), CaptionHeight);
            TextRenderer.DrawText(e.Graphics, _content.Title, _manager.CaptionFont, textRect, text, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis | TextFormatFlags.SingleLine);
            using (Pen p = new Pen(text))
            {
                Rectangle c = CloseButton;
                e.Graphics.DrawLine(p, c.Left + 4, c.Top + 4, c.Right - 4, c.Bottom - 4);
                e.Graphics.DrawLine(p, c.Right - 4, c.Top + 4, c.Left + 4, c.Bottom - 4);
                Rectangle pin = PinButton;
                if (_content.AutoHidden)
                {
                    e.Graphics.DrawRectangle(p, pin.Left + 3, pin.Top + 5, 8, 6);
                    e.Graphics.DrawLine(p, pin.Left + 11, pin.Top + 8, pin.Right - 2, pin.Top + 8);
                }
                else
                {
                    e.Graphics.DrawRectangle(p, pin.Left + 5, pin.Top + 2, 6, 8);
                    e.Graphics.DrawLine(p, pin.Left + 8, pin.Top + 10, pin.Left + 8, pin.Bottom - 2);
                }
            }
        }

        /// <summary>
        /// Only the close and pin buttons respond to a click in this stub; DotNetMagic also lets
        /// the user drag the caption to redock or float the window.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            if (!_content.CaptionBar || e.Button != MouseButtons.Left)
            {
                return;
            }
            if (CloseButton.Contains(e.Location))
            {
                _manager.HideContent(_content);
            }
            else if (PinButton.Contains(e.Location))
            {
                _manager.ToggleContentAutoHide(_content);
            }
        }

        protected override void OnEnter(EventArgs e)
        {
            base.OnEnter(e);
            Invalidate(new Rectangle(0, 0, Width, CaptionHeight));
        }

        protected override void OnLeave(EventArgs e)
        {
            base.OnLeave(e);
            Invalidate(new Rectangle(0, 0, Width, CaptionHeight));
        }
    }

    public class Zone : Panel
    {
        private readonly List<Window> _windows = new List<Window>();
        private readonly State _state;
        internal Splitter Splitter;

        internal Zone(State state)
        {
            _state = state;
            switch (state)
            {
                case State.DockTop: Dock = DockStyle.Top; break;
                case State.DockBottom: Dock = DockStyle.Bottom; break;
                case State.DockRight: Dock = DockStyle.Right; break;
                default: Dock = DockStyle.Left; break;
            }
        }

        public State State { get { return _state; } }

        internal bool Horizontal { get { return _state == State.DockTop || _state == State.DockBottom; } }

        internal List<Window> Windows { get { return _windows; } }

        internal void Insert(int index, Window window)
        {
            window.Zone = this;
            _windows.Insert(Math.Max(0, Math.Min(index, _windows.Count)), window);
            Controls.Add(window);
            PerformLayout();
        }

        internal void Remove(Window window)
        {
            _windows.Remove(window);
            if (window.Parent == this)
            {
                Controls.Remove(window);
            }
            window.Zone = null;
            PerformLayout();
        }

        internal bool HasShownWindows
        {
            get { return _windows.Exists(w => w.Content.IsShown && !w.Content.AutoHidden); }
        }

        protected override void OnVisibleChanged(EventArgs e)
        {
            base.OnVisibleChanged(e);
            if (Splitter != null)
            {
                Splitter.Visible = Visible;
            }
        }

        protected override void OnLayout(LayoutEventArgs levent)
        {
            List<Window> shown = _windows.FindAll(w => w.Parent == this && w.Content.IsShown && !w.Content.AutoHidden);
            decimal total = 0m;
            foreach (Window w in shown) total += w.ZoneArea;
            Rectangle area = DisplayRectangle;
            int length = Horizontal ? area.Width : area.Height;
            int pos = 0;
            foreach (Window w in _windows)
            {
                if (!shown.Contains(w))
                {
                    if (w.Parent == this) w.Visible = false;
                    continue;
                }
                int size = total <= 0m ? 0 : (int)(length * w.ZoneArea / total);
                if (w == shown[shown.Count - 1]) size = length - pos;
                w.Visible = size > 0;
                w.Bounds = Horizontal ? new Rectangle(area.X + pos, area.Y, size, area.Height) : new Rectangle(area.X, area.Y + pos, area.Width, size);
                pos += size;
            }
        }
    }
}
