/*
 * Maps a row's dock style to its fixed size taken from EveryRowData.
 */
using System.Drawing;

namespace UFIDA.Retail.ControlPanel {
    internal class RowSize {
        public static Size GetRowSize(RowDockStopStyle dockStopStyle) {
            switch (dockStopStyle) {
                case RowDockStopStyle.Top:
                    return EveryRowData.EveryRowSize.TopRow;
                case RowDockStopStyle.Middle:
                    return EveryRowData.EveryRowSize.MiddleRow;
                case RowDockStopStyle.Bottom:
                    return EveryRowData.EveryRowSize.BottomRow;
            }
            // Any value other than Top, Middle or Bottom falls back to the middle row size.
            return EveryRowData.EveryRowSize.MiddleRow;
        }
    }
}
