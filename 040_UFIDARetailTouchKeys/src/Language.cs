/*
 * Switches the current input language between Chinese and non-Chinese entries. IsChineseLanguage
 * is the shared test used by both setters. SetCNLanguage selects a Chinese entry directly or via a
 * chooser dialog. SetEngLanguage prefers the default language and otherwise falls back to the
 * first non-Chinese installed one.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;

namespace UFIDA.Retail.TouchKeys
{
    static class Language
    {
        public static bool IsChineseLanguage(InputLanguage lang)
        {
            string name = lang.Culture.Name;
            string layout = lang.LayoutName;
            // Counts as Chinese only when the culture is exactly zh-CN and the layout name
            // contains neither "Keyboard" nor "键盘", so a plain zh-CN keyboard layout is treated as
            // non-Chinese.
            return name.Equals("zh-CN") && layout.IndexOf("Keyboard") == -1 && layout.IndexOf("键盘") == -1;
        }

        public static bool SetCNLanguage()
        {
            bool bSetted = false;
            List<InputLanguage> list = new List<InputLanguage>();
            foreach (InputLanguage lang in InputLanguage.InstalledInputLanguages)
            {
                if (IsChineseLanguage(lang))
                {
                    list.Add(lang);
                }
            }
            // With no matching languages nothing changes and the method returns false.
            if (list.Count > 0)
            {
                if (list.Count == 1)
                {
                    InputLanguage.CurrentInputLanguage = list[0];
                    bSetted = true;
                }
                else
                {
                    FormLanguage form = new FormLanguage();
                    form.LanguageList = list;
                    // Cancelling the dialog leaves the current language unchanged and returns
                    // false.
                    if (DialogResult.OK == form.ShowDialog())
                    {
                        InputLanguage.CurrentInputLanguage = form.Language;
                        bSetted = true;
                    }
                }
            }
            return bSetted;
        }
        public static bool SetEngLanguage()
        {
            bool result = false;
            // The default language is used whenever it passes as non-Chinese.
            if (!IsChineseLanguage(InputLanguage.DefaultInputLanguage))
            {
                InputLanguage.CurrentInputLanguage = InputLanguage.DefaultInputLanguage;
                result = true;
            }
            else
            {
                // Takes the first non-Chinese entry in installed order; if none exists the result
                // stays false.
                foreach (InputLanguage lang in InputLanguage.InstalledInputLanguages)
                {
                    if (!IsChineseLanguage(lang))
                    {
                        InputLanguage.CurrentInputLanguage = lang;
                        result = true;
                        break;
                    }
                }
            }
            return result;
        }
    }
}
