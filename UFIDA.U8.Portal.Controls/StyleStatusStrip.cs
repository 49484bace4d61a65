using System.Windows.Forms;
using UFIDA.U8.Portal.Common;

namespace UFIDA.U8.Portal.Controls
{
    /// <summary>A status strip drawn as the skin's dark band, for white status labels.</summary>
    public class StyleStatusStrip : StatusStrip
    {
        public StyleStatusStrip()
        {
            Renderer = new StyleStatusStripRenderer();
        }

        private sealed class StyleStatusStripRenderer : ToolStripProfessionalRenderer
        {
            public StyleStatusStripRenderer()
            {
                RoundedEdges = false;
            }

            protected override void OnRenderToolStripBackground(ToolStripRenderEventArgs e)
            {
                if (e.ToolStrip is StatusStrip)
                {
                    SkinColors.FillBand(e.Graphics, e.AffectedBounds, SkinColors.StatusTop, SkinColors.StatusBottom);
                }
                else
                {
                    base.OnRenderToolStripBackground(e);
                }
            }

            protected override void OnRenderToolStripBorder(ToolStripRenderEventArgs e)
            {
                if (!(e.ToolStrip is StatusStrip))
                {
                    base.OnRenderToolStripBorder(e);
                }
            }
        }
    }

    /// <summary>A status label of the StyleStatusStrip, drawn by the strip's renderer on its dark band.</summary>
    public class StyleToolStripStatusLabel : ToolStripStatusLabel
    {
    }
}
