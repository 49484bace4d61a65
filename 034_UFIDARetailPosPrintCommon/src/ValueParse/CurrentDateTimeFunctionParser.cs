/*
 * Returns the local current date and time as a string in the current culture's default format, and
 * ignores any arguments.
 */
using System;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class CurrentDateTimeFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            return DateTime.Now.ToString();
        }
    }
}
