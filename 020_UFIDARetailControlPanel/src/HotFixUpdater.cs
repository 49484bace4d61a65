namespace UFIDA.Retail.ControlPanel
{
    using System;
    using System.IO;
    using System.Windows.Forms;
    using UFIDA.Retail.Common;

    /// <summary>
    /// Keeps this terminal at the patch level of its installation: a patch package (the patch
    /// program's Config\UpdateConfig.xml beside this program) newer than any of the terminal's
    /// patch stamps (program files, database, templates) is applied through HotFixHelper. A
    /// package that cannot be read throws, and the caller reports it.
    /// </summary>
    public class HotFixUpdater
    {
        public string PackagePath
        {
            get { return Path.Combine(Path.Combine(Application.StartupPath, "Config"), "UpdateConfig.xml"); }
        }

        public void Update()
        {
            if (!File.Exists(PackagePath))
            {
                return;
            }
            DateTime packageTime = File.GetLastWriteTime(PackagePath);
            if (packageTime > GetStamp("FileDateTime") || packageTime > GetStamp("DataBaseDateTime") || packageTime > GetStamp("TemplateDateTime"))
            {
                HotFixHelper.RunHotFix();
            }
        }

        /// <summary>A stamp that was never set counts as older than any patch.</summary>
        private static DateTime GetStamp(string name)
        {
            return SysPara.GetDateTime(name, DateTime.MinValue);
        }
    }
}
