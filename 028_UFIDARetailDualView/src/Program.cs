/*
 * Starts the application with visual styles on and GDI+ text rendering as the default, then runs a
 * FormDualView as the main window until that window closes.
 */
using System;
using System.Windows.Forms;

namespace UFIDA.Retail.DualView
{
    static class Program
    {
        /// <summary>
        /// 应用程序的主入口点。
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            FormDualView f = new FormDualView();
            Application.Run(f);
        }
    }
}
