/*
 * Display-name attribute for properties that looks up its text in embedded resources on every
 * read, using the resource key and the culture named by the system parameter UICultureName. It
 * falls back to the given default text when the lookup yields null or an empty string.
 */
using System;
using System.Text;
using System.ComponentModel;
using System.Resources;
using System.Reflection;
using System.Globalization;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.PosPrint.Common
{
    public class UDisplayNameAttribute : DisplayNameAttribute
    {
        private string _DefaultDispalyName;
        private Type _resClass;

        public string DefaultDispalyName
        {
            get { return _DefaultDispalyName; }
            set { _DefaultDispalyName = value; }
        }
        public Type ResClass
        {
            get { return _resClass; }
            set { _resClass = value; }
        }

        public UDisplayNameAttribute(string resKey, string defaultDisplayName)
            : base(resKey)
        {
            this.DefaultDispalyName = defaultDisplayName;
            // Without an explicit resource class, the library's common resource class supplies the
            // assembly and the namespace.
            this.ResClass = typeof(UFIDA_Retail_PosPrint_Common);
        }

        public UDisplayNameAttribute(string resKey, string defaultDisplayName, Type resClass)
            : base(resKey)
        {
            this.DefaultDispalyName = defaultDisplayName;
            this.ResClass = resClass;
        }

        public override string DisplayName
        {
            get
            {
                // The base name is the module file name up to and including its last dot, followed
                // by the resource class's namespace: module "A.B.dll" and namespace "X.Y" give
                // "A.B.X.Y". A new ResourceManager is built on every read.
                ResourceManager rm = new ResourceManager(ResClass.Module.Name.Substring(0, ResClass.Module.Name.LastIndexOf(".") + 1) + ResClass.Namespace , ResClass.Assembly);
                System.Globalization.CultureInfo cultureInfo = new CultureInfo(UFIDA.Retail.Common.SysPara.GetString("UICultureName"));
                // DisplayNameValue holds the resKey passed to the constructor, not display text.
                string disp = rm.GetString((base.DisplayNameValue), cultureInfo);

                if (string.IsNullOrEmpty(disp))
                {
                    return DefaultDispalyName;
                }

                return disp;
            }
        }
    }
}
