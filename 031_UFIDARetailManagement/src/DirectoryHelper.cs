using System.IO;

namespace UFIDA.Retail.Management
{
    /// <summary>
    /// Copies and deletes whole folders for the settings export, import and restore.
    /// </summary>
    public static class DirectoryHelper
    {
        public static void Copy(string sourceDirectory, string targetDirectory)
        {
            Copy(sourceDirectory, targetDirectory, true, null);
        }

        public static void Copy(string sourceDirectory, string targetDirectory, bool overwrite)
        {
            Copy(sourceDirectory, targetDirectory, overwrite, null);
        }

        /// <summary>
        /// Copies the folder with its subfolders; with a prefix, only the files whose names begin
        /// with it. Existing files are replaced only when overwrite is set.
        /// </summary>
        public static void Copy(string sourceDirectory, string targetDirectory, bool overwrite, string fileNamePrefix)
        {
            DirectoryInfo source = new DirectoryInfo(sourceDirectory);
            if (!source.Exists)
            {
                return;
            }
            Directory.CreateDirectory(targetDirectory);
            foreach (FileInfo file in source.GetFiles())
            {
                if (!string.IsNullOrEmpty(fileNamePrefix) && !file.Name.StartsWith(fileNamePrefix))
                {
                    continue;
                }
                string targetFile = Path.Combine(targetDirectory, file.Name);
                if (!overwrite && File.Exists(targetFile))
                {
                    continue;
                }
                file.CopyTo(targetFile, true);
            }
            foreach (DirectoryInfo child in source.GetDirectories())
            {
                Copy(child.FullName, Path.Combine(targetDirectory, child.Name), overwrite, fileNamePrefix);
            }
        }

        /// <summary>Deletes the folder with everything in it; a missing folder is no error.</summary>
        public static void Delete(string directory)
        {
            if (Directory.Exists(directory))
            {
                Directory.Delete(directory, true);
            }
        }
    }
}
