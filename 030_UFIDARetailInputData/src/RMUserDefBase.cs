/*
 * Settings object for one user-defined field. It pairs data rules, such as use, length limits,
 * fixed length, validation, decimal places and archive link, with display settings for the control
 * that edits the field, such as type, size, caption, label position, grid column and lookup
 * template. Apart from constructor defaults it has only get/set properties that read and write
 * their backing fields directly; no property checks or converts its value.
 */
namespace UFIDA.Retail.InputData
{
    public class RMUserDefBase
    {
        /// <summary>
        /// The fields up to _condition describe the stored data, and those from _assembly on
        /// describe the edit control and where it is placed.
        /// </summary>
        private string _userDef_BasePKID;
        private string _item;
        private bool _used;
        private int _maxLen;
        private int _length;
        private bool _fixLength;
        private bool _checkVal;
        private bool _input;
        private bool _archive;
        private bool _multiInput;
        private string _defaultVal;
        private int _decimalDigits;
        private int _dataSource;
        /// <summary>
        /// _relArchive and _relField are not set in the constructor, so they stay null until
        /// assigned, while every other string field starts with a value.
        /// </summary>
        private string _relArchive;
        private string _relField;
        private string _condition;

        private string _assembly;
        private string _ctlType;
        private string _ctlName;
        /// <summary>
        /// Width, height, position, grid column, page size and maximum text length are kept as
        /// strings even though they hold numbers.
        /// </summary>
        private string _ctlWidth;
        private string _ctlHeight;
        private string _ctlCaption;
        private string _ctlPosition;    //1上2下3左4右
        private string _ctlCrow;        //自定义项显示在明细表第几列（0不在明细表显示）
        private string _ctlIsclear;
        private string _ctlInitParamsValue;
        private string _ctlTextMaxLen;
        private string _template;
        private string _pageNumber;
        private bool _ctlEnable;
        private string _DetailctlName;
        private string _Format;
        private string _DefaultValue;
        private string _inincludedSQL;
        private string _class;
        private string _textDataType;

        /// <summary>
        /// 构造函数
        /// </summary>
        public RMUserDefBase()
        {
            _userDef_BasePKID = "";
            _item = "";
            _used = false;
            _maxLen = 0;
            _length = 0;
            _fixLength = false;
            _checkVal = false;
            _input = false;
            _archive = false;
            _multiInput = false;
            _defaultVal = "";
            // Two decimal places unless overridden.
            _decimalDigits = 2;
            _dataSource = 0;

            _assembly = "1";
            _ctlType = "";
            _ctlName = "";
            // Width and height both start at one.
            _ctlWidth = "1";
            _ctlHeight = "1";
            _ctlCaption = "";
            _ctlPosition = "1";
            _ctlCrow = "0";
            _ctlIsclear = "1";//是否可以删除
            _ctlInitParamsValue = "查询模板";
            _ctlTextMaxLen = "";
            _template = "ref_Employee";
            _pageNumber = "15";
            _ctlEnable = true;
            _DetailctlName = "";
            _Format ="";
            // _DefaultValue starts as "0" while _defaultVal starts empty; they are independent
            // fields exposed by different properties.
            _DefaultValue = "0";
            _inincludedSQL = string.Empty;
            _class = string.Empty;
            // Text is the data type until another is assigned.
            _textDataType = "text"; //默认数据类型为文本
            _condition = "";
        }

        public string Condition
        {
            // Free-form condition text, stored unchanged; it starts empty.
            get { return _condition; }
            set { _condition = value; }
        }

        public string TextDataType
        {
            get { return _textDataType; }
            set { _textDataType = value; }
        }

        public string Class
        {
            get
            {
                // Returns string.Empty until a value is assigned.
                return _class;
            }
            set
            {
                _class = value;
            }
        }

        /// <summary>
        /// inincludedSQL
        /// </summary>
        public string InincludedSQL
        {
            // Starts as string.Empty; the setter stores any value, including null.
            get { return _inincludedSQL; }
            set { _inincludedSQL = value; }
        }

        /// <summary>
        /// 自定义项组件参数集合
        /// </summary>
        public string assembly
        {
            // Starts as "1".
            get { return _assembly; }   //组件
            set { _assembly = value; }
        }

        public string ctlType
        {
            get { return _ctlType; }    //类型：文本1(默认)or 参照2
            set { _ctlType = value; }
        }

        public string ctlName   //当类型为“参照”时，为字段关键字
        {
            // Starts empty.
            get { return _ctlName; }
            set { _ctlName = value; }
        }

        public string ctlWidth
        {
            get { return _ctlWidth; }   //宽度（比一般文本框的个数）
            set { _ctlWidth = value; }
        }

        public string ctlHeight
        {
            get { return _ctlHeight; }  //高度
            set { _ctlHeight = value; }
        }

        public string ctlCaption
        {
            get { return _ctlCaption; } //标题
            set { _ctlCaption = value; }
        }

        public string ctlPosition   //文字标签位置：1上2下3左4右
        {
            get { return _ctlPosition; }
            set { _ctlPosition = value; }
        }

        public string ctlCrow   //自定义项显示在明细表第几列（0不在明细表显示）
        {
            // Starts as "0".
            get { return _ctlCrow; }
            set { _ctlCrow = value; }
        }

        public string ctlIsclear    //是否可以删,
        {
            // Starts as "1".
            get { return _ctlIsclear; }
            set { _ctlIsclear = value; }
        }

        public string ctlInitParamsValue    //默认显示值
        {
            get { return _ctlInitParamsValue; }
            set { _ctlInitParamsValue = value; }
        }

        public string ctlTextMaxLen //  输入框可输入的最大字符个数
        {
            get { return _ctlTextMaxLen; }
            set { _ctlTextMaxLen = value; }
        }

        public string template  //参照模板目前定义集合有ref_Employee员工，ref_Customer客户，ref_Vendor供应商，ref_ItemType,存货类型
        {
            // Starts as ref_Employee.
            get { return _template; }
            set { _template = value; }
        }

        public string pageNumber    //参照窗口显示的行数
        {
            // Starts as "15".
            get { return _pageNumber; }
            set { _pageNumber = value; }
        }

        public bool ctlEnable
        {
            // The only control setting kept as a bool; true by default.
            get { return _ctlEnable; }
            set { _ctlEnable = value; }
        }

        public string DetailctlName //明细表字段名称集合
        {
            // Starts empty.
            get { return _DetailctlName; }
            set { _DetailctlName = value; }
        }

        public string Format
        {
            get { return _Format; }
            set { _Format = value; }
        }

        public string DefaultValue
        {
            // Starts as "0", unlike defaultVal, which starts empty.
            get { return _DefaultValue; }
            set { _DefaultValue = value; }
        }

        /// <summary>
        /// 属性：子系统特性表编码
        /// </summary>
        public string userDef_BasePKID
        {
            get { return _userDef_BasePKID; }
            set { _userDef_BasePKID = value; }
        }
        /// <summary>
        /// 属性：子系统特性表名
        /// </summary>
        public string item
        {
            get { return _item; }
            set { _item = value; }
        }
        /// <summary>
        /// 属性：使用否
        /// </summary>
        public bool used
        {
            get { return _used; }
            set { _used = value; }
        }
        /// <summary>
        /// 属性：最大长度
        /// </summary>
        public int maxLen
        {
            // Starts at 0; the setter accepts any int, including negatives.
            get { return _maxLen; }
            set { _maxLen = value; }
        }
        /// <summary>
        /// 属性：实际长度
        /// </summary>
        public int length
        {
            // Starts at 0, with no link to maxLen enforced here.
            get { return _length; }
            set { _length = value; }
        }
        /// <summary>
        /// 属性：是否固定长度
        /// </summary>
        public bool fixLength
        {
            get { return _fixLength; }
            set { _fixLength = value; }
        }
        /// <summary>
        /// 属性：是否校验
        /// </summary>
        public bool checkVal
        {
            get { return _checkVal; }
            set { _checkVal = value; }
        }
        /// <summary>
        /// 属性：是否录入
        /// </summary>
        public bool input
        {
            get { return _input; }
            set { _input = value; }
        }
        /// <summary>
        /// 属性：是否来自档案
        /// </summary>
        public bool archive
        {
            get { return _archive; }
            set { _archive = value; }
        }
        /// <summary>
        /// 属性：允许多个录入
        /// </summary>
        public bool multiInput
        {
            get { return _multiInput; }
            set { _multiInput = value; }
        }
        /// <summary>
        /// 属性：默认值（字符型）
        /// </summary>
        public string defaultVal
        {
            // Starts empty; it is a separate field from DefaultValue.
            get { return _defaultVal; }
            set { _defaultVal = value; }
        }
        /// <summary>
        /// 属性：小数位数
        /// </summary>
        public int decimalDigits
        {
            // Starts at 2.
            get { return _decimalDigits; }
            set { _decimalDigits = value; }
        }
        /// <summary>
        /// 属性：数据来源
        /// </summary>
        public int dataSource
        {
            // Starts at 0.
            get { return _dataSource; }
            set { _dataSource = value; }
        }
        /// <summary>
        /// 属性：关联档案
        /// </summary>
        public string relArchive
        {
            // Null until assigned.
            get { return _relArchive; }
            set { _relArchive = value; }
        }
        /// <summary>
        /// 属性：对照字段
        /// </summary>
        public string relField
        {
            // Null until assigned.
            get { return _relField; }
            set { _relField = value; }
        }
    }
}
