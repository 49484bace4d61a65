// Stand-in for Crownwood DotNetMagic (Crownwood.DotNetMagic.Forms): the strip of tabs at a form's
// side for auto-hidden contents; pointing at a tab slides the content out over the form until the
// mouse and focus leave it. Written for the program's callers; not the vendor's code.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Crownwood.DotNetMagic.Docking;
using DockWindow = Crownwood.DotNetMagic.Docking.Window;

namespace Crownwood.DotNetMagic.Forms
{
    internal sealed class AutoHideStrip : Control
    {
        private const int Thickness = 24;
        private readonly DockingManager _manager;
        private readonly State _state;
        private readonly List<Content> _contents = new List<Content>();
        private readonly Timer _timer = new Timer();
        private Content _shown;
        private int _outsideTicks;

        public AutoHideStrip(DockingManager manager, State state)
        {
            _manager = manager;
            _state = state;
            SetStyle(ControlStyles.ResizeRedraw | ControlStyles.OptimizedDoubleBuffer, true);
            switch (state)
            {
                case State.DockTop: Dock = DockStyle.Top; Height = Thickness; break;
                case State.DockBottom: Dock = DockStyle.Bottom; Height = Thickness; break;
                case State.DockRight: Dock = DockStyle.Right; Width = Thickness; break;
                default: Dock = DockStyle.Left; Width = Thickness; break;
            }
            _timer.Interval = 300;
            _timer.Tick += Timer_Tick;
        }

        public int Count { get { return _contents.Count; } }

        private bool Vertical { get { return Dock == DockStyle.Left || Dock == DockStyle.Right; } }

        public void AddContent(Content content)
        {
            if (!_contents.Contains(content))
            {
                _contents.Add(content);
                DockWindow window = content.ParentWindowContent;
                if (window.Parent != null)
                {
                    window.Parent.Controls.Remove(window);
                }
                Invalidate();
            }
        }

        public void RemoveContent(Content content)
        {
            if (_contents.Remove(content))
            {
                if (_shown == content)
                {
                    SlideIn();
                }
                Invalidate();
            }
        }

        private Rectangle TabRect(Graphics g, int index)
        {
            int pos = 4;
            for (int i = 0; i <= index; i++)
            {
                int len = (int)g.MeasureString(_contents[i].Title, _manager.CaptionFont).Width + 16;
                if (i == index)
                {
                    return Vertical ? new Rectangle(2, pos, Width - 4, len) : new Rectangle(pos, 2, len, Height - 4);
                }
                pos += len + 4;
            }
            return Rectangle.Empty;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            e.Graphics.Clear(_manager.BackColor);
            for (int i = 0; i < _contents.Count; i++)
            {
                Rectangle r = TabRect(e.Graphics, i);
                using (Pen p = new Pen(Color.FromArgb(101, 147, 207)))
                {
                    e.Graphics.DrawRectangle(p, r);
                }
                using (Brush b = new SolidBrush(_manager.InactiveTextColor))
                using (StringFormat f = new StringFormat())
                {
                    f.Alignment = StringAlignment.Center;
                    f.LineAlignment = StringAlignment.Center;
                    if (Vertical)
                    {
                        // Side tabs read top to bottom: the text is drawn turned a quarter right.
                        e.Graphics.TranslateTransform(r.Right, r.Top);
                        e.Graphics.RotateTransform(90f);
                        e.Graphics.DrawString(_contents[i].Title, _manager.CaptionFont, b, new RectangleF(0, 0, r.Height, r.Width), f);
                        e.Graphics.ResetTransform();
                    }
                    else
                    {
                        e.Graphics.DrawString(_contents[i].Title, _manager.CaptionFont, b, r, f);
                    }
                }
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            ShowTabAt(e.Location);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            ShowTabAt(e.Location);
        }

        private void ShowTabAt(Point pt)
        {
            using (Graphics g = CreateGraphics())
            {
                for (int i = 0; i < _contents.Count; i++)
                {
                    if (TabRect(g, i).Contains(pt))
                    {
                        SlideOut(_contents[i]);
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// The window appears next to the strip at once in this stub, whereas DotNetMagic animates
        /// the slide out and back.
        /// </summary>
        private void SlideOut(Content content)
        {
            if (_shown == content)
            {
                return;
            }
            SlideIn();
            Control host = Parent;
            DockWindow window = content.ParentWindowContent;
            if (host == null || window == null)
            {
                return;
            }
            _shown = content;
            Rectangle area = Bounds;
            Size size = content.DisplaySize;
            switch (_state)
            {
                case State.DockTop: window.Bounds = new Rectangle(area.Left, area.Bottom, area.Width, size.Height); break;
                case State.DockBottom: window.Bounds = new Rectangle(area.Left, area.Top - size.Height, area.Width, size.Height); break;
                case State.DockRight: window.Bounds = new Rectangle(area.Left - size.Width, area.Top, size.Width, area.Height); break;
                default: window.Bounds = new Rectangle(area.Right, area.Top, size.Width, area.Height); break;
            }
            window.Dock = DockStyle.None;
            host.Controls.Add(window);
            window.Visible = true;
            window.BringToFront();
            _outsideTicks = 0;
            _timer.Start();
        }

        private void SlideIn()
        {
            _timer.Stop();
            if (_shown == null)
            {
                return;
            }
            DockWindow window = _shown.ParentWindowContent;
            _shown = null;
            if (window != null && window.Parent != null && window.Parent == Parent)
            {
                window.Parent.Controls.Remove(window);
            }
        }

        private void Timer_Tick(object sender, EventArgs e)
        {
            DockWindow window = _shown == null ? null : _shown.ParentWindowContent;
            if (window == null || window.Parent == null)
            {
                SlideIn();
                return;
            }
            Point mouse = Control.MousePosition;
            bool inside = window.RectangleToScreen(window.ClientRectangle).Contains(mouse) || RectangleToScreen(ClientRectangle).Contains(mouse);
            _outsideTicks = inside || window.ContainsFocus ? 0 : _outsideTicks + 1;
            if (_outsideTicks >= 3)
            {
                SlideIn();
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                _timer.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
