/*
 * Draws one caption-bar button as a flat control that never takes focus: a highlight while the
 * mouse is over it or pressing it, then a line glyph chosen by its kind and centred in the
 * control. Mouse enter, leave, down and up each set one of two flags and repaint. Leaving clears
 * both flags, so dragging off the button also drops the pressed look.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.U8.Portal.Common;

namespace UFIDA.U8.Portal.UControls
{
    /// <summary>What a caption button draws.</summary>
    public enum CaptionButtonKind
    {
        Minimize,
        Maximize,
        Restore,
        Close,
        DropDown
    }

    /// <summary>A flat button of a skinned form's caption bar.</summary>
    public class SkinCaptionButton : Control
    {
        private CaptionButtonKind _kind;
        private bool _hot;
        private bool _pressed;

        public SkinCaptionButton(CaptionButtonKind kind)
        {
            _kind = kind;
            // SupportsTransparentBackColor has to be on before BackColor is set to Transparent,
            // which WinForms otherwise rejects with an exception. Turning Selectable off keeps
            // focus away from the button when it is clicked.
            SetStyle(ControlStyles.SupportsTransparentBackColor | ControlStyles.OptimizedDoubleBuffer | ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint, true);
            SetStyle(ControlStyles.Selectable, false);
            BackColor = Color.Transparent;
            Size = new Size(26, 20);
            Cursor = Cursors.Hand;
        }

        public CaptionButtonKind Kind
        {
            get { return _kind; }
            set { _kind = value; Invalidate(); }
        }

        protected override void OnMouseEnter(EventArgs e) { _hot = true; Invalidate(); base.OnMouseEnter(e); }
        protected override void OnMouseLeave(EventArgs e) { _hot = false; _pressed = false; Invalidate(); base.OnMouseLeave(e); }
        protected override void OnMouseDown(MouseEventArgs e) { _pressed = true; Invalidate(); base.OnMouseDown(e); }
        protected override void OnMouseUp(MouseEventArgs e) { _pressed = false; Invalidate(); base.OnMouseUp(e); }

        protected override void OnPaint(PaintEventArgs e)
        {
            Graphics g = e.Graphics;
            if (_hot || _pressed)
            {
                // Close always uses a fixed semi-transparent red, whether hot or pressed. The
                // other kinds use the pressed colour in place of the hot one while the button is
                // held down.
                Color back = _kind == CaptionButtonKind.Close ? Color.FromArgb(200, 215, 50, 40) : (_pressed ? SkinColors.ItemPressed : SkinColors.ItemHot);
                using (Brush b = new SolidBrush(back))
                {
                    g.FillRectangle(b, ClientRectangle);
                }
            }
            // Glyphs are placed around the centre. At the default 26 by 20 size the centre is
            // 13,10, so Minimize becomes a line at y 14 running from x 8 to x 18.
            int cx = Width / 2, cy = Height / 2;
            using (Pen p = new Pen(SkinColors.CaptionText, 1.5f))
            {
                switch (_kind)
                {
                    case CaptionButtonKind.Minimize:
                        g.DrawLine(p, cx - 5, cy + 4, cx + 5, cy + 4);
                        break;
                    case CaptionButtonKind.Maximize:
                        g.DrawRectangle(p, cx - 5, cy - 4, 10, 8);
                        break;
                    case CaptionButtonKind.Restore:
                        g.DrawRectangle(p, cx - 5, cy - 2, 8, 6);
                        // The polyline outlines a second window behind the first. At default size
                        // it runs from 11,8 up to 11,5, across to 19,5, down to 19,11 and back to
                        // 16,11, the right edge of the front box.
                        g.DrawLines(p, new[] { new Point(cx - 2, cy - 2), new Point(cx - 2, cy - 5), new Point(cx + 6, cy - 5), new Point(cx + 6, cy + 1), new Point(cx + 3, cy + 1) });
                        break;
                    case CaptionButtonKind.Close:
                        g.DrawLine(p, cx - 4, cy - 4, cx + 4, cy + 4);
                        g.DrawLine(p, cx + 4, cy - 4, cx - 4, cy + 4);
                        break;
                    default:
                        // DropDown, and any other kind value, is drawn as a chevron from 9,8 down
                        // to 13,12 and back up to 17,8 at default size.
                        g.DrawLines(p, new[] { new Point(cx - 4, cy - 2), new Point(cx, cy + 2), new Point(cx + 4, cy - 2) });
                        break;
                }
            }
        }
    }
}
