// Stand-in for Infragistics (Infragistics.Win): cell appearance, horizontal alignment and the
// text editor base class. Written for the program's callers; not the vendor's code.
using System;
using System.Drawing;
using System.Globalization;

namespace Infragistics.Win
{
    public enum HAlign
    {
        Default,
        Left,
        Center,
        Right
    }

    /// <summary>Colours and alignment of cells; a change is applied to the owning column at once.</summary>
    public class Appearance
    {
        private HAlign _textHAlign;
        private Color _backColor = Color.Empty;
        private Color _foreColor = Color.Empty;

        internal event EventHandler Changed;

        public HAlign TextHAlign { get { return _textHAlign; } set { _textHAlign = value; OnChanged(); } }
        public Color BackColor { get { return _backColor; } set { _backColor = value; OnChanged(); } }
        public Color ForeColor { get { return _foreColor; } set { _foreColor = value; OnChanged(); } }

        private void OnChanged()
        {
            if (Changed != null)
            {
                Changed(this, EventArgs.Empty);
            }
        }
    }

    /// <summary>Editor that shows a value as text; the grid formats cells of a column through it when one is set.</summary>
    public class EditorWithText
    {
        public EditorWithText()
        {
        }

        /// <summary>The text shown for a value, using the column's format string when the value can take one.</summary>
        public virtual string GetDisplayText(object value, string format)
        {
            if (value == null || value == DBNull.Value)
            {
                return string.Empty;
            }
            IFormattable formattable = value as IFormattable;
            if (formattable != null && !string.IsNullOrEmpty(format))
            {
                return formattable.ToString(format, CultureInfo.CurrentCulture);
            }
            return value.ToString();
        }
    }
}
