/*
 * Returns the local current time in the current culture's short time pattern, and ignores any
 * arguments.
 */
using System;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class CurrentTimeFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            return DateTime.Now.ToShortTimeString();
        }
    }
}
