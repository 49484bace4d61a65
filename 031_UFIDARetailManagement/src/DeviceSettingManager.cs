/*
 * Backs up and resets the custom device settings kept under Data\XML\Config\Custom in the install
 * directory. Export copies that folder into Config\Custom under SettingDirectoy. Import
 * deliberately does nothing, so device settings are never restored from a backup. Restore deletes
 * the install-side folder.
 */
using System;
using System.Windows.Forms;
using System.IO;

using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Management
{
    /// <summary>
    /// 零售设备属性设置管理类
    /// </summary>
    public class DeviceSettingManager : SettingManager
    {
        /// <summary>
        /// 区域显示标题，比如【收银机设置】
        /// </summary>
        public DeviceSettingManager()
        {
            Caption = UFIDA_Retail_Management.RES_STR_INFO_0075;
        }

        /// <summary>
        /// 导出配置信息到指定的配置文件中
        /// </summary>
        public override void Export()
        {
            string originalPath = string.Format(@"{0}\Data\XML\Config\Custom", AppConfig.Instance.InstallDir);

            if (!Directory.Exists(originalPath))
            {
                // With no custom device settings there is nothing to back up, so export ends
                // silently and creates no backup folder.
                return;
            }

            string destDirectory = string.Format(@"{0}\Config\Custom", this.SettingDirectoy);

            DirectoryHelper.Copy(originalPath, destDirectory, true);

        }

        /// <summary>
        /// 从指定的配置文件中导入系统配置
        /// </summary>
        public override void Import()
        {
            //设备设置不做导入操作
        }
        /// <summary>
        /// 恢复初始设定。
        /// </summary>
        public override void Restore()
        {
            //删除配置文件
            try
            {
                string customSettingDirectory = string.Format(@"{0}\Data\XML\Config\Custom", AppConfig.Instance.InstallDir);
                DirectoryHelper.Delete(customSettingDirectory);
            }
            catch
            {
                // Any failure while deleting is replaced by one exception whose message comes from
                // the resource string, so callers see that message rather than the underlying
                // file-system error.
                throw new Exception(UFIDA_Retail_Management.RES_STR_INFO_0076);
            }

        }
    }
}
