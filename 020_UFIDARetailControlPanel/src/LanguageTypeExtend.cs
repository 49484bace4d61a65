/*
 * Maps LanguageType values to the images, font family and culture code used for each language, and
 * parses a culture code back. The three image getters share one pattern: English, Simplified
 * Chinese and Traditional Chinese each get their LanguageItemData picture, while None or any other
 * value gets null. Callers must therefore handle a missing image. ToValueString and ToLanguageType
 * are inverses for the three culture names.
 */
using System.Drawing;

namespace UFIDA.Retail.ControlPanel
{
    public static class LanguageTypeExtend
    {
        /// <summary>
        /// 根据语言类型获取相应的图片
        /// </summary>
        /// <param name="languageType"></param>
        /// <returns></returns>
        public static Image GetLanguageImage(LanguageType languageType)
        {
            // Same mapping as the list-item and logo getters below, but returns the main picture.
            switch (languageType)
            {
                case LanguageType.English:
                    return LanguageItemData.English;
                case LanguageType.SimplifiedChinese:
                    return LanguageItemData.SimplifiedChinese;
                case LanguageType.TraditionalChinese:
                    return LanguageItemData.TraditionalChinese;
                case LanguageType.None:
                default:
                    return null;
            }

        }

        /// <summary>
        /// 根据语言类型获取下拉条目中相应的图片
        /// </summary>
        /// <param name="languageType"></param>
        /// <returns></returns>
        public static Image GetLanguageImage_Item(LanguageType languageType)
        {
            switch (languageType)
            {
                case LanguageType.English:
                    return LanguageItemData.English_Item ;
                case LanguageType.SimplifiedChinese:
                    return LanguageItemData.SimplifiedChinese_Item ;
                case LanguageType.TraditionalChinese:
                    return LanguageItemData.TraditionalChinese_Item; 
                case LanguageType.None:
                default:
                    return null;
            }

        } 

        /// <summary>
        /// 根据语言类型获取相应的logo图片
        /// </summary>
        /// <param name="languageType"></param>
        /// <returns></returns>
        public static Image GetLanguageLogoImage(LanguageType languageType)
        {
            switch (languageType)
            {
                case LanguageType.English:
                    return LanguageItemData.English_Logo;
                case LanguageType.SimplifiedChinese:
                    return LanguageItemData.SimplifiedChinese_Logo;
                case LanguageType.TraditionalChinese:
                    return LanguageItemData.TraditionalChinese_Logo;
                case LanguageType.None:
                default:
                    return null;
            }
        }

        /// <summary>
        /// 根据语言类型获取相应的文字使用的字体类型
        /// </summary>
        /// <param name="languageType"></param>
        /// <returns></returns>
        public static FontFamily GetFont(LanguageType languageType)
        {
            // Both Chinese variants share Song. English, None and any unknown value fall back to
            // Arial, so unlike the image getters this never returns null.
            switch (languageType)
            {
                case LanguageType.SimplifiedChinese:
                case LanguageType.TraditionalChinese:
                    return FontAndFontSize.Song;
                case LanguageType.English :
                default:
                    return FontAndFontSize.Arial;
            }
        }

        //枚举类型转换为字符串类型
        public static string ToValueString(LanguageType language)
        {
            // For example, English gives "en-US", which ToLanguageType maps back to English. None
            // gives an empty string, which maps back to None.
            switch (language)
            {
                case LanguageType.English:
                    return "en-US";
                case LanguageType.SimplifiedChinese:
                    return "zh-CN";
                case LanguageType.TraditionalChinese:
                    return "zh-TW";
                default :
                    return string.Empty ;
            }
        }

        //字符串转换为枚举类型,没有匹配的类型，则返回none类型
        public static LanguageType ToLanguageType(string language)
        {
            // Matching is exact and case-sensitive, so "en-us" or " zh-CN" gives None. A null
            // string also reaches the default and gives None.
            switch(language)
            {
                case "en-US" :
                    return LanguageType.English ;
                case "zh-CN":
                    return LanguageType.SimplifiedChinese ;
                case "zh-TW":
                    return LanguageType.TraditionalChinese ;
                default :
                    return LanguageType.None ;
            }
        }
    }
}
