/*
 * Holds the settings of one user-defined configuration entry as a flat set of read/write
 * properties. Each property is backed by its own private field and has no checks, conversion or
 * change events. The constructor is the only shown code that assigns values before a caller does,
 * so it fixes the starting state of every entry. Many size, position and flag settings are kept as
 * strings, so any reader must parse them itself.
 */
namespace UFIDA.Retail.RetailReceipt {
    /// <summary>
    /// 自定义配置表的基类
    /// </summary>
    public class RMUserDefBase {
        //需要扩充UserDef表时，基类内也要一同更改，写一新类继承此类。如RMUserDefWebStore
        string _userDef_BasePKID;
        /// <summary>
        /// Stored and returned exactly as given; it starts as an empty string, not null.
        /// </summary>
        public string userDef_BasePKID {
            set { _userDef_BasePKID = value;}
            get { return _userDef_BasePKID;}
        }
        string _item;
        public string item {
            set { _item = value;}
            get { return _item;}
        }
        bool _used;
        public bool used {
            set { _used = value;}
	        get { return _used;}
        }
        int _maxLen;
        /// <summary>
        /// maxLen and length are independent values that both start at 0; nothing here ties one to
        /// the other or checks that length stays within maxLen.
        /// </summary>
        public int maxLen {
            set { _maxLen = value;}
	        get { return _maxLen;}
        }
        int _length;
        public int length {
            set { _length = value;}
	        get { return _length;}
        }
        bool _fixLength;
        public bool fixLength {
            set { _fixLength = value;}
	        get { return _fixLength;}
        }
        bool _checkVal;
        public bool checkVal {
            set { _checkVal = value;}
	        get { return _checkVal;}
        }
        bool _input;
        public bool input {
            set { _input = value;}
	        get { return _input;}
        }
        bool _archive;
        public bool archive {
            set { _archive = value;}
	        get { return _archive;}
        }
        bool _multiInput;
        public bool multiInput {
            set { _multiInput = value;}
	        get { return _multiInput;}
        }
        string _defaultVal ;
        public string defaultVal {
            set { _defaultVal = value;}
	        get { return _defaultVal;}
        }
        /// <summary>
        /// 小数点后位数
        /// </summary>
        int _decimalDigits;
        /// <summary>
        /// Starts at 2 rather than 0, so an entry that never sets it keeps two digits after the
        /// decimal point.
        /// </summary>
        public int decimalDigits {
            set { _decimalDigits = value;}
	        get { return _decimalDigits;}
        }
        int _dataSource ;
        public int dataSource {
            set { _dataSource = value;}
	        get { return _dataSource;}
        }
        /// <summary>
        /// 关联档案。暂时为SQL中Table里面的字段名
        /// </summary>
        string _relArchive;
        /// <summary>
        /// Unlike the other string settings, the constructor sets neither this nor relField, so
        /// both read as null until a caller assigns them.
        /// </summary>
        public string relArchive {
            set { _relArchive = value;}
	        get { return _relArchive;}
        }
        string _relField;
        /// <summary>
        /// 关联属性
        /// </summary>
        public string relField {
            set { _relField = value;}
	        get { return _relField;}
        }

        /// <summary>
        /// 多维录入关联的属性
        /// </summary>
        private string _condition;
        public string Condition
        {
            set { _condition = value; }
            get { return _condition; }
        }
        /// <summary>
        /// Gives nearly every setting a starting value: flags start false, most text settings start
        /// empty, and several number-like strings start at "1" or "0". Some fields are written
        /// directly and others through their setters; because the setters only store the value,
        /// both routes give the same result.
        /// </summary>
        public RMUserDefBase()
        {
            this._userDef_BasePKID = "";
            this._item = "";
            this._used = false;
            this._maxLen = 0;
            this._length = 0;
            this._fixLength = false;
            this._checkVal = false;
            this._input = false;
            this._archive = false;
            this._multiInput = false;
            _defaultVal = "";
            this._decimalDigits = 2;
            this._dataSource = 0;
            assembly = "1";

            ctlType = "";
            ctlName = "";
            // Width and height start as the text "1", not as numbers; a caller that needs a size
            // must parse these strings.
            ctlWidth = "1";
            ctlHeight = "1";
            ctlCaption = "";
            ctlPosition = "1";
            ctlCrow = "0";
            ctlIsclear = "1";
            ctlInitParamsValue = "查询模板";
            ctlTextMaxLen = "";

            // These start with non-empty values, so an entry that never sets them still carries
            // "ref_Employee" as template and "15" as pageNumber.
            template = "ref_Employee";
            pageNumber = "15";
            _ctlEnable = true;
            DetailctlName = "";
            Format = "";
            // DefaultValue starts at "0" while defaultVal starts at ""; they use separate fields,
            // so setting one leaves the other unchanged.
            DefaultValue = "0";
            _inincludedSQL = string.Empty;
            _class = string.Empty;
            _textDataType = "text";
            _condition = "";
           
           
        }
        /// <summary>
        /// 查询类文本框的查询字段
        /// </summary>
        private string _textDataType;
        /// <summary>
        /// Starts as "text", while the other query settings, Class and InincludedSQL, start empty.
        /// </summary>
        public string TextDataType
        {
            set { _textDataType = value; }
            get { return _textDataType; }
        }
        /// <summary>
        /// 查询类文本框的取值字段
        /// </summary>
        private string _class;
        public string Class
        {
            set { _class = value; }
            get { return _class; }
        }
        /// <summary>
        /// 查找帶回撥出條件ex: "InincludedSQL":"[Richtext1]='2008-11-10' and [TB1]='200811050000000096'"
        /// </summary>
        private string _inincludedSQL;
        /// <summary>
        /// Kept as the raw text it is given; nothing here parses or checks it.
        /// </summary>
        public string InincludedSQL
        {
            set { _inincludedSQL = value; }
            get { return _inincludedSQL; }
        }
        //构件所属包名(1.计算器构件、2.日期构件、3.多维录入构件、4.查询类构件)
        string _assembly;
        /// <summary>
        /// A number written as text, "1" by default; the setter accepts any string.
        /// </summary>
        public string assembly
        {
            set { _assembly = value; }
            get { return _assembly; }
        }
        //构件类型
        string _ctlType;
        //构件类型(rtlLabel-Label构件、rtlTextBox-文本构件、rtlAddition-Addition构件、rtlChecked-Checked构件、rtlChecked1-Checked2构件、rtlChecked2-Checked3构件、rtlChecked3-Checked4构件、rtlChecked4-Checked5构件、rtlReadCard-读卡构件、)
        public string ctlType
        {
            set { _ctlType = value; }
            get { return _ctlType; }
        }
        //构件Name
        string _ctlName;
        //构件Name
        public string ctlName
        {
            set { _ctlName = value; }
            get { return _ctlName; }
        }
        /// <summary>
        /// 构件宽度
        /// </summary>
        private string _ctlWidth;
        public string ctlWidth
        {
            set { _ctlWidth = value; }
            get { return _ctlWidth; }
        }
        //构件高度
        string _ctlHeight;
        //构件高度
        public string ctlHeight
        {
            set { _ctlHeight = value; }
            get { return _ctlHeight; }
        }
        //构件标题
        string _ctlCaption;
        //构件标题
        public string ctlCaption
        {
            set { _ctlCaption = value; }
            get { return _ctlCaption; }
        }
        //构件显示位置
        string _ctlPosition;
        //构件显示位置(1为头，2为体，3为尾)
        public string ctlPosition
        {
            set { _ctlPosition = value; }
            get { return _ctlPosition; }
        }
        //构件左边距离
        string _ctlCrow;
        //构件左边距离(图1.1：构件左边距离示意图)
        public string ctlCrow
        {
            set { _ctlCrow = value; }
            get { return _ctlCrow; }
        }
        //构件是否可清空  （0为不可清空，1为可清空）
        string _ctlIsclear;
        //构件是否可清空  （0为不可清空，1为可清空）
        public string ctlIsclear
        {
            // Meant to hold "0" or "1" as text, but the setter stores any string without checking
            // it.
            set { _ctlIsclear = value; }
            get { return _ctlIsclear; }
        }
        //传递给构件的初始化参数值
        string _ctlInitParamsValue;
        //传递给构件的初始化参数值
        public string ctlInitParamsValue
        {
            set { _ctlInitParamsValue = value; }
            get { return _ctlInitParamsValue; }
        }
        //构件文本框显示文本的最大缓冲长度
        string _ctlTextMaxLen;
        //构件文本框显示文本的最大缓冲长度
        public string ctlTextMaxLen
        {
            set { _ctlTextMaxLen = value; }
            get { return _ctlTextMaxLen; }
        }
        //构件弹出网页的档案模板
        string _template;
        //构件弹出网页的档案模板
        public string template
        {
            set { _template = value; }
            get { return _template; }
        }
        //树结构或榜单显示的数据行数(如果是榜单)
        string _pageNumber;
        //树结构或榜单显示的数据行数(如果是榜单)
        public string pageNumber
        {
            set { _pageNumber = value; }
            get { return _pageNumber; }
        }
        //构件是否可用
        bool _ctlEnable;
        //构件是否可用
        public bool ctlEnable
        {
            // The only flag the constructor sets to true, so new entries start enabled.
            set { _ctlEnable = value; }
            get { return _ctlEnable; }
        }
        string _DetailctlName;
        public string DetailctlName
        {
            set { _DetailctlName = value; }
            get { return _DetailctlName; }
        }
        string _Format;
        /// <summary>
        /// 控件格式化
        /// </summary>
        public string Format
        {
            // Starts empty; the string is stored as given and is not applied to any value here.
            set { _Format = value; }
            get { return _Format; }
        }
        string _DefaultValue;
        /// <summary>
        /// 控件默认值
        /// </summary>
        public string DefaultValue
        {
            set { _DefaultValue = value; }
            get { return _DefaultValue; }
        }
    }
}
