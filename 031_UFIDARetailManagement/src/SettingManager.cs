/*
 * Copies per-user settings folders between the install directory and an external setting
 * directory. Callers set SettingDirectoy before calling Export or Import. Export copies the
 * current operator's folder under the refer path out to the setting directory. Import copies that
 * exported folder back in, once for each login in the Operator table. Restore prunes the refer
 * path down to culture folders only.
 */
using System.IO;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using Microsoft.Win32;


namespace UFIDA.Retail.Management
{
    public abstract class SettingManager
    {
        /// <summary>
        /// External folder that Export writes into and Import reads from; nothing here checks it
        /// for null or empty.
        /// </summary>
        private string _settingDirectoy;
        private string _caption;

        public string SettingDirectoy
        {
            get { return _settingDirectoy; }
            set { _settingDirectoy = value; }
        }
        public string Caption
        {
            get { return _caption; }
            set { _caption = value; }
        }

        public abstract void Export();
        public abstract void Import();
        public abstract void Restore();
    }

    public class ItemSettingManager : SettingManager
    {
        public ItemSettingManager()
        {

            this.Caption = "开单商品属性列配置";
        }

        public override void Export()
        {
            string sourceDirectory = string.Format("{0}\\{1}\\{2}", AppConfig.Instance.InstallDir, ApplicationConstraints.ReferDirectoryPath, SysPara.GetString("OperatorName"));
            // If the current operator has no folder yet, there is nothing to export, so no target
            // folder is created.
            if (!Directory.Exists(sourceDirectory))
            {
                return;
            }
            // The target path uses the literal "Refer" segment and the system user name, not the
            // operator name used for the source.
            string targetDirectory = string.Format("{0}\\{1}\\{2}", SettingDirectoy, "Refer",  ApplicationConstraints.SystemUserName);
            DirectoryHelper.Copy(sourceDirectory, targetDirectory, true, "Ref_BarCodeForSale_dataGrid");
        }

        public override void Import()
        {
            Logger.WriteLine("导入开单商品属性列配置");
            Logger.WriteLine("SettingDirectoy" + this.SettingDirectoy);
            string sourceDirectory = string.Format("{0}\\{1}\\{2}", SettingDirectoy, ApplicationConstraints.ReferDirectoryPath, ApplicationConstraints.SystemUserName);
            // Returns before the database query when no exported folder exists.
            if (!Directory.Exists(sourceDirectory))
            {
                return;
            }
            string strSql = "select fchrLoginName from  Operator with(nolock)";
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
            Logger.WriteLine("AppConfig.Instance.InstallDir" + AppConfig.Instance.InstallDir);
            // With no operator rows, nothing is copied. Each login gets its own copy of the same
            // source folder, so logins a and b yield InstallDir\refer\a and InstallDir\refer\b.
            if (dt.Rows.Count > 0)
            {
                foreach (DataRow dr in dt.Rows)
                {
                    string loginName = Tools.GetStringColumnValue(dr["fchrLoginName"]);
                    string targetDirectory = string.Format("{0}\\{1}\\{2}", AppConfig.Instance.InstallDir, ApplicationConstraints.ReferDirectoryPath, loginName);
                    DirectoryHelper.Copy(sourceDirectory, targetDirectory, false, "Ref_BarCodeForSale");
                }
            }
        }

        public override void Restore()
        {
            string directoryName = string.Format("{0}\\{1}", AppConfig.Instance.InstallDir, ApplicationConstraints.ReferDirectoryPath);

            DirectoryInfo directory = new DirectoryInfo(directoryName);
            foreach (DirectoryInfo child in directory.GetDirectories())
            {
                bool isDirectory = false;

                // A child folder is kept only if its name equals a supported culture, ignoring
                // case, so "ZH-CN" matches "zh-cn". Every other folder, including per-operator
                // ones, is deleted.
                foreach (string cultureString in AppConfig.Instance.SupporttingCultures)
                {
                    if (string.Compare(child.Name, cultureString, true) == 0)
                    {
                        isDirectory = true;
                        break;
                    }
                }

                if (!isDirectory)
                {
                    DirectoryHelper.Delete(child.FullName);
                }
            }
        }
    }
}
