// ReSharper disable once CheckNamespace
namespace UFIDA.Retail.ControlPanel
{
    using System.Drawing;

    /// <summary>
    /// Maps a row type to its icon bitmap from EveryRowImage.RowLogo, in a plain form and a
    /// highlighted form.
    /// </summary>
    internal class RowLogoImage
    {
        /// <summary>
        /// None or any unlisted value returns null, so callers must handle a row with no icon.
        /// </summary>
        public static Bitmap GetRowLogoImage(RowTypeState typeState)
        {
            switch (typeState)
            {
                case RowTypeState.Squad:
                    return EveryRowImage.RowLogo.Squad;
                case RowTypeState.Operator:
                    return EveryRowImage.RowLogo.Operator;
                case RowTypeState.Password:
                    return EveryRowImage.RowLogo.Password;
                case RowTypeState.Account:
                    return EveryRowImage.RowLogo.Account;
                case RowTypeState.Date:
                    return EveryRowImage.RowLogo.Date;
                case RowTypeState.Language:
                    return EveryRowImage.RowLogo.Language;
                default:
                    return null;
            }
        }

        /// <summary>
        /// Only Squad, Operator and Password have separate highlighted icons. Account, Date and
        /// Language return the same bitmaps as GetRowLogoImage, and None returns null.
        /// </summary>
        public static Bitmap GetRowHightLogoImage(RowTypeState typeState)
        {
            switch (typeState)
            {
                case RowTypeState.Squad:
                    return EveryRowImage.RowLogo.Squad_Hight;
                case RowTypeState.Operator:
                    return EveryRowImage.RowLogo.Operator_Hight;
                case RowTypeState.Password:
                    return EveryRowImage.RowLogo.Password_Hight;
                case RowTypeState.Account:
                    return EveryRowImage.RowLogo.Account;
                case RowTypeState.Date:
                    return EveryRowImage.RowLogo.Date;
                case RowTypeState.Language:
                    return EveryRowImage.RowLogo.Language;
                default:
                    return null;
            }
        }
    }
}
