/*
 * Base for objects that load data into a layout element from an IValueParseContext. The default
 * FillData does nothing. FillDataChildren passes the same context on to each child's FillData in
 * list order.
 */
using System.Collections.Generic;
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public abstract class LayoutElementDataFiller
    {
        public virtual void FillData(IValueParseContext context)
        {
        }

        /// <summary>
        /// 根据数据上下文 填充数据
        /// </summary>
        /// <param name="context"></param>
        protected void FillDataChildren(IValueParseContext context, List<ILayoutElement> childrenLayoutElementList)
        {
            // Each child must be a LayoutElement; any other ILayoutElement makes the foreach cast
            // throw.
            foreach (LayoutElement element in childrenLayoutElementList)
            {
                element.FillData(context);
            }
        }
    }
}
