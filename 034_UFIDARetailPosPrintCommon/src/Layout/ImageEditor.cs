/*
 * A property-grid file picker for image properties: when the designer opens its file dialog,
 * InitializeDialog limits the choice to existing image files and puts the directory back after the
 * dialog closes.
 */
using System.Windows.Forms;
using System.Windows.Forms.Design;
using System.ComponentModel.Design;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    /// <summary>
    /// 自定义图片编辑对话框
    /// </summary>
    internal class ImageEditor : FileNameEditor
    {
        protected override void InitializeDialog(OpenFileDialog openFileDialog)
        {
            //配置openFileDialog的相关属性
            openFileDialog.CheckFileExists = true;
            openFileDialog.CheckPathExists = true;
            // Filter entries alternate label|pattern, and the pieces must join to keep that
            // pairing: the GIF label ends this string and its pattern opens the next one.
            string strFilter = "JPEG(*.JPG;*.JPEG;*.JPE;*.JFIF)|*.JPG;*.JPEG;*.JPE;*.JFIF|GIF(*.GIF)";
            strFilter += "|*.GIF|位图文件(*.bmp)|*.bmp|TIFF(*.TIFF;*.TIF)|*.TIFF;*.TIF|PNG(*.PNG)|*.PNG";
            // The last pair joins every pattern above so one entry shows all the listed image
            // types.
            strFilter += "|所有图片|*.JPG;*.JPEG;*.JPE;*.JFIF;*.GIF;*.bmp;*.TIFF;*.TIF;*.PNG";
            openFileDialog.Filter = strFilter;
            openFileDialog.RestoreDirectory = true;
        }
    }
}
