/*
 * Entry point of the keyboard process. It applies the UI culture set in the control panel's config
 * file, then builds the keyboard form. It sets up the form from optional command-line arguments
 * and runs it as the main window. Four arguments give left, top, the title flag and a mode number,
 * in the form KeyboardControl produces them; a fifth argument selects a docking position. With any
 * other number of arguments, the form keeps its own defaults.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Configuration;
using System.Threading;
using System.IO;
using System.Globalization;

namespace UFIDA.Retail.TouchKeys
{
    /// <summary>
    /// 应用程序的主入口点。
    /// </summary>
    static class Program
    {
        /// <summary>
        /// 应用程序的主入口点。
        /// </summary>
        [STAThread]
        static void Main(string[] paras)
        {
            // 异常处理策略
            AppDomain.CurrentDomain.UnhandledException += CurrentDomain_UnhandledException;

            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            // The settings come from UFIDA.Retail.ControlPanel.exe.Config in the startup
            // directory, not from this executable's own config file.
            string configPath = Path.Combine(Application.StartupPath, "UFIDA.Retail.ControlPanel.exe.Config");

            ExeConfigurationFileMap fileMap = new ExeConfigurationFileMap();
            fileMap.ExeConfigFilename = configPath;
            Configuration config = ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None);

            KeyValueConfigurationElement appSetting = config.AppSettings.Settings["UICultureName"];
            // Without a UICultureName entry, the thread keeps its default UI culture. When the
            // entry exists, the culture is set before the form is constructed.
            if (appSetting != null)
            {
                Thread.CurrentThread.CurrentUICulture = new CultureInfo(appSetting.Value);
            }

            try
            {
                UFormKeyboard keyboard = new UFormKeyboard();

                // Mode numbers map 1 to Chinese and 2 to Numeric; any other number means English.
                // A non-numeric argument makes int.Parse throw, and the catch block below shows
                // the error in a message box.
                if (paras.Length == 4)
                {
                    int left = int.Parse(paras[0]);
                    int top = int.Parse(paras[1]);
                    bool showTitle =paras[2].ToLower()=="true"?true:false;
                    int mode =int.Parse( paras[3]);

                    InputMode modeEnum = InputMode.English;
                    if (mode == 1) modeEnum = InputMode.Chinese;
                    if (mode == 2) modeEnum = InputMode.Numeric;

                    keyboard.Location = new Point(left, top);
                    keyboard.ShowTitle = showTitle;
                    keyboard.InputMode = modeEnum;
                }
                else if (paras.Length == 5)
                {
                    int left = int.Parse(paras[0]);
                    int top = int.Parse(paras[1]);
                    bool showTitle = paras[2].ToLower() == "true" ? true : false;
                    int mode = int.Parse(paras[3]);

                    InputMode modeEnum = InputMode.English;
                    if (mode == 1) modeEnum = InputMode.Chinese;
                    if (mode == 2) modeEnum = InputMode.Numeric;

                   
                    keyboard.ShowTitle = showTitle;
                    keyboard.InputMode = modeEnum;
                    // For Bottom, the coordinates become the minimised location. Any other
                    // position value places the form at (left, top) with FormPosition set to
                    // Center.
                    KeyBoardPosition position = (KeyBoardPosition)int.Parse(paras[4]);
                    if (position == KeyBoardPosition.Bottom)
                    {
                        keyboard.MinLocation = new Point(left, top);
                        keyboard.FormPosition = KeyBoardPosition.Bottom;
                    }
                    else
                    {
                        keyboard.Location = new Point(left, top);
                        keyboard.FormPosition = KeyBoardPosition.Center;
                    }
                }

                // Blocks on the form's message loop until the keyboard form closes.
                Application.Run(keyboard);

            }
            catch (Exception ex)
            {
                // Shows errors from argument parsing, from building the form, and from the message
                // loop itself, then leaves Main.
                MessageBox.Show(ex.Message);
                Application.Exit();
                return;
            }
        }

        /// <summary>
        /// 异常处理
        /// </summary>
        static void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            // Only ends the message loops; the exception itself is not reported.
            Application.Exit();
        }
    }
}
