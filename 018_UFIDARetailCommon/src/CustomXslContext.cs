using System;
using System.Linq;
using System.Reflection;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Xsl;

namespace UFIDA.Retail.Common
{
    /// <summary>
    /// XPath context for the template and menu conditions. A function with the "selsaro" prefix
    /// calls the public static SysPara method of that name (selsaro:IsPreSale()); a variable
    /// ($StoreType) reads the system setting of that name.
    /// </summary>
    public class CustomXslContext : XsltContext
    {
        public CustomXslContext()
        {
        }

        public CustomXslContext(NameTable table) : base(table)
        {
        }

        public override IXsltContextFunction ResolveFunction(string prefix, string name, XPathResultType[] argTypes)
        {
            MethodInfo method = typeof(SysPara).GetMethods(BindingFlags.Public | BindingFlags.Static)
                .FirstOrDefault(m => m.Name == name && m.GetParameters().Length == argTypes.Length);
            return method == null ? null : new SysParaFunction(method);
        }

        public override IXsltContextVariable ResolveVariable(string prefix, string name)
        {
            return new SysParaVariable(name);
        }

        public override int CompareDocument(string baseUri, string nextbaseUri)
        {
            return 0;
        }

        public override bool PreserveWhitespace(XPathNavigator node)
        {
            return true;
        }

        public override bool Whitespace
        {
            get { return true; }
        }

        private class SysParaFunction : IXsltContextFunction
        {
            private readonly MethodInfo method;

            public SysParaFunction(MethodInfo method)
            {
                this.method = method;
            }

            public int Minargs
            {
                get { return method.GetParameters().Length; }
            }

            public int Maxargs
            {
                get { return method.GetParameters().Length; }
            }

            public XPathResultType ReturnType
            {
                get { return method.ReturnType == typeof(bool) ? XPathResultType.Boolean : XPathResultType.String; }
            }

            public XPathResultType[] ArgTypes
            {
                get { return method.GetParameters().Select(p => XPathResultType.Any).ToArray(); }
            }

            public object Invoke(XsltContext xsltContext, object[] args, XPathNavigator docContext)
            {
                ParameterInfo[] parameters = method.GetParameters();
                object[] values = new object[args.Length];
                for (int i = 0; i < args.Length; i++)
                {
                    object arg = args[i] is XPathNodeIterator ? ((XPathNodeIterator)args[i]).Current.Value : args[i];
                    values[i] = Convert.ChangeType(arg, parameters[i].ParameterType);
                }
                object result = method.Invoke(null, values);
                return result is bool ? result : Convert.ToString(result);
            }
        }

        private class SysParaVariable : IXsltContextVariable
        {
            private readonly string name;

            public SysParaVariable(string name)
            {
                this.name = name;
            }

            public bool IsLocal
            {
                get { return false; }
            }

            public bool IsParam
            {
                get { return false; }
            }

            public XPathResultType VariableType
            {
                get { return XPathResultType.String; }
            }

            public object Evaluate(XsltContext xsltContext)
            {
                return SysPara.GetString(name);
            }
        }
    }
}
