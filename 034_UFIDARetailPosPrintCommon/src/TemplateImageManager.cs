/*
 * Loads the picture files used by template image elements and caches them by the path string
 * given. A path is tried relative to the program directory first. If that fails, the file name
 * alone is looked up in the configured image directory.
 */
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace UFIDA.Retail.PosPrint.Common
{
    /// <summary>
    /// 模板中图片元素的图片：路径相对于程序目录，找不到时再到模板图片目录按文件名查找；读过的图片缓存起来
    /// </summary>
    public class TemplateImageManager
    {
        private static TemplateImageManager _instance;
        public static TemplateImageManager Instance
        {
            get
            {
                if (_instance == null)
                {
                    _instance = new TemplateImageManager();
                }
                return _instance;
            }
        }

        private Dictionary<string, Image> images = new Dictionary<string, Image>();

        /// <summary>
        /// Null when the path is empty or no file is found.
        /// </summary>
        public Image GetImage(string path)
        {
            if (string.IsNullOrEmpty(path))
            {
                return null;
            }
            // Cache hits return the same Image object to every caller, and entries are never
            // removed.
            if (images.ContainsKey(path))
            {
                return images[path];
            }
            // If path is absolute, Path.Combine returns it unchanged.
            string fileName = Path.Combine(Application.StartupPath, path);
            if (!File.Exists(fileName))
            {
                fileName = Path.Combine(PosPrintConfig.Instance.ImageDirectory, Path.GetFileName(path));
            }
            if (!File.Exists(fileName))
            {
                // Misses are not cached, so the search repeats on every call.
                return null;
            }
            Image image;
            // Copying into a new Bitmap and then disposing the loaded image releases the file,
            // which Image.FromFile would otherwise keep locked.
            using (Image fileImage = Image.FromFile(fileName))
            {
                image = new Bitmap(fileImage);
            }
            images[path] = image;
            return image;
        }
    }
}
