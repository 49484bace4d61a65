/*
 * Lets a property's category name come from a resource file, showing a fallback text when no entry
 * is found. The constructor passes the resource key to CategoryAttribute, which calls
 * GetLocalizedString with that key to get the shown name. The resource base name is built from the
 * ResClass module's file name and namespace, and ResClass defaults to
 * UFIDA_Retail_PosPrint_Common.
 */
using System;
using System.Text;

using System.ComponentModel;
using System.Globalization;
using System.Resources;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.PosPrint.Common
{
    /// <summary>
    /// Category特性
    /// </summary>
    public class UCategoryAttribute : CategoryAttribute
    {
        /// <summary>
        /// Text shown when the resource holds no entry for the key.
        /// </summary>
        private string _DefaultCategory;
        /// <summary>
        /// Type whose assembly, module and namespace locate the resource file.
        /// </summary>
        private Type _resClass;
        public string DefaultCategory
        {
            set
            {
                _DefaultCategory = value;
            }
            get
            {
                return _DefaultCategory;
            }
        }
        public Type ResClass
        {
            set
            {
                _resClass = value;
            }
            get
            {
                return _resClass;
            }
        }
        public UCategoryAttribute(string resKey, string defaultCategory)
            : base(resKey)
        { 
            this.DefaultCategory = defaultCategory; 
            this.ResClass = typeof(UFIDA_Retail_PosPrint_Common);
        }

        public UCategoryAttribute(string resKey, string defaultCategory, Type resClass):base(resKey)
        {
            this.DefaultCategory = defaultCategory;
            this.ResClass = resClass;
        }
        protected override string GetLocalizedString(string value)
        { 
            // Base name is the module name up to and including its last dot, plus the namespace:
            // module "A.dll" with namespace "N" gives "A.N"; a module name with no dot gives just
            // "N".
            ResourceManager localResource = new ResourceManager(ResClass.Module.Name.Substring(0, ResClass.Module.Name.LastIndexOf(".") + 1) + ResClass.Namespace, ResClass.Assembly);

            CultureInfo cultureInfo = new CultureInfo(SysPara.GetString("UICultureName"));
            string localValue = localResource.GetString(value);
            // ResourceManager.GetString returns null for a missing key, so both null and empty
            // fall back to DefaultCategory.
            if (string.IsNullOrEmpty(localValue))
                return this.DefaultCategory;
            return localValue;
        }
    }
}
