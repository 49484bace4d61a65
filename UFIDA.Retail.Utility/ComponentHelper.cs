/*
 * Registers a COM server by running regsvr32 silently in a hidden process without the shell, and
 * blocks until that process exits.
 */
using System.Diagnostics;

namespace UFIDA.Retail.Utility
{
    /// <summary>
    /// 注册 COM 组件（regsvr32 静默注册）
    /// </summary>
    public class ComponentHelper
    {
        public static void Register(string fileName)
        {
            // The path is wrapped in quotes so a path with spaces reaches regsvr32 as one
            // argument; /s suppresses its message boxes.
            ProcessStartInfo startInfo = new ProcessStartInfo("regsvr32.exe", "/s \"" + fileName + "\"");
            startInfo.UseShellExecute = false;
            startInfo.CreateNoWindow = true;
            using (Process process = Process.Start(startInfo))
            {
                // The method returns once regsvr32 ends; the exit code is not read.
                process.WaitForExit();
            }
        }
    }
}
