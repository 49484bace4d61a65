/*
 * Maps a row type to its fixed screen position, held in EveryRowData.EveryRowLocation, with one
 * case for each of the six login row types.
 */
using System.Drawing;

namespace UFIDA.Retail.ControlPanel
{
    /// <summary>
    /// 登录项控件的位置
    /// </summary>
    class RowLocation
    {
        public static Point GetRowLocation(RowTypeState typeState)
        {
            switch (typeState)
            {
                case RowTypeState.Squad:
                    return EveryRowData.EveryRowLocation.Squad;
                case RowTypeState.Operator:
                    return EveryRowData.EveryRowLocation.Operator;
                case RowTypeState.Password:
                    return EveryRowData.EveryRowLocation.Password;
                case RowTypeState.Account:
                    return EveryRowData.EveryRowLocation.Account;
                case RowTypeState.Date:
                    return EveryRowData.EveryRowLocation.Date;
                case RowTypeState.Language:
                    return EveryRowData.EveryRowLocation.Language;
                // Any other RowTypeState value gives the origin (0, 0) instead of an error, so an
                // unmapped row is placed at the top-left corner.
                default:
                    return new Point(0, 0);
            }
        }
    }
}
