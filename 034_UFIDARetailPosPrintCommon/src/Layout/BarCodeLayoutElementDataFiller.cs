/*
 * Resolves the expression stored on a barcode element into its printable text. It also defines
 * three expression functions the value parser can dispatch to: a conditional choice, a row
 * position label such as "3/5", and the maximum of an expression over a source table's rows. Each
 * function splits its own ValueText into parameters and evaluates them against the shared parse
 * context.
 */
using System;
using System.Collections.Generic;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.PosPrint.Common.ValueParse;
using UFIDA.Retail.PosPrint.Utility;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class BarCodeLayoutElementDataFiller : LayoutElementDataFiller
    {
        private BarCodeLayoutElement barcodeLayoutElement;

        public BarCodeLayoutElementDataFiller(BarCodeLayoutElement barcodeLayoutElement)
        {
            this.barcodeLayoutElement = barcodeLayoutElement;
        }

        public override void FillData(IValueParseContext context)
        {
            FillText(context);
        }
        private void FillText(IValueParseContext context)
        {
            // An empty or null Value leaves Text unchanged rather than clearing it, so whatever
            // Text held before filling is what gets printed.
            if (String.IsNullOrEmpty(barcodeLayoutElement.Value))
            {
                return;
            }
            FunctionParser fn = FunctionParserFactory.GetValueParser(barcodeLayoutElement.Value, context);
            object obj = fn.Parse();

            // A null parse result becomes an empty string, so Text is never set to null here.
            if (obj == null)
            {
                barcodeLayoutElement.Text = string.Empty;
            }
            else
            {
                barcodeLayoutElement.Text = obj.ToString();
            }
        }
    }
}

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class IfFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<string> list = FunctionParserHelper.GetParameterList(this.ValueText);
            if (list.Count != 3)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0010);
            }
            // Only the branch the condition selects is evaluated; the other parameter is never
            // parsed.
            bool condition = Convert.ToBoolean(this.ParseParameterValue(list[0]));
            if (condition)
            {
                return this.ParseParameterValue(list[1]);
            }
            return this.ParseParameterValue(list[2]);
        }
    }

    public class RowOrderFunctionParse : FunctionParser
    {
        public override object Parse()
        {
            List<string> list = FunctionParserHelper.GetParameterList(this.ValueText);
            if (list.Count != 1)
            {
                throw new ArgumentException("");
            }
            string sourceTableExpr = list[0];
            System.Data.DataTable table = this.Context.TemplateDocument.GetSourceTable(sourceTableExpr, this.Context);
            if (table == null)
            {
                return null;
            }
            // CurrentRowIndex is zero-based, so row index 2 of a 5-row table yields "3/5".
            return string.Format("{0}/{1}", this.Context.CurrentRowIndex + 1, table.Rows.Count);
        }
    }

    public class MaxFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<string> list = FunctionParserHelper.GetParameterList(this.ValueText);
            if (list.Count != 2)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0011);
            }
            string expr = list[0];
            string sourceTableExpr = list[1];
            System.Data.DataTable table = this.Context.TemplateDocument.GetSourceTable(sourceTableExpr, this.Context);
            if (table == null)
            {
                throw new Exception(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0012);
            }
            if (table.Rows.Count == 0)
            {
                return null;
            }
            // Starting at double.MinValue means a table whose rows all evaluate to null returns
            // double.MinValue, not null.
            double d = double.MinValue;
            for (int i = 0; i < table.Rows.Count; i++)
            {
                // The row index is written into the shared context so the expression reads row i,
                // and it is left pointing at the last row afterwards. For row values 3, null and 7
                // the result is 7.
                this.Context.CurrentRowIndex = i;
                object o = FunctionParserHelper.ParseValue(expr, this.Context);
                if (o != null)
                {
                    double t = Convert.ToDouble(o);
                    d = Math.Max(d, t);
                }
            }
            return d;
        }
    }
}
