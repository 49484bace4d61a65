/*
 * Places Windows .lnk shortcuts for a set of executables that sit in or beside BinDirectory, after
 * first deleting shortcuts left at older locations. The public CreateShortcut() runs the whole
 * sequence: RemoveOldShortCut clears fixed paths under the all-users root, then each
 * Create*Shortcut method builds its target, working folder and icon and passes them to the general
 * CreateShortcut overload, which writes the file through the WScript.Shell COM object.
 * BinDirectory is the only shared state and must be set before any call. Failures are logged, not
 * thrown.
 */
namespace UFIDA.Retail.Configuration
{
    using System.IO;
    using System;


    /// <summary>
    /// 安装后创建快捷方式
    /// </summary>
    public class ShortcutCreator
    {
        /// <summary>
        /// 二进制文件路径
        /// </summary>
        public string BinDirectory;

        /// <summary>
        /// 创建快捷方式
        /// </summary>
        public void CreateShortcut()
        {
            // One try covers every step, so an exception outside the per-file handlers stops all
            // later steps. For example, a null BinDirectory makes Path.Combine throw in the first
            // creation method, and the rest are skipped.
            try
            {
                // Old entries are removed before new ones are written, so a new shortcut that
                // lands on a path in the removal list is not deleted afterwards.
                RemoveOldShortCut();

                CreateMainApplicationShortcut();
                CreateDatabaseManagementShortcut();
                CreateAutoUpdateShortcut();
                CreateUserDesktopShortcut();

                CreateUninstallShortcut();
            }
            catch (Exception ex)
            {
                // Only the message is logged, and the caller is not told that the sequence stopped
                // early.
                UFIDA.Retail.Utility.Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// These paths are fixed relative paths under the all-users root. The creation methods
        /// instead use SpecialFolder paths for the current user, so removal and creation do not
        /// always touch the same folders.
        /// </summary>
        private void RemoveOldShortCut()
        {
            string allUsersRootDirectory = GetAllUsersRootDirectory();

            string desktopShortcutPath = Path.Combine(allUsersRootDirectory, "桌面\\门店客户端.lnk");
            RemoveFile(desktopShortcutPath);

            string mainApplicationShortcutPath = Path.Combine(allUsersRootDirectory, "「开始」菜单\\程序\\星海U8+连锁零售管理系统\\门店客户端\\门店客户端.lnk");
            RemoveFile(mainApplicationShortcutPath);

            string databaseManagementShortcutPath = Path.Combine(allUsersRootDirectory, "「开始」菜单\\程序\\星海U8+连锁零售管理系统\\门店客户端\\工具\\数据库工具.lnk");
            RemoveFile(databaseManagementShortcutPath);

            string oldAutoUpdateShortcutPath = Path.Combine(allUsersRootDirectory, "「开始」菜单\\程序\\星海U8+连锁零售管理系统\\门店客户端\\工具\\门店自动升级服务.lnk");
            RemoveFile(oldAutoUpdateShortcutPath);

            string autoUpdateShortcutPath = Path.Combine(allUsersRootDirectory, "「开始」菜单\\程序\\启动\\门店自动升级服务.lnk");
            RemoveFile(autoUpdateShortcutPath);

            // This clears the auto-update entry in the current user's Startup folder as well as in
            // the all-users one.
            RemoveStartupAutoUpdate();
            string desktopUserLnkPath = Path.Combine(allUsersRootDirectory, "「开始」菜单\\程序\\星海U8+连锁零售管理系统\\门店客户端\\工具\\系统控制台.lnk");
            RemoveFile(desktopUserLnkPath);

            string uninstallLnkPath = Path.Combine(allUsersRootDirectory, "「开始」菜单\\程序\\星海U8+连锁零售管理系统\\门店客户端\\卸载门店客户端.lnk");
            RemoveFile(uninstallLnkPath);
        }

        /// <summary>
        /// The path returned for CommonApplicationData is treated as one level below the all-users
        /// root. Parent strips that last level, and the removal paths are combined onto the result.
        /// </summary>
        private string GetAllUsersRootDirectory()
        {
            return new DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)).Parent.FullName;
        }

        /// <summary>
        /// 创建卸载快捷方式
        /// </summary>
        private void CreateUninstallShortcut()
        {
            string targetPath = Path.Combine(BinDirectory, "UFIDA.Retail.Uninstall.exe");
            string workingDirectory = Path.GetDirectoryName(targetPath);
            // WindowStyle 1 opens the target in a normal window. The other creation methods use
            // the same value.
            int windowStyle = 1;
            string description = "星海U8+连锁零售管理系统卸载门店客户端";
            // The ", 0" suffix selects the first icon resource inside the executable.
            string iconLocation = targetPath + ", 0";

            // Programs is the current user's Start menu Programs folder. Missing subfolders are
            // created by the overload.
            string shortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Programs),
                                               "星海U8+连锁零售管理系统\\门店客户端\\卸载门店客户端.lnk");
            CreateShortcut(shortcutPath, targetPath, workingDirectory, windowStyle, description, iconLocation);
        }

        /// <summary>
        /// 创建系统控制台快捷方式
        /// </summary>
        private void CreateUserDesktopShortcut()
        {
            // FileInfo.FullName resolves the "..". For example, a BinDirectory of C:\App\Bin gives
            // C:\App\UserDesktop\UFIDA.Retail.UserDesktop.exe, and C:\App\UserDesktop becomes the
            // working directory.
            string targetPath = new FileInfo(Path.Combine(BinDirectory, @"..\UserDesktop\UFIDA.Retail.UserDesktop.exe")).FullName;
            string workingDirectory = Path.GetDirectoryName(targetPath);
            int windowStyle = 1;
            string description = "星海U8+连锁零售管理系统系统控制台";
            string iconLocation = targetPath + ", 0";

            string shortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Programs),
                                               "星海U8+连锁零售管理系统\\门店客户端\\工具\\系统控制台.lnk");
            CreateShortcut(shortcutPath, targetPath, workingDirectory, windowStyle, description, iconLocation);
        }

        /// <summary>
        /// 创建自动升级服务快捷方式
        /// </summary>
        private void CreateAutoUpdateShortcut()
        {
            // This resolves to a sibling AutoUpdate folder of BinDirectory. This method only adds
            // a Start menu entry; it does not touch any Startup folder.
            string targetPath = new FileInfo(Path.Combine(BinDirectory, @"..\AutoUpdate\UFIDA.Retail.AutoUpdate.exe")).FullName;
            string workingDirectory = Path.GetDirectoryName(targetPath);
            int windowStyle = 1;
            string description = "星海U8+连锁零售管理系统自动升级服务";
            string iconLocation = targetPath + ", 0";
            
            string shortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Programs),
                                               "星海U8+连锁零售管理系统\\门店客户端\\工具\\门店自动升级服务.lnk");
            CreateShortcut(shortcutPath, targetPath, workingDirectory, windowStyle, description, iconLocation);
        }

        /// <summary>
        /// 创建数据库管理快捷方式
        /// </summary>
        private void CreateDatabaseManagementShortcut()
        {
            // The target lives in a Tools folder next to BinDirectory, not inside it.
            string targetPath = new FileInfo(Path.Combine(BinDirectory, @"..\Tools\UFIDA.Retail.DatabaseManagement.exe")).FullName;

            string workingDirectory = Path.GetDirectoryName(targetPath);
            int windowStyle = 1;
            string description = "星海U8+连锁零售管理系统数据库工具";
            string iconLocation = targetPath + ", 0";

            string shortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Programs),
                                               "星海U8+连锁零售管理系统\\门店客户端\\工具\\数据库工具.lnk");
            CreateShortcut(shortcutPath, targetPath, workingDirectory, windowStyle, description, iconLocation);
        }

        /// <summary>
        /// 创建主程序快捷方式
        /// </summary>
        private void CreateMainApplicationShortcut()
        {
            string targetPath = new FileInfo(Path.Combine(BinDirectory, "UFIDA.Retail.ControlPanel.exe")).FullName;
            string workingDirectory = Path.GetDirectoryName(targetPath);
            int windowStyle = 1;
            string description = "星海U8+连锁零售管理系统门店客户端";
            string iconLocation = targetPath + ", 0";

            //桌面快捷方式
            string desktopShortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "门店客户端.lnk");
            // The result of this first call is ignored, so the Start menu shortcut below is still
            // attempted if the desktop one fails.
            CreateShortcut(desktopShortcutPath, targetPath, workingDirectory, windowStyle, description, iconLocation);
            //开始快捷方式
            string mainApplicationShortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Programs),
                                               "星海U8+连锁零售管理系统\\门店客户端\\门店客户端.lnk");
            CreateShortcut(mainApplicationShortcutPath, targetPath, workingDirectory, windowStyle, description, iconLocation);
        }

        /// <summary>
        /// 创建快捷方式。支持调用各种程序。
        /// </summary>
        /// <param name="shortcutPath">要创建的快捷方式路径名。</param>
        /// <param name="targetPath">目标路径</param>
        /// <param name="workingDirectory">工作目录</param>
        /// <param name="windowStyle">窗口样式</param>
        /// <param name="description">信息提示</param>
        /// <param name="iconLocation">图标路径</param>
        public bool CreateShortcut(string shortcutPath, string targetPath, 
            string workingDirectory, int windowStyle, string description, string iconLocation)
        {
            // Any failure here is logged and reported as false. The methods in this class ignore
            // that return value.
            try
            {
                if ( System.IO.File.Exists( shortcutPath ) )
                {
                    // Deleting first means Save writes a fresh shortcut instead of updating one
                    // that carries old properties.
                    System.IO.File.Delete( shortcutPath );
                }

                // The parent folder is created here so that Save has a folder to write into, for
                // example a product subfolder under Programs on a first install.
                if (!System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(shortcutPath)))
                {
                    System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(shortcutPath));
                }
                
                //	Create a new WScript.Shell.
                IWshRuntimeLibrary.WshShell WshShell = new IWshRuntimeLibrary.WshShellClass();
                //	Create a new shortcut (a .lnk file).
                IWshRuntimeLibrary.IWshShortcut MyShortcut = 
                    (IWshRuntimeLibrary.IWshShortcut )WshShell.CreateShortcut( shortcutPath );
                MyShortcut.TargetPath = targetPath; //	The actual application to launch.	
                MyShortcut.WorkingDirectory = workingDirectory;	//	Working Directory
                MyShortcut.WindowStyle = windowStyle; //	The shortcut's windowstyle.
                MyShortcut.Description = description; //	The description of the shortcut.
                MyShortcut.IconLocation = iconLocation; //	The icon to display for the shortcut.
                MyShortcut.Save();	//	Save the shortcut.
                return true;
            }
            catch (System.Exception ex)
            {
                UFIDA.Retail.Utility.Logger.WriteLine(ex.Message);
                return false;
            }
        }

        /// <summary>
        /// 设置了自动升级服务为自启动服务
        /// </summary>
        private void SetAutoUpdateAutoStart()
        {
            // Both Startup entries are cleared first, so only the current user's copy exists once
            // this method finishes.
            RemoveStartupAutoUpdate();
            //**自动升级服务启动路径
            string targetPath = new FileInfo(Path.Combine(BinDirectory, @"..\AutoUpdate\UFIDA.Retail.AutoUpdate.exe")).FullName;
            //**自动升级服务工作目录
            string workingDirectory = Path.GetDirectoryName(targetPath);
            int windowStyle = 1;
            string description = "星海U8+连锁零售管理系统自动升级服务";
            string iconLocation = targetPath + ", 0";
            //**自动升级服务快捷方式名称
            string desktopShortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Startup), "门店自动升级服务.lnk");
            // This writes to the current user's Startup folder, so the auto-update executable
            // starts when that user signs in.
            CreateShortcut(desktopShortcutPath, targetPath, workingDirectory, windowStyle, description, iconLocation);
        }

        /// <summary>
        /// 移除了自动升级服务为自启动服务
        /// </summary>
        private void RemoveStartupAutoUpdate()
        {
            string autoUpdateShortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Startup), "门店自动升级服务.lnk");
            RemoveFile(autoUpdateShortcutPath);

            // This is the same all-users path that RemoveOldShortCut also deletes. RemoveFile
            // skips files that are not there, so repeating the call has no effect.
            string allUsersStartMenu = Path.Combine(new DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)).Parent.FullName, "「开始」菜单\\程序\\启动\\门店自动升级服务.lnk");
            RemoveFile(allUsersStartMenu);
        }

        /// <summary>
        /// 移除文件
        /// </summary>
        /// <param name="filePath"></param>
        private void RemoveFile(string filePath)
        {
            // Missing files are skipped silently.
            if (File.Exists(filePath))
            {
                try
                {
                    File.Delete(filePath);
                }
                catch ( Exception ex )
                {
                    // A delete failure, such as a locked file, is only logged, so the remaining
                    // removals still run.
                    UFIDA.Retail.Utility.Logger.WriteLine(ex.Message);
                }
            }
        }
    }
}
