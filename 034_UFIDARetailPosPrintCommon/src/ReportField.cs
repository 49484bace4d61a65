/*
 * Describes one selectable report field: its name, display text, value expression, data type and a
 * stored field type, which are read from and written to a "Field" XML element. GetFieldType
 * ignores the stored Type and infers a type from the shape of Value. Fields sort by Name through
 * IComparable, and ToString shows Text.
 */
using System;
using System.Xml;
using UFIDA.Retail.PosPrint.Utility;

namespace UFIDA.Retail.PosPrint.Common
{
    public class ReportField : IComparable 
    {
        public ReportField()
        {
          
        }

        private string name;

        public string Name
        {
            get { return name; }
            set { name = value; }
        }
        
        private string text;

        public string Text
        {
            get { return text; }
            set { text = value; }
        }

        private string value;

        public string Value
        {
            get { return this.value; }
            set { this.value = value; }
        }

        private string dataType;

        public string DataType
        {
            get { return dataType; }
            set { dataType = value; }
        }

        private ReportFieldType type;

        public ReportFieldType Type
        {
            get { return type;  }
            set { type = value; }
        }

        /// <summary>
        /// Missing attributes become empty strings. A Type string that matches no case, including a
        /// differently spelled one, leaves Type unchanged.
        /// </summary>
        public void FromXmlNode(XmlNode xnField)
        {
            Name = XmlHelper.GetAttributeValue(xnField, "Name",string.Empty);
            Text = XmlHelper.GetAttributeValue(xnField, "Text", string.Empty);
            Value = XmlHelper.GetAttributeValue(xnField, "Value", string.Empty);
            string type = XmlHelper.GetAttributeValue(xnField, "Type", string.Empty);
            // The case labels match the enum member names that ToXmlNode writes through
            // Type.ToString, so a saved field reads back with the same Type.
            switch (type)
            {
                case "DataField":
                    Type = ReportFieldType.DataField;
                    break;
                case "Formula":
                    Type = ReportFieldType.Formula;
                    break;
                case "Parameter":
                    Type = ReportFieldType.Parameter;
                    break;
                case "Specail":
                    Type = ReportFieldType.Specail;
                    break;
            }
            
           
        }
        
        public ReportFieldType GetFieldType()
        {
            return GetReportFieldType();
        }

        /// <summary>
        /// All four attributes are written unconditionally, including empty ones.
        /// </summary>
        public XmlNode ToXmlNode(XmlDocument xdTemplate)
        {
            XmlNode xnField = xdTemplate.CreateElement("Field");
            XmlHelper.AddAttribute(xdTemplate, xnField, "Name", Name);
            XmlHelper.AddAttribute(xdTemplate, xnField, "Text", Text);
            XmlHelper.AddAttribute(xdTemplate, xnField, "Value", Value);
            XmlHelper.AddAttribute(xdTemplate, xnField, "Type", Type.ToString());
            return xnField;
        }

        

        /// <summary>
        /// The checks run in a fixed order and the first match wins. Operator words give Formula,
        /// an adjacent "@@" gives Specail, exactly one '@' gives Parameter, three dot-separated
        /// parts give DataField, and anything else gives Formula. A null Value throws.
        /// </summary>
        private ReportFieldType GetReportFieldType()
        {
            // The check is case-sensitive and matches anywhere in the text, so "plus(a,b)" is a
            // Formula, as is any value that merely contains "plus".
            if (Value.Contains("multiply")
                || Value.Contains("divide")
                || Value.Contains("subtract")
                || Value.Contains("plus"))
            {
                return ReportFieldType.Formula;
            }

            char[] valueChar = Value.ToCharArray();
            int count = 0;
            // Only adjacent '@' characters count here: "@@PageNo" is Specail, but "@a@b" has two
            // separate '@' and falls through to the later checks.
            for (int i = 0; i < valueChar.Length; i++)
            {
                if (i+1 < valueChar.Length &&valueChar[i].ToString() == "@" && valueChar[i+1].ToString() == "@")
                {
                    return ReportFieldType.Specail;
                }
            }

            foreach (char c in valueChar)
            {
                if (c == '@')
                {
                    count++;
                }
            }

            // A value with exactly one '@', such as "@StoreName", is a Parameter even if it also
            // contains dots.
            if (count ==1)
            {
                return ReportFieldType.Parameter;
            }

            
            // Exactly two dots are needed: "a.b.c" is a DataField, while "a.b" and "a.b.c.d" fall
            // through to Formula.
            if (Value.Split('.').Length== 3 )
            {
                return ReportFieldType.DataField;
            }

            return ReportFieldType.Formula;

            
            
        }

        public override string ToString()
        {
            return Text;
        }

        #region IComparable 成员

        /// <summary>
        /// Fields compare by Name with string.CompareTo. A field with a null Name throws here, and
        /// a non-ReportField argument throws ArgumentException.
        /// </summary>
        public int CompareTo(object obj)
        {
            if (obj is ReportField)
            {
                ReportField rf = obj as ReportField;
                return Name.CompareTo(rf.Name);
            }
            else
            {
                throw new ArgumentException("object is not a ReportField");
            }
        }

        #endregion
    }
}
