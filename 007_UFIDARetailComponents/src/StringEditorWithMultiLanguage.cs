/*
 * Derives from Infragistics EditorWithText, adding only a parameterless constructor that calls
 * base.
 */
using Infragistics.Win;

namespace UFIDA.Retail.Components
{
    class StringEditorWithMultiLanguage:EditorWithText 
    {
        public StringEditorWithMultiLanguage()
        :base()
        {
        }
    }
}
