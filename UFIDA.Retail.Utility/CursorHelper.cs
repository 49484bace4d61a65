/*
 * Switches the current cursor between the wait cursor and the default cursor.
 */
using System.Windows.Forms;

namespace UFIDA.Retail.Utility
{
    /// <summary>
    /// 长操作期间显示等待光标
    /// </summary>
    public class CursorHelper
    {
        public static void SetCursorWaiting()
        {
            Cursor.Current = Cursors.WaitCursor;
        }

        public static void RestoreCursor()
        {
            // This always sets the default cursor rather than whatever showed before
            // SetCursorWaiting, so with nested pairs the wait cursor ends at the first restore.
            Cursor.Current = Cursors.Default;
        }
    }
}
