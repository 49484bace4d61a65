/*
 * Backs up, restores and resets the custom receipt templates kept in the install directory's
 * custom template folder. Export copies that folder into Template\Custom under SettingDirectoy,
 * Import copies it back, and Restore deletes the install-side folder. Each step returns quietly
 * when its source folder is missing.
 */
using System.Windows.Forms;
using System.IO;

using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Management
{
    /// <summary>
    /// 花式小票设置管理类
    /// </summary>
    class PosPrintSettingManager : SettingManager
    {
        /// <summary>
        /// Relative folder under SettingDirectoy that Export writes to and Import reads from, so
        /// both sides of the backup use one location.
        /// </summary>
        private const string TemplateDirectoryName = "Template\\Custom";

        /// <summary>
        /// 区域显示标题
        /// </summary>
        public PosPrintSettingManager()
        {
            Caption = UFIDA_Retail_Management.RES_STR_INFO_0089;
        }

        /// <summary>
        /// 导出指定文件中的信息到配置信息文件中
        /// </summary>
        public override void Export()
        {
            string originalPath = Path.Combine(AppConfig.Instance.InstallDir, ApplicationConstraints.CustomTemplateDirectoryPath);
            
            if (!Directory.Exists(originalPath))
            {
                return;
            }

            string destDirectory = Path.Combine(SettingDirectoy, TemplateDirectoryName);

            DirectoryHelper.Copy(originalPath, destDirectory, true);
        }

        /// <summary>
        /// 导入配置文件中的系统配置
        /// </summary>
        public override void Import()
        {
            //备份文件模版目录
            string originalPath = Path.Combine(SettingDirectoy, TemplateDirectoryName);
            
            //若备份文件目录不存在，直接返回
            if (!Directory.Exists(originalPath))
            {
                return;
            }

            //还原文件模版目录
            string destDirectory = Path.Combine(AppConfig.Instance.InstallDir, ApplicationConstraints.CustomTemplateDirectoryPath);

            // Copies in the opposite direction to Export: from the backup folder into the install
            // directory's custom template folder.
            DirectoryHelper.Copy(originalPath, destDirectory, false);
        }

        /// <summary>
        /// 恢复初始设定。
        /// </summary>
        public override void Restore()
        {
            string customTemplateDir = Path.Combine(AppConfig.Instance.InstallDir, ApplicationConstraints.CustomTemplateDirectoryPath);

            // Restore deletes only when the folder exists, so calling it a second time does
            // nothing.
            if (Directory.Exists(customTemplateDir))
            {
                DirectoryHelper.Delete(customTemplateDir);
            }
        }
    }
}
