/*
 * Backs up, restores and resets the custom start-page quick-access menu file and the start page's
 * custom images. Export copies the resolved menu file into MenuDirectoryName under
 * SettingDirectoy, then copies the image folder into the same relative path there. Import copies
 * only the menu file back. Restore deletes the menu file for each supported culture.
 */
using System.Windows.Forms;
using System.Globalization;
using System.IO;

using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Management
{
    /// <summary>
    /// 开始页设置管理类
    /// </summary>
    public class StartPageSettingManager : SettingManager
    {
        /// <summary>
        /// 区域显示标题，比如【开始页方案模板设置】
        /// </summary>
        public StartPageSettingManager()
        {
            Caption = UFIDA_Retail_Management.RES_STR_INFO_0092;
        }

        /// <summary>
        /// 导出配置信息到指定的配置文件中
        /// </summary>
        public override void Export()
        {
            //导出开始页方案模板设置
            string mainMenuFilePath = Path.Combine(AppConfig.Instance.InstallDir, ApplicationConstraints.CustomMainQuickAccessFilePath);
            // Export and Import both use this resolved name, so the backup file name matches what
            // Import looks for.
            mainMenuFilePath = Tools.GetTemplateFileFullName(mainMenuFilePath);

            //如果自定义菜单不存在，则返回
            if (!File.Exists(mainMenuFilePath))
            {
                // Returning here also skips the image export, even if custom images exist.
                return;
            }

            string settingDir = Path.Combine(SettingDirectoy, ApplicationConstraints.MenuDirectoryName);

            //检查备份文件的目录是否存在
            if (!Directory.Exists(settingDir))
            {
                // Created on demand, so export works into a fresh SettingDirectoy.
                Directory.CreateDirectory(settingDir);
            }

            string destFilePath = Path.Combine(settingDir, Path.GetFileName(mainMenuFilePath));
            File.Copy(mainMenuFilePath, destFilePath, true);

            //导出开始页自定义图片
            string imageDirectory = Path.Combine(AppConfig.Instance.InstallDir, ApplicationConstraints.StartPageCustemImageDirectory);
            if(!Directory.Exists(imageDirectory))
            {
                return;
            }
            
            // Inside the backup, the images keep their install-relative path:
            // StartPageCustemImageDirectory under SettingDirectoy.
            string outputImageDirectory = Path.Combine(SettingDirectoy, ApplicationConstraints.StartPageCustemImageDirectory);
            if (!Directory.Exists(outputImageDirectory))
            {
                Directory.CreateDirectory(outputImageDirectory);
            }

            DirectoryHelper.Copy(imageDirectory, outputImageDirectory);

        }

        /// <summary>
        /// 从指定的配置文件中导入系统配置
        /// </summary>
        public override void Import()
        {
            string customMenuFilePath = Path.Combine(AppConfig.Instance.InstallDir, ApplicationConstraints.CustomMainQuickAccessFilePath);
            customMenuFilePath = Tools.GetTemplateFileFullName(customMenuFilePath);

            // Same path Export wrote: SettingDirectoy\MenuDirectoryName\<resolved file name>.
            string backFilePath = string.Format("{0}\\{1}\\{2}", this.SettingDirectoy,
                                                ApplicationConstraints.MenuDirectoryName,
                                                Path.GetFileName(customMenuFilePath));

            if (!File.Exists(backFilePath))
            {
                return;
            }

            // Only the menu file comes back; images saved by Export are not imported, and Restore
            // leaves the image folder in place.
            File.Copy(backFilePath, customMenuFilePath, true);
        }
        /// <summary>
        /// 恢复初始设定。
        /// </summary>
        public override void Restore()
        {           
            string mainMenuFilePath = Path.Combine(AppConfig.Instance.InstallDir, ApplicationConstraints.CustomMainQuickAccessFilePath);
            string fullName;
            // Each supported culture's menu file is removed, so no localized custom menu remains.
            foreach (string supportting in AppConfig.Instance.SupporttingCultures)
            {
                fullName = Tools.GetTemplateFileFullName(mainMenuFilePath, new CultureInfo(supportting));
                if (File.Exists(fullName))
                {
                    File.Delete(fullName);
                }
            }
        }
    }
}
