/*
 * A string converter that offers the names of the printers installed on this machine as standard
 * values for a property editor. Because the list is not exclusive, other text can still be typed.
 */
using System.ComponentModel;
using System.Drawing.Printing;

namespace UFIDA.Retail.Common
{
    /// <summary>
    /// 获取系统所有打印机列表
    /// </summary>
    public class PrinterList : StringConverter
    {
        public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
        {
            return new StandardValuesCollection(PrinterSettings.InstalledPrinters);
        }
        public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
        {
            return false;
        }
        public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
        {
            return true;
        }
    }
}
