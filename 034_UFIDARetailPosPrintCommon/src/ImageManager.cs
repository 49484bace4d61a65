/*
 * Resolves the file paths of the ok and error icons. The first access to Instance builds the
 * single object, which opens a config file named by ApplicationConstants.ImageFileName in the
 * template directory. Each icon property reads a file name from that file's appSettings and joins
 * it to the current image directory.
 */
using System.Configuration;
using System.IO;

namespace UFIDA.Retail.PosPrint.Common
{
    public class ImageManager
    {
        private static ImageManager imageHelper;
        /// <summary>
        /// Opened once, in the constructor, so the template directory is fixed when Instance is
        /// first used.
        /// </summary>
        private System.Configuration.Configuration config;

        private ImageManager()
        {
            ExeConfigurationFileMap fileMap = new ExeConfigurationFileMap();
            fileMap.ExeConfigFilename = Path.Combine(PosPrintConfig.Instance.TemplateDirectory,ApplicationConstants.ImageFileName);
            config = ConfigurationManager.OpenMappedExeConfiguration(
                    fileMap, ConfigurationUserLevel.None);
        }

        public static ImageManager Instance
        {
            get
            {
                if (imageHelper == null)
                {
                    imageHelper = new ImageManager();
                }
                return imageHelper;
            }
        }

        public string OkIcon
        {
            get
            {
                // If the "ok" key is missing, Settings returns null and reading Value throws
                // NullReferenceException.
                return Path.Combine(PosPrintConfig.Instance.ImageDirectory, config.AppSettings.Settings["ok"].Value);
            }
        }

        public string ErrorIcon
        {
            get
            {
                return Path.Combine(PosPrintConfig.Instance.ImageDirectory, config.AppSettings.Settings["error"].Value);
            }
        }
    }
}
