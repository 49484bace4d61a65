/*
 * Copies report layouts between the install directory and the settings directory. Export copies
 * the current operator's receipt folder and the charts folder out, and Import copies them back.
 * Restore removes receipt subfolders that are not named after a supported culture. In Export and
 * Import, a missing receipt source returns before the charts step, so charts are skipped as well.
 */
using System.Text;
using System.IO;
using System.Windows.Forms;

using UFIDA.Retail.Utility;
using UFIDA.Retail;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Management
{
    public class ReportSettingManager : SettingManager
    {
        public ReportSettingManager()
        {
            this.Caption = UFIDA_Retail_Management.RES_STR_INFO_0090;
        }

        public override void Export()
        {
            // The source folder is chosen by the operator name from SysPara, but the copy is
            // stored under the system user's name, which is the folder Import later reads.
            string sourceDirName = string.Format("{0}\\{1}\\{2}", AppConfig.Instance.InstallDir, ApplicationConstraints.ReceiptDirectoryPath, SysPara.GetString("OperatorName"));
            if (!Directory.Exists(sourceDirName))
            {
                return;
            }

            string destDirName = string.Format("{0}\\{1}\\{2}", SettingDirectoy, ApplicationConstraints.ReceiptDirectoryName, ApplicationConstraints.SystemUserName);
            DirectoryHelper.Copy(sourceDirName, destDirName, true);

            sourceDirName = string.Format("{0}\\{1}", AppConfig.Instance.InstallDir, ApplicationConstraints.ChartsDirectoryPath);
            // This check only decides whether charts are copied, because the receipt copy has
            // already finished.
            if (!Directory.Exists(sourceDirName))
            {
                return;
            }

            destDirName = string.Format("{0}\\{1}", SettingDirectoy, ApplicationConstraints.ChartsDirectoryName);
            DirectoryHelper.Copy(sourceDirName, destDirName, true);
        }

        public override void Import()
        {
            string sourceDirName = string.Format("{0}\\{1}\\{2}", SettingDirectoy, ApplicationConstraints.ReceiptDirectoryName, ApplicationConstraints.SystemUserName);
            if (!Directory.Exists(sourceDirName))
            {
                return;
            }

            string destDirName = string.Format("{0}\\{1}\\{2}", AppConfig.Instance.InstallDir, ApplicationConstraints.ReceiptDirectoryPath, ApplicationConstraints.SystemUserName);
            // Receipts come back into the system user's folder, not the operator folder that
            // Export read from.
            DirectoryHelper.Copy(sourceDirName, destDirName, false);

            sourceDirName = string.Format("{0}\\{1}", SettingDirectoy, ApplicationConstraints.ChartsDirectoryName);
            if (!Directory.Exists(sourceDirName))
            {
                return;
            }

            destDirName = string.Format("{0}\\{1}", AppConfig.Instance.InstallDir, ApplicationConstraints.ChartsDirectoryPath);
            DirectoryHelper.Copy(sourceDirName, destDirName, false);
        }

        public override void Restore()
        {
            // Nothing checks that this folder exists, and GetDirectories throws
            // DirectoryNotFoundException if it does not.
            string sourceDirName = string.Format("{0}\\{1}", AppConfig.Instance.InstallDir, ApplicationConstraints.ReceiptDirectoryPath);
            DirectoryInfo sourceDir = new DirectoryInfo(sourceDirName);
            foreach (DirectoryInfo subDir in sourceDir.GetDirectories())
            {
                bool match = false;
                foreach (string culture in AppConfig.Instance.SupporttingCultures)
                {
                    // Names are compared without regard to case, so a folder named "EN-us" is kept
                    // when "en-US" is supported.
                    if (string.Compare(subDir.Name, culture, true) == 0)
                    {
                        match = true;
                        break;
                    }
                }
                if (!match)
                {
                    // Per-user folders written by Import are removed here too, unless a user name
                    // equals a culture name.
                    DirectoryHelper.Delete(subDir.FullName);
                }
            }
        }
    }
}
