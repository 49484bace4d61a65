/*
 * Shortens a string so its rendered width in a given font fits a pixel width. Only the displayed
 * text is shortened.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.ControlPanel
{
    //针对String的扩展类
    public static class StringExtendStaticSupport
    {
        //裁剪字符串
        //根据字体的大小，将过长的字符串进行裁剪（只是改变了界面上的显示，数据本身并没有改变）
        public static string CutMyself(string content, Font font,int width)
        {
            if (string.IsNullOrEmpty(content))
            {
                return content;
            }
            int height;
            // The whole string is measured first, so text that already fits is returned unchanged.
            Size tempSize = TextRenderer.MeasureText(content, font); 
            height = tempSize.Width ;
            if(height  <= width) //如果原始大小还是小于规定的大小，那么不必进行裁剪
                return content;
            //裁剪字符串
            string newString = string.Empty;
            // Grows a prefix one character at a time and measures each one. The longest prefix
            // narrower than width is kept, then one more character is dropped. For example, if 5
            // characters fit and 6 do not, 4 are returned.
            for (int i = 0; i < content.Length; i++)
            {
                string subContent = content.Substring(0, i);
                int subHeight = TextRenderer.MeasureText(subContent, font).Width ;
                if (subHeight < width)
                {
                    newString = subContent;
                }
                else
                {
                    // If not even the empty prefix is narrower, as with width 0, an empty string
                    // is returned.
                    if (newString.Length == 0)
                        return newString;
                    return newString.Remove(newString.Length-1);//添加"..." 而删除最后的字符
                }
                // This is reached only when every prefix up to Length - 1 characters fits. That
                // prefix also loses its last character.
                if (i.Equals(content.Length - 1))
                {
                    if (newString.Length == 0)
                        return newString;
                    return newString.Remove(newString.Length - 1);
                }
            }
            return string.Empty;
        }
    }
}
