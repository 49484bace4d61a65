/*
 * Holds one business entry's settings as a value: assembly and type names, template, help link,
 * expression, menu name and a UI kind parsed from text.
 */
using System;

namespace UFIDA.Retail.ControlPanel
{
    struct BusinessNode
    {
        public string AssemblyName;
        public string TypeName;
        public string Template;
        public string HelpLink;
        public string Expression;
        public UITypes UIType;
        public string MenuName;
        public BusinessNode(string assembly, string type, string template,string uitype, string helplink, string expr, string menuName) {
            AssemblyName = assembly;
            TypeName = type;
            Template = template;
            HelpLink = helplink;
            Expression = expr;
            MenuName = menuName;
            // The UI kind is matched after trimming and upper-casing, so " list " gives List. Any
            // other text, including empty, falls back to Normal. A null uitype throws here.
            switch (uitype.Trim().ToUpper())
            {
                case "LIST" :
                    UIType = UITypes.List;
                    break;
                case "VOUCHER" :
                    UIType = UITypes.Voucher;
                    break;
                case "DIALOG" :
                    UIType = UITypes.Dialog;
                    break;
                case "CDXS":
                    UIType = UITypes.Cdxs;
                    break;
                default:
                    UIType = UITypes.Normal;
                    break;
            }
        }
    }
}
