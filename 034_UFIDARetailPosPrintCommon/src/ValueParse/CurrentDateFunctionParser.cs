/*
 * Returns today's date as a short date string in the current culture, ignoring any parameters.
 */
using System;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    /// <summary>
    /// 当前日期
    /// </summary>
    public class CurrentDateFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            return DateTime.Now.ToShortDateString();
        }
    }
}
