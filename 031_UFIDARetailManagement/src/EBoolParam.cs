/*
 * Holds a yes/no parameter as the string "1" or "0" and shows it through the 值 property as 是 or 否.
 * This lets a property grid edit it through ChineseBoolConverter.
 */
namespace UFIDA.Retail.Management
{
    /// <summary>
    /// 这最是一个bool参数项
    /// </summary>
    public class EBoolParam : ParamBase
    {
        public EBoolParam(string Name, string Value, object oData, string Desc) : base(Name, oData, Desc)
        {
            // Null, empty or non-integer input is stored as "0". Any other integer text is kept as
            // given, so "5" is stored unchanged but later reads as 否.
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
        [System.ComponentModel.TypeConverter(typeof(ChineseBoolConverter))]
        public string 值
        {
            set
            {
                // Only the exact text 是 gives "1"; anything else, including null, gives "0".
                if (value == "是")
                {
                    _value = "1";
                }
                else
                {
                    _value = "0";
                }
            }
            get
            {
                if ("1" == _value)
                {
                    return "是";
                }

                return "否";
            }
        }
    }
}
