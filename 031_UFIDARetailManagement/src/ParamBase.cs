/*
 * Shared base for parameter items: holds the name, attached data object, description and a
 * protected string value that each subclass sets in its constructor. Two static collections, a
 * name-to-value table and a value list, are shared by every instance of every subclass. IsNumeric
 * is the check subclasses use to decide whether a raw value is kept or replaced.
 */
using System;
using System.Collections;

namespace UFIDA.Retail.Management
{
    public class ParamBase
    {
        private string _name;
        private object _data;
        /// <summary>
        /// The base constructor leaves this unset; it stays null until a subclass assigns it.
        /// </summary>
        protected string _value;
        private string _desc;
        private static string[] _valuelist = null;
        private static Hashtable _namelist = null;

        /// <summary>
        /// 参数的名值集合
        /// </summary>
        [System.ComponentModel.Browsable(false)]
        public static Hashtable ValueObjs
        {
            get
            {
                // Created on first read, so the getter never returns null unless the setter stored
                // null, and then the next read makes a fresh empty table.
                if (_namelist == null)
                {
                    _namelist = new Hashtable();
                }
                return _namelist;
            }
            set
            {
                _namelist = value;
            }
        }

        /// <summary>
        /// 参数的值集合
        /// </summary>
        [System.ComponentModel.Browsable(false)]
        public static string[] ValueList
        {
            get
            {
                // No default is built here, so this is null until something assigns it.
                return _valuelist;
            }
            set
            {
                _valuelist = value;
            }
        }

        /// <summary>
        /// 判断字符串是否为数值型，如果是，返回true，反之返回false
        /// </summary>
        protected bool IsNumeric(string Value)
        {
            bool Result = false;
            try
            {
                // Int32.Parse accepts an optional sign and surrounding spaces, so "-5" passes.
                // "1.5", "3000000000" (overflow) and null all throw, and the catch turns that into
                // false.
                Int32.Parse(Value);
                Result = true;

            }
            catch
            {

            }

            return Result;


        }
        /// <summary>
        /// 得到参数的值
        /// </summary>
        public string GetValue()
        {
            return _value;
        }

        public object GetDataObject()
        {
            return _data;
        }

        public string GetDescription()
        {
            return _desc;
        }



        /// <summary>
        /// 构造函数
        /// </summary>
        /// <param name="Name">参数的名称</param>
        /// <param name="oData">参数对象</param>
        public ParamBase(string Name, object oData, string Desc)
        {
            _name = Name;
            _data = oData;
            _desc = Desc;
        }

        /// <summary>
        /// 参数的名称
        /// </summary>
        [System.ComponentModel.Category("系统参数")]
        [System.ComponentModel.Description("参数的名称")]
        public string 名称
        {
            get
            {
                return _name;
            }
        }

        /// <summary>
        /// 重写ToString()
        /// </summary>
        public override string ToString()
        {
            // For a name of X this gives "X参数项".
            return _name + "参数项";
        }

    }
}
