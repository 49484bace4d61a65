/*
 * Paints a tool strip in skin colours through a private renderer tied to one owning strip, and
 * keeps one padding on all of its items. Before using the skin, the renderer checks that the strip
 * being drawn is its owner; any other strip it draws gets the professional defaults, except for
 * button backgrounds. IsMenuToolStrip picks the band colours and the tint of the item highlight,
 * TransBackground turns the band off, and setting either one repaints the strip.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.U8.Portal.Common;

namespace UFIDA.U8.Portal.Controls.StyleToolStrips
{
    /// <summary>
    /// A tool strip in the skin's colours: the light tool-bar band, or the dark band of the main
    /// form's menu (white text) when IsMenuToolStrip is false; TransBackground leaves the band
    /// unpainted so the parent shows through.
    /// </summary>
    public class StandardToolStrip : ToolStrip
    {
        private bool _isMenuToolStrip;
        private bool _transBackground;
        private Padding _itemPadding = new Padding(2);

        public StandardToolStrip()
        {
            // The renderer keeps this strip so it can read IsMenuToolStrip and TransBackground at
            // paint time and tell its owner apart from other strips.
            Renderer = new StandardToolStripRenderer(this);
        }

        /// <summary>True for the light tool-bar look, false for the dark menu band.</summary>
        [DefaultValue(false)]
        public bool IsMenuToolStrip
        {
            get { return _isMenuToolStrip; }
            set { _isMenuToolStrip = value; Invalidate(); }
        }

        /// <summary>Inner padding given to every item of the strip.</summary>
        public Padding ItemPadding
        {
            get { return _itemPadding; }
            set
            {
                _itemPadding = value;
                // Items already on the strip take the new padding here, and items added later get
                // it in OnItemAdded, so every item carries the current value.
                foreach (ToolStripItem item in Items)
                {
                    item.Padding = value;
                }
            }
        }

        protected override void OnItemAdded(ToolStripItemEventArgs e)
        {
            base.OnItemAdded(e);
            e.Item.Padding = _itemPadding;
        }

        [DefaultValue(false)]
        public bool TransBackground
        {
            get { return _transBackground; }
            set { _transBackground = value; Invalidate(); }
        }

        private sealed class StandardToolStripRenderer : ToolStripProfessionalRenderer
        {
            private readonly StandardToolStrip _owner;

            public StandardToolStripRenderer(StandardToolStrip owner)
            {
                _owner = owner;
                RoundedEdges = false;
            }

            protected override void OnRenderToolStripBackground(ToolStripRenderEventArgs e)
            {
                // Drop-downs or other strips drawn with this renderer keep the professional look.
                if (e.ToolStrip != _owner)
                {
                    base.OnRenderToolStripBackground(e);
                    return;
                }
                // No band is painted, so whatever lies behind the strip shows through.
                if (_owner.TransBackground)
                {
                    return;
                }
                if (_owner.IsMenuToolStrip)
                {
                    // True fills the band from ToolTop to ToolBottom, and false fills it from
                    // CaptionBottom to StatusBottom.
                    SkinColors.FillBand(e.Graphics, e.AffectedBounds, SkinColors.ToolTop, SkinColors.ToolBottom);
                }
                else
                {
                    SkinColors.FillBand(e.Graphics, e.AffectedBounds, SkinColors.CaptionBottom, SkinColors.StatusBottom);
                }
            }

            protected override void OnRenderToolStripBorder(ToolStripRenderEventArgs e)
            {
                // The owner itself is drawn with no border.
                if (e.ToolStrip != _owner)
                {
                    base.OnRenderToolStripBorder(e);
                }
            }

            protected override void OnRenderButtonBackground(ToolStripItemRenderEventArgs e)
            {
                // Unlike menu items, buttons get the skinned highlight on whatever strip they sit
                // on, because there is no owner check here.
                PaintItemBack(e);
            }

            protected override void OnRenderMenuItemBackground(ToolStripItemRenderEventArgs e)
            {
                if (e.ToolStrip != _owner)
                {
                    base.OnRenderMenuItemBackground(e);
                    return;
                }
                PaintItemBack(e);
            }

            private void PaintItemBack(ToolStripItemRenderEventArgs e)
            {
                // Idle items stay unpainted so the band shows through them. A pressed item takes
                // the pressed colour even when it is also selected.
                if (!e.Item.Selected && !e.Item.Pressed)
                {
                    return;
                }
                Color back = e.Item.Pressed ? SkinColors.ItemPressed : SkinColors.ItemHot;
                if (_owner.IsMenuToolStrip)
                {
                    // Keeps the alpha of the hover or press colour but takes the RGB of
                    // CaptionTop, so on this band the two states differ only in opacity.
                    back = Color.FromArgb(back.A, SkinColors.CaptionTop);
                }
                using (Brush b = new SolidBrush(back))
                {
                    // Item graphics use item coordinates, so the fill starts at 0,0 and covers the
                    // whole item.
                    e.Graphics.FillRectangle(b, new Rectangle(Point.Empty, e.Item.Size));
                }
            }
        }
    }
}
