/*
 * A named, typed report parameter carrying a value and display text. ToString returns Text, so
 * lists that display objects show the text. CompareTo orders parameters by Name, which lets
 * collections of them be sorted.
 */
using System;
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Common
{
    public class ReportParameter : IReportParameter, IComparable
    {
        private String name;

        public String Name
        {
            get { return name; }
            set { name = value; }
        }
        private String dataType;

        public String DataType
        {
            get { return dataType; }
            set { dataType = value; }
        }
        private Object value;

        public Object Value
        {
            get { return value; }
            set { this.value = value; }
        }

        private String text;

        public String Text
        {
            get { return text; }
            set { text = value; }
        }

        #region override Object methods

        public override String ToString()
        {
            return Text;
        } 
        #endregion

        #region IComparable Members

        public int CompareTo(object obj)
        {
            if (obj is ReportParameter)
            {
                ReportParameter rp = obj as ReportParameter;
                // The names are compared with culture-sensitive string comparison. A null Name on
                // this instance throws, while a null name on the other parameter sorts first.
                return Name.CompareTo(rp.Name);
            }
            // Any argument that is not a ReportParameter, including null, throws a plain
            // Exception.
            throw new Exception("The method or operation is not ReportParameter.");
        }

        #endregion
    }
}
