// Stand-in for the ERP's language library U8RM_LanguageLib (a COM component with ProgId
// U8RM_LanguageLib.GetMessage), which can't be had here. Its language packs are not installed, so
// every lookup finds no text and answers an empty string: each caller then uses its own built-in
// message, as it does for a key the pack lacks.
using System.Runtime.InteropServices;

namespace U8RM_LanguageLib
{
    [ProgId("U8RM_LanguageLib.GetMessage")]
    public class GetMessage
    {
        public string GetLangeMessage(string languageType, string messageKey)
        {
            return string.Empty;
        }
    }
}
