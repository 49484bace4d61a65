/*
 * Supplies property descriptions localized from a resource set, falling back to a default text.
 * The resource key goes to the base attribute, and each read of Description builds a resource
 * manager from the resource class's module and namespace, then looks that key up in the culture
 * named by a system setting.
 */
using System;
using System.ComponentModel;
using System.Resources;
using System.Globalization;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.PosPrint.Common
{
    public class UDescriptionAttribute : DescriptionAttribute
    {
        private string _DefaultDescription;
        private Type _resClass;
        public string DefaultDescription
        {
            get { return _DefaultDescription; }
            set { _DefaultDescription = value; }
        }

        public UDescriptionAttribute(string resKey, string defaultDescription)
            : base(resKey)
        {
            this.DefaultDescription = defaultDescription;
            this.ResClass = typeof(UFIDA_Retail_PosPrint_Common);
        }

        public UDescriptionAttribute(string resKey, string defaultDescription, Type resClass)
            : base(resKey)
        {
            this.DefaultDescription = defaultDescription;
            this.ResClass = resClass;
        }

        public Type ResClass
        {
            get { return _resClass; }
            set { _resClass = value; }
        }

        public override string Description
        {
            get
            {
                // For module "Print.dll" and namespace "A.B" this gives "Print.A.B"; a module name
                // without a dot adds nothing before the namespace.
                string resFileEntry = ResClass.Module.Name.Substring(0, ResClass.Module.Name.LastIndexOf(".") + 1) + ResClass.Namespace;
                ResourceManager resMgr = new ResourceManager(resFileEntry, ResClass.Assembly);
                CultureInfo culture = new CultureInfo(SysPara.GetString("UICultureName"));  
                string desp = resMgr.GetString(this.DescriptionValue, culture);
                // A missing or empty resource entry yields the default description.
                return string.IsNullOrEmpty(desp) ? this.DefaultDescription : desp;
            }
        }
    }
}
