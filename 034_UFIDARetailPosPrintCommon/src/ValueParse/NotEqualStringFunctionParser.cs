/*
 * Returns whether two operands differ as strings.
 */
using System;
using System.Collections.Generic;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class NotEqualStringFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<string> paramterList = FunctionParserHelper.GetParameterList(this.ValueText);
            // When there is no parameter list, the result counts as not equal.
            if (paramterList == null)
            {
                return true;
            }
            if (paramterList.Count != 2)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0009);
            }
            string leftText = paramterList[0].ToString();
            string rightText = paramterList[1].ToString();
            // Only operands that start with "@" are evaluated. All other operands are compared as
            // they are written.
            if (leftText.StartsWith("@"))
            {
                leftText = this.ParseParameterValue(leftText).ToString();
            }
            if (rightText.StartsWith("@"))
            {
                rightText = this.ParseParameterValue(rightText).ToString();
            }

            // The string != operator compares ordinally, so case and spaces matter.
            return leftText != rightText;
        }
    }
}
