// Stand-in for SourceGrid2 (SourceGrid2.VisualModels): how cells look (alignment, wrapping,
// colours). Written for the program's callers; not the vendor's code.
using System.Drawing;

namespace SourceGrid2.VisualModels
{
    public interface IVisualModel
    {
        ContentAlignment TextAlignment { get; }
        bool WordWrap { get; }
        Color BackColor { get; }
        Color ForeColor { get; }
        Font Font { get; }
        bool IsHeader { get; }
    }

    /// <summary>The look of an ordinary cell.</summary>
    public class Common : IVisualModel
    {
        public Common() : this(false)
        {
        }

        /// <summary>readOnly is kept for the caller; the look does not depend on it.</summary>
        public Common(bool readOnly)
        {
            IsReadOnly = readOnly;
            TextAlignment = ContentAlignment.MiddleLeft;
            BackColor = SystemColors.Window;
            ForeColor = SystemColors.WindowText;
        }

        public bool IsReadOnly { get; private set; }
        public ContentAlignment TextAlignment { get; set; }
        public bool WordWrap { get; set; }
        public Color BackColor { get; set; }
        public Color ForeColor { get; set; }
        public Font Font { get; set; }
        public virtual bool IsHeader { get { return false; } }

        internal static readonly Common Default = new Common(true);
    }

    /// <summary>The look of a header cell.</summary>
    public class Header : Common
    {
        public Header() : this(true)
        {
        }

        public Header(bool readOnly) : base(readOnly)
        {
            BackColor = SystemColors.Control;
            ForeColor = SystemColors.ControlText;
            TextAlignment = ContentAlignment.MiddleCenter;
        }

        public override bool IsHeader { get { return true; } }

        internal static readonly Header DefaultHeader = new Header(true);
    }
}
