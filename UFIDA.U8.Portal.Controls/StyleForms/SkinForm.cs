/*
 * Draws a window frame itself on a borderless form and handles the mouse for it. OnPaint fills the
 * caption band, then draws the title image, the text and the border. The caption buttons are child
 * controls that LayoutCaptionButtons stacks from the right after load, after each resize and after
 * each DropDownBox change. OnMouseDown asks HitTest which edges or caption the pointer is on and
 * records the screen point and bounds. OnMouseMove then sets the cursor or moves and resizes from
 * those values, until OnMouseUp ends the drag.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.U8.Portal.Common;
using UFIDA.U8.Portal.UControls;

namespace UFIDA.U8.Portal.Controls.StyleForms
{
    /// <summary>
    /// A borderless form that draws its own caption bar (title image, optional title text, caption
    /// buttons) and border; the caption moves the form, the border resizes it, and a double click
    /// on the caption maximizes or restores it. Child controls lie inside the Padding that leaves
    /// room for the caption and the border.
    /// </summary>
    public class SkinForm : Form
    {
        /// <summary>
        /// Also used for Padding, hit testing and the minimum height kept while resizing.
        /// </summary>
        private const int CaptionHeight = 24;
        private const int BorderWidth = 3;

        private readonly SkinCaptionButton _closeButton = new SkinCaptionButton(CaptionButtonKind.Close);
        private readonly SkinCaptionButton _maxButton = new SkinCaptionButton(CaptionButtonKind.Maximize);
        private readonly SkinCaptionButton _minButton = new SkinCaptionButton(CaptionButtonKind.Minimize);
        private readonly SkinCaptionButton _dropButton = new SkinCaptionButton(CaptionButtonKind.DropDown);
        private Image _titleImage;
        private bool _isShowText = true;
        private bool _dropDownBox;
        /// <summary>
        /// Drag state: the screen point and form bounds at mouse down, and the HitTest flags being
        /// dragged (0 when there is no drag).
        /// </summary>
        private Point _dragStart;
        private Rectangle _boundsAtDrag;
        private int _dragEdges;

        /// <summary>
        /// Bit flags; a corner combines two, e.g. EdgeLeft|EdgeTop = 5 for the top-left, while
        /// DragMove stands alone.
        /// </summary>
        private const int EdgeLeft = 1, EdgeRight = 2, EdgeTop = 4, EdgeBottom = 8, DragMove = 16;

        public SkinForm()
        {
            SetStyle(ControlStyles.ResizeRedraw | ControlStyles.OptimizedDoubleBuffer | ControlStyles.AllPaintingInWmPaint, true);
            FormBorderStyle = FormBorderStyle.None;
            // Keeps docked children out of the caption and the border band.
            Padding = new Padding(BorderWidth, CaptionHeight, BorderWidth, BorderWidth);
            _closeButton.Click += delegate { Close(); };
            _maxButton.Click += delegate { ToggleMaximize(); };
            _minButton.Click += delegate { WindowState = FormWindowState.Minimized; };
            _dropButton.Click += delegate { ShowSystemMenu(); };
            _dropButton.Visible = false;
            Controls.AddRange(new Control[] { _closeButton, _maxButton, _minButton, _dropButton });
        }

        /// <summary>Image drawn at the left of the caption bar.</summary>
        [DefaultValue(null)]
        public Image TitleImage
        {
            get { return _titleImage; }
            set { _titleImage = value; Invalidate(CaptionRect); }
        }

        /// <summary>Whether the form's Text is drawn in the caption bar after the title image.</summary>
        [DefaultValue(true)]
        public bool IsShowText
        {
            get { return _isShowText; }
            set { _isShowText = value; Invalidate(CaptionRect); }
        }

        /// <summary>Whether the caption bar has a drop-down button with the window commands.</summary>
        [DefaultValue(false)]
        public bool DropDownBox
        {
            get { return _dropDownBox; }
            // A hidden drop-down button takes no slot, so the other buttons shift.
            set { _dropDownBox = value; _dropButton.Visible = value; LayoutCaptionButtons(); }
        }

        private Rectangle CaptionRect
        {
            get { return new Rectangle(0, 0, ClientSize.Width, CaptionHeight); }
        }

        protected override void OnTextChanged(EventArgs e)
        {
            base.OnTextChanged(e);
            Invalidate(CaptionRect);
        }

        protected override void OnLoad(EventArgs e)
        {
            // A maximized form fills this working area; it is read once, from the screen the form
            // is on when it loads.
            MaximizedBounds = Screen.FromControl(this).WorkingArea;
            base.OnLoad(e);
            LayoutCaptionButtons();
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            // The same button shows Restore while the form is maximized.
            _maxButton.Kind = WindowState == FormWindowState.Maximized ? CaptionButtonKind.Restore : CaptionButtonKind.Maximize;
            LayoutCaptionButtons();
        }

        private void LayoutCaptionButtons()
        {
            // E.g. width 400 with 24-pixel buttons: x starts at 397, close goes to 373, maximize
            // to 349 and minimize to 325; a button 18 high sits at y 3.
            int x = ClientSize.Width - BorderWidth;
            foreach (SkinCaptionButton button in new[] { _closeButton, _maxButton, _minButton, _dropButton })
            {
                if (!button.Visible && button == _dropButton)
                {
                    continue;
                }
                x -= button.Width;
                button.Location = new Point(x, (CaptionHeight - button.Height) / 2);
                button.BringToFront();
            }
        }

        private void ToggleMaximize()
        {
            WindowState = WindowState == FormWindowState.Maximized ? FormWindowState.Normal : FormWindowState.Maximized;
        }

        private void ShowSystemMenu()
        {
            ContextMenuStrip menu = new ContextMenuStrip();
            menu.Items.Add(WindowState == FormWindowState.Maximized ? "Restore" : "Maximize", null, delegate { ToggleMaximize(); });
            menu.Items.Add("Minimize", null, delegate { WindowState = FormWindowState.Minimized; });
            menu.Items.Add(new ToolStripSeparator());
            menu.Items.Add("Close", null, delegate { Close(); });
            // Disposal is posted so it runs after the Closed event has finished.
            menu.Closed += delegate { BeginInvoke((MethodInvoker)menu.Dispose); };
            menu.Show(_dropButton, new Point(0, _dropButton.Height));
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Graphics g = e.Graphics;
            SkinColors.FillBand(g, CaptionRect, SkinColors.CaptionTop, SkinColors.CaptionBottom);
            int x = BorderWidth + 4;
            if (_titleImage != null)
            {
                // The image is scaled to at most 22 pixels high, keeping its ratio; e.g. 32×32
                // draws at 22×22 and the text starts 28 pixels further right.
                int h = Math.Min(_titleImage.Height, CaptionHeight - 2);
                int w = _titleImage.Height == 0 ? 0 : _titleImage.Width * h / _titleImage.Height;
                g.DrawImage(_titleImage, new Rectangle(x, (CaptionHeight - h) / 2, w, h));
                x += w + 6;
            }
            if (_isShowText && !string.IsNullOrEmpty(Text))
            {
                // The text stops 4 pixels before the minimize button and ends in an ellipsis.
                Rectangle textRect = new Rectangle(x, 0, Math.Max(0, _minButton.Left - x - 4), CaptionHeight);
                TextRenderer.DrawText(g, Text, Font, textRect, SkinColors.CaptionText, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis | TextFormatFlags.SingleLine);
            }
            using (Pen border = new Pen(SkinColors.Border, BorderWidth))
            {
                Rectangle r = ClientRectangle;
                // A 3-pixel pen is centred on the path, so offsetting by 1 and shrinking by 3
                // keeps the stroke in the outer 3-pixel band, the same band HitTest treats as
                // border.
                g.DrawRectangle(border, r.X + 1, r.Y + 1, r.Width - BorderWidth, r.Height - BorderWidth);
            }
        }

        private int HitTest(Point pt)
        {
            // Maximized and minimized forms have no resize edges; the caption still reports
            // DragMove, which OnMouseDown then drops.
            if (WindowState != FormWindowState.Normal)
            {
                return pt.Y < CaptionHeight ? DragMove : 0;
            }
            int edges = 0;
            if (pt.X < BorderWidth) edges |= EdgeLeft;
            if (pt.X >= ClientSize.Width - BorderWidth) edges |= EdgeRight;
            if (pt.Y < BorderWidth) edges |= EdgeTop;
            if (pt.Y >= ClientSize.Height - BorderWidth) edges |= EdgeBottom;
            // Edges win over the caption, e.g. at (398, 1) on a 400-wide form the result is
            // EdgeRight|EdgeTop = 6, a top-right resize.
            if (edges == 0 && pt.Y < CaptionHeight) edges = DragMove;
            return edges;
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            if (e.Button != MouseButtons.Left)
            {
                return;
            }
            _dragEdges = HitTest(e.Location);
            if (_dragEdges == DragMove && WindowState != FormWindowState.Normal)
            {
                _dragEdges = 0;
            }
            // Screen coordinates are used, since client coordinates shift while the form itself
            // moves.
            _dragStart = Control.MousePosition;
            _boundsAtDrag = Bounds;
            // Capture keeps mouse messages coming when the pointer leaves the form during a drag.
            Capture = _dragEdges != 0;
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (_dragEdges == 0)
            {
                int hit = HitTest(e.Location);
                // Corners get diagonal cursors: top-left and bottom-right get NWSE, the other two
                // NESW.
                Cursor = (hit & (EdgeLeft | EdgeRight)) != 0 && (hit & (EdgeTop | EdgeBottom)) != 0
                    ? ((hit == (EdgeLeft | EdgeTop) || hit == (EdgeRight | EdgeBottom)) ? Cursors.SizeNWSE : Cursors.SizeNESW)
                    : (hit & (EdgeLeft | EdgeRight)) != 0 ? Cursors.SizeWE
                    : (hit & (EdgeTop | EdgeBottom)) != 0 ? Cursors.SizeNS : Cursors.Default;
                return;
            }
            Point now = Control.MousePosition;
            int dx = now.X - _dragStart.X, dy = now.Y - _dragStart.Y;
            // Every move is applied to the bounds at mouse down, not the current bounds, so
            // successive moves do not add up.
            Rectangle r = _boundsAtDrag;
            if (_dragEdges == DragMove)
            {
                Location = new Point(r.X + dx, r.Y + dy);
                return;
            }
            // At least 160 wide and 30 high (caption plus two borders), or MinimumSize if it is
            // larger.
            Size min = new Size(Math.Max(MinimumSize.Width, 160), Math.Max(MinimumSize.Height, CaptionHeight + 2 * BorderWidth));
            // Left and top drags keep the opposite edge fixed; e.g. X 100, width 400 and dx 300
            // give width 160 and X 340 rather than crossing the right edge.
            if ((_dragEdges & EdgeLeft) != 0) { int w = Math.Max(min.Width, r.Width - dx); r.X = r.Right - w; r.Width = w; }
            if ((_dragEdges & EdgeRight) != 0) r.Width = Math.Max(min.Width, r.Width + dx);
            if ((_dragEdges & EdgeTop) != 0) { int h = Math.Max(min.Height, r.Height - dy); r.Y = r.Bottom - h; r.Height = h; }
            if ((_dragEdges & EdgeBottom) != 0) r.Height = Math.Max(min.Height, r.Height + dy);
            Bounds = r;
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            _dragEdges = 0;
            Capture = false;
        }

        protected override void OnMouseDoubleClick(MouseEventArgs e)
        {
            base.OnMouseDoubleClick(e);
            // Any left double click in the top 24 pixels toggles, the top border strip included.
            if (e.Button == MouseButtons.Left && e.Y < CaptionHeight)
            {
                ToggleMaximize();
            }
        }
    }
}
