/*
 * Integer parameter whose 值 property is read-only in the property grid and is parsed from the
 * stored string on each read.
 */
using System;

namespace UFIDA.Retail.Management
{
    public class NEIntParam : ParamBase
    {
        public NEIntParam(string Name, string Value, object oData, string Desc) : base(Name, oData, Desc)
        {
            // Invalid text falls back to "0", so "abc" reads back as 0.
            if (Value == null || Value.Length <= 0 || !IsNumeric(Value))
            {
                Value = "0";
            }
            this._value = Value;
        }

        /// <summary>
        /// 参数的值
        /// </summary>
        [System.ComponentModel.Category("系统参数")]
        [System.ComponentModel.Description("参数的值")]
        [System.ComponentModel.TypeConverter(typeof(System.ComponentModel.UInt16Converter))]
        public int 值
        {
            get
            {
                // _value passed the Int32.Parse check in the constructor, so this conversion
                // matches it.
                return System.Convert.ToInt32(_value);
            }
        }
    }
}
