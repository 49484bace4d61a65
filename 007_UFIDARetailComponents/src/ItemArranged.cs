/*
 * Holds one control's grid placement (row, column, size and column span), all set together by the
 * constructor.
 */
using System.Windows.Forms;

namespace UFIDA.Retail.Components
{
    // 存储控件的排序的数据结构。
    // _irow,_icol 表示行和列的位置坐标。
    // _width, _height 占据的高度和宽度。
    // _control 控件。
    // _ColSpan 占据列的宽度。
    #region ItemArranged

    struct ItemArranged
    {
        public int _irow;
        public int _icol;

        public int _iwidth;
        public int _iheight;

        public int _icolspan;

        public Control _control;

        /// <summary>
        /// As a struct, each copy is independent, so editing a copy leaves a stored entry
        /// unchanged.
        /// </summary>
        public ItemArranged(Control oCtrl, int iRow, int iCol, int Width, int Height, int iColSpan)
        {
            _irow = iRow;
            _icol = iCol;
            _iwidth = Width;
            _iheight = Height;
            _control = oCtrl;
            _icolspan = iColSpan;
        }
    }

    #endregion
}
