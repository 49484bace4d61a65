namespace UFIDA.Retail.ControlPanel
{
    using System;
    using System.Diagnostics;
    using System.IO;
    using System.Windows.Forms;
    using UFIDA.Retail.Common;
    using UFIDA.Retail.Utility;

    /// <summary>
    /// Applies the security patch to this installation with the patch program
    /// (UFIDA.Retail.HotFix.exe beside this program). While it runs, User\HotFixSetup.log holds
    /// START; when it has ended the log holds END, so a start after an interrupted patch finds
    /// START and asks what to do (Program.CheckHostFix).
    /// </summary>
    public static class HotFixHelper
    {
        public const string HotFixProgramName = "UFIDA.Retail.HotFix.exe";

        public static string SetupLogPath
        {
            get { return Path.Combine(Path.Combine(AppConfig.Instance.RootDirectory, ApplicationConstraints.UserDataDirectory), "HotFixSetup.log"); }
        }

        public static void RunHotFix()
        {
            string program = Path.Combine(Application.StartupPath, HotFixProgramName);
            if (!File.Exists(program))
            {
                Logger.WriteLine("RunHotFix: " + program + " not found");
                return;
            }
            Directory.CreateDirectory(Path.GetDirectoryName(SetupLogPath));
            File.WriteAllText(SetupLogPath, "START");
            try
            {
                ProcessStartInfo startInfo = new ProcessStartInfo(program);
                startInfo.WorkingDirectory = Application.StartupPath;
                startInfo.UseShellExecute = false;
                using (Process process = Process.Start(startInfo))
                {
                    process.WaitForExit();
                }
                File.WriteAllText(SetupLogPath, "END");
            }
            catch (Exception ex)
            {
                // The log keeps START: the next start asks again.
                Logger.WriteLine("RunHotFix: " + ex.Message);
            }
        }
    }
}
