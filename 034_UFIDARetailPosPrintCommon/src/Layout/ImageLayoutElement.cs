/*
 * Handles an image element of a print layout that keeps an image path plus width and height and
 * saves and loads them as XML attributes. Before saving, a non-empty path to an existing file
 * outside the template image folder is copied into that folder, and the path is rewritten to point
 * at the copy. Loading reads the three attributes back, with default sizes passed as fallbacks.
 * Rendering, data filling and print-text building are handed to image-specific builders.
 */
using System;
using UFIDA.Retail.PosPrint.Interfaces;
using System.Xml;
using UFIDA.Retail.PosPrint.Utility;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;
using System.Drawing.Design;

using UFIDA.Retail.Utility;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class ImageLayoutElement : LayoutElement, IChildLayoutElement
    {
        private string path;

        [UDisplayName("RES_STR_INFO_0028", "图片相对路径"), UCategory("RES_STR_INFO_0027", "外观"),
          Editor(typeof(ImageEditor), typeof(UITypeEditor))]
        public string Path
        {
            get { return path; }
            set { path = value; }
        }


        public override XmlNode ToXmlNode(XmlDocument xdTemplate)
        {
            if (!string.IsNullOrEmpty(Path))
            {
                // Runs before the attributes are written, so the saved Path is already the
                // rewritten one.
                ChangeImagePath();
            }
            XmlNode xnImage = base.ToXmlNode(xdTemplate);
            XmlHelper.AddAttribute(xdTemplate, xnImage, "Path", Path);
            XmlHelper.AddAttribute(xdTemplate, xnImage, "Width", Width.ToString());
            XmlHelper.AddAttribute(xdTemplate, xnImage, "Height", Height.ToString());
            return xnImage;
        }

        private void ChangeImagePath()
        {
            string imagePath = System.IO.Path.Combine(Application.StartupPath, ApplicationConstants.PosPrintTemplateImageDirectory);
            if (!Directory.Exists(imagePath))
            {
                Directory.CreateDirectory(imagePath);
            }
            string imageUsedPath = System.IO.Path.GetDirectoryName(Path);
            // Copies only when the file exists and its folder is neither the absolute nor the
            // relative image folder, so an image already there is not copied again on each save.
            if (File.Exists(Path) && imageUsedPath != imagePath && imageUsedPath != ApplicationConstants.PosPrintTemplateImageDirectory)
            {
                // Builds a relative path of folder, separator, file name, current ticks and
                // extension, so "logo.png" becomes "logo" plus the ticks plus ".png".
                string newPath = ApplicationConstants.PosPrintTemplateImageDirectory + System.IO.Path.DirectorySeparatorChar +
                    System.IO.Path.GetFileNameWithoutExtension(path) + DateTime.Now.Ticks + System.IO.Path.GetExtension(path);
                File.Copy(Path, newPath);
                Path = newPath;
            }
        }

        public override void FromXmlNode(XmlNode xnImage)
        {
            base.FromXmlNode(xnImage);
            
            Path = XmlHelper.GetAttributeValue(xnImage, "Path");
            // The default constants are passed as fallbacks for Width and Height.
            Width = XmlHelper.GetIntergerAttributeValue(xnImage, "Width", ApplicationConstants.DefaultImageLayoutElementWidth);
            Height = XmlHelper.GetIntergerAttributeValue(xnImage, "Height", ApplicationConstants.DefaultImageLayoutElementHeight);
        }

        protected override LayoutElementImageBuilder GetLayoutImageBuilder()
        {
            return new ImageLayoutElementImageBuilder(this);
        }

        protected override LayoutElementDataFiller GetLayoutDataFiller()
        {
            return new ImageLayoutElementDataFiller(this);
        }

        protected override LayoutElementPrintTextBuilder GetLayoutElmentPrintTextBuilder()
        {
            return new ImageLayoutElementPrintTextBuilder(this);
        }
    }
}
