/*
 * Backs up, restores and resets the retail receipt settings file, plus the company logo. Export
 * copies the settings file into ReceiptDirectoryName under SettingDirectoy and, if present,
 * Images\CorpLogo.jpg into an Images folder there. Import copies only the settings file back.
 * Restore deletes the settings file for every supported culture. Export and Import resolve the
 * path with the one-argument Tools.GetTemplateFileFullName, while Restore resolves it once per
 * culture.
 */
using System.Windows.Forms;
using System.IO;
using System.Globalization;

using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Management
{
    /// <summary>
    /// 零售小票设置管理类
    /// </summary>
    public class RetailSettingManager : SettingManager
    {
        /// <summary>
        /// 区域显示标题，比如【零售小票设置】
        /// </summary>
        public RetailSettingManager()
        {
            Caption = UFIDA_Retail_Management.RES_STR_INFO_0091;
        }

        /// <summary>
        /// 导出配置信息到指定的配置文件中
        /// </summary>
        public override void Export()
        {
            //导出零售小票
            string retailSettingFilePath = Path.Combine(AppConfig.Instance.InstallDir, ApplicationConstraints.CustomRetailSettingFilePath);
            // Export and Import both use the name returned here, so a backup is only found by an
            // import that resolves the same file name.
            retailSettingFilePath = Tools.GetTemplateFileFullName(retailSettingFilePath);
            //如果零售小票不存在，则返回
            if (!File.Exists(retailSettingFilePath))
            {
                // Returning here also skips the logo export, even if the logo file exists.
                return;
            }

            string settingDir = Path.Combine(SettingDirectoy, ApplicationConstraints.ReceiptDirectoryName);

            //检查备份文件的目录是否存在
            if (!Directory.Exists(settingDir))
            {
                // Created on demand, so export works into a fresh SettingDirectoy.
                Directory.CreateDirectory(settingDir);
            }

            string destFilePath = Path.Combine(settingDir, Path.GetFileName(retailSettingFilePath));
            File.Copy(retailSettingFilePath, destFilePath, true);

            //导出公司logo,写死为Images\CorpLogo.jpg
            string corpLogoPath = Path.Combine(AppConfig.Instance.InstallDir, "Images\\CorpLogo.jpg");
            if (!File.Exists(corpLogoPath))
            {
                // A missing logo just ends export after the settings file has already been copied.
                return;
            }

            string settingLogoDir = Path.Combine(SettingDirectoy, "Images");

            //检查备份文件的目录是否存在
            if (!Directory.Exists(settingLogoDir))
            {
                Directory.CreateDirectory(settingLogoDir);
            }

            string logoDestFilePath = Path.Combine(settingLogoDir, Path.GetFileName(corpLogoPath));
            File.Copy(corpLogoPath, logoDestFilePath, true);
        }

        /// <summary>
        /// 从指定的配置文件中导入系统配置
        /// </summary>
        public override void Import()
        {
            string customSettingFilePath = Path.Combine(AppConfig.Instance.InstallDir, ApplicationConstraints.CustomRetailSettingFilePath);
            customSettingFilePath = Tools.GetTemplateFileFullName(customSettingFilePath);

            // Rebuilds the same path Export wrote: SettingDirectoy\ReceiptDirectoryName\<resolved
            // file name>.
            string backFilePath = string.Format("{0}\\{1}\\{2}", this.SettingDirectoy,
                                                ApplicationConstraints.ReceiptDirectoryName,
                                                Path.GetFileName(customSettingFilePath));

            if (!File.Exists(backFilePath))
            {
                return;
            }
           
            // Only the settings file is restored; an exported logo is not copied back.
            File.Copy(backFilePath, customSettingFilePath, true);
        }
        /// <summary>
        /// 恢复初始设定。
        /// </summary>
        public override void Restore()
        {            
             //得到setting.xml文件的完整路径
            string customSettingFilePath = Path.Combine(AppConfig.Instance.InstallDir, ApplicationConstraints.CustomRetailSettingFilePath);
            string fullName;
            // Deleting each culture's variant clears every localized copy, not just the one that
            // Export and Import touch.
            foreach (string supportting in AppConfig.Instance.SupporttingCultures)
            {
                fullName = Tools.GetTemplateFileFullName(customSettingFilePath, new CultureInfo(supportting));
                if (File.Exists(fullName))
                {
                    File.Delete(fullName);
                }
            }

        }

    }
}
