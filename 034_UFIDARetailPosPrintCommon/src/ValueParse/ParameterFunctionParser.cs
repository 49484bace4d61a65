/*
 * Resolves a single parameter reference. Leading '@' characters are stripped, and the name is then
 * looked up among the template document's parameters through Context. If there is no Context or no
 * matching parameter, the value comes from the PosPrintConfig settings with the same name.
 */
using System;
using System.Collections.Generic;
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class ParameterFunctionParser : FunctionParser
    {
        #region implement FunctionParser

        public override object Parse()
        {
            List<String> parameterList = FunctionParserHelper.GetParameterList(ValueText);

            if (parameterList.Count != 1)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0009);
            }

            String parameterName = parameterList[0];
            // Every leading '@' is removed, so "@@Shop" becomes "Shop", while "@" alone becomes
            // empty and throws below.
            parameterName = parameterName.TrimStart('@');

            if (String.IsNullOrEmpty(parameterName))
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0023);
            }

            if (Context != null)
            {
                IReportParameter reportParameter = Context.TemplateDocument.GetParameter(parameterName);

                if (reportParameter != null)
                {
                    // A parameter that is found is returned even when its Value is null, so the
                    // configuration fallback applies only when the parameter is absent.
                    return reportParameter.Value;
                }
            }
            object setting = PosPrintConfig.Instance.GetSetting(parameterName);
            return setting;
        } 

        #endregion
    }
}
