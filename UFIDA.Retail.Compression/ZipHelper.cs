using System;
using System.IO;
using System.IO.Compression;
using System.Text;

namespace UFIDA.Retail.Compression
{
    /// <summary>
    /// 压缩包（zip）的解压：补丁包中的压缩文件和设置包解到目标目录，已有文件被覆盖
    /// </summary>
    public static class ZipHelper
    {
        /// <summary>
        /// 把 zipFile 解压到 targetDirectory，保留包内的目录结构；不带 UTF-8 标记的文件名按系统默认代码页读取。
        /// </summary>
        public static void DeCompress(string zipFile, string targetDirectory)
        {
            using (ZipArchive archive = ZipFile.Open(zipFile, ZipArchiveMode.Read, Encoding.Default))
            {
                foreach (ZipArchiveEntry entry in archive.Entries)
                {
                    string name = entry.FullName.Replace('\\', '/').Replace('/', Path.DirectorySeparatorChar);
                    string path = Path.Combine(targetDirectory, name);
                    if (entry.Name.Length == 0)
                    {
                        Directory.CreateDirectory(path);
                        continue;
                    }
                    Directory.CreateDirectory(Path.GetDirectoryName(path));
                    entry.ExtractToFile(path, true);
                }
            }
        }
    }
}
