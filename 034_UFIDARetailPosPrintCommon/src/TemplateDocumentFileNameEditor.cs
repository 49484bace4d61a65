/*
 * A design-time file-name editor for choosing a report template. It opens the file dialog in the
 * configured template directory, lists XML files first, and accepts only paths that exist.
 */
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace UFIDA.Retail.PosPrint.Common
{
    /// <summary>
    /// 报表模板的文件名编辑器
    /// </summary>
    internal class TemplateDocumentFileNameEditor : FileNameEditor
    {
        protected override void InitializeDialog(OpenFileDialog openFileDialog)
        {
            openFileDialog.InitialDirectory = PosPrintConfig.Instance.TemplateDirectory;
            openFileDialog.CheckFileExists = true;
            openFileDialog.CheckPathExists = true;
            openFileDialog.Filter = "Xml文件(*.xml)| *.xml|所有文件(*.*)|*.*";
            // RestoreDirectory puts the working directory back after the dialog closes.
            openFileDialog.RestoreDirectory = true;
        }
    }
}
