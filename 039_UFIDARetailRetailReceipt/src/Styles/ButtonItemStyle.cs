/*
 * Supplies button sizing, gradient colours and two ways of choosing button background colours from
 * a fixed palette of ten light colours. GetNewColor picks a random palette colour that is not yet
 * among the values of a Hashtable the caller passes in. GetNewColor2 hands out palette colours in
 * order to category names and remembers them in the static ItemTypeNames list, so every caller in
 * the process shares one name-to-colour mapping. Both methods return WhiteSmoke once the palette
 * is used up. The constructor gives item buttons a 91 by 47 size, a blue gradient and an 8-point
 * font.
 */
namespace UFIDA.Retail.RetailReceipt.Styles {
    using System;
    using System.Drawing;
    using System.Collections;
    using System.Collections.Generic;

    public class ButtonItemStyle : ButtonStyle {
        /// <summary>
        /// 获得颜色数组
        /// </summary>
        public static Color [] ItemColors =  new Color[10] {Color.AliceBlue, Color.LightBlue,
			Color.LightCoral, Color.LightCyan, Color.LightGoldenrodYellow, 
			Color.LightGreen, Color.LightPink, Color.LightSalmon,
			Color.LightSkyBlue, Color.LightYellow};

        public static List<string> ItemTypeNames = new List<string>();

        private static Random rendom = new Random();

        //产生不重复的随机颜色
        public static Color GetNewColor(System.Collections.Hashtable colors) {
            if (ItemColors == null || ItemColors.Length == 0)
                return System.Drawing.Color.WhiteSmoke;
            int sjs = rendom.Next(ItemColors.Length);
            Color curColor = ItemColors[sjs];
            if(colors != null && colors.Count>0) {
                if (colors.Count >= ItemColors.Length)
                    return System.Drawing.Color.WhiteSmoke;
                else if (colors.ContainsValue(curColor))
                    return GetNewColor(colors);
            }

            return curColor;
        }

        //通过分类为按钮赋背景色
        public static Color GetNewColor2(string strItemTypeName) {
            if (ItemColors == null || ItemColors.Length == 0)
                return System.Drawing.Color.WhiteSmoke;
            if(ItemTypeNames== null)
                return System.Drawing.Color.WhiteSmoke; 
            int curIndex=ItemTypeNames.IndexOf(strItemTypeName);
            if(curIndex<0 && ItemTypeNames.Count<10) {
                ItemTypeNames.Add(strItemTypeName);
                return ItemColors[ItemTypeNames.Count-1];
            }
            else if (curIndex >= 0)
                return ItemColors[curIndex];
            else
                return System.Drawing.Color.WhiteSmoke; 
        }
        /// <summary>
        /// Every branch of the screen-size test sets the same 91 by 47 size.
        /// </summary>
        public ButtonItemStyle() {
            Rectangle aRec = CurScreenRec;
            if(aRec.Width <= 800)
            {
                ButtonWidth = 91;
                ButtonHeight = 47;
            }
            else if(aRec.Height <= 600)
            {
                ButtonWidth = 91;
                ButtonHeight = 47;
            }
            else
            {
                ButtonWidth = 91;
                ButtonHeight = 47;
            }
            base.DefaultStartColor = System.Drawing.Color.FromArgb(214, 230,251);
            base.DefaultEndColor = System.Drawing.Color.FromArgb(154, 187,234);
            FontEmSize = 8.0f;
        }

        public override int ButtonHeight
        {
            get{
                return base.ButtonHeight;
            }
            set{
                base.ButtonHeight = value;
            }
        }

        public override int ButtonWidth
        {
            get{
                return base.ButtonWidth;
            }
            set{
                base.ButtonWidth = value;
            }
        }
        public override Color DefaultStartColor {
            get {
                return base.DefaultStartColor;
            }
            set {
                base.DefaultStartColor = value;
            }
        }

        public override Color DefaultEndColor {
            get {
                return base.DefaultEndColor;
            }
            set {
                base.DefaultEndColor = value;
            }
        }
    }
}
