/*
 * Holds a flat set of settings for one user-defined item as public read/write properties: strings,
 * flags and integers. The constructor seeds every backing field except relArchive and relField,
 * which start as null. Each property only stores and returns its own backing field, and no member
 * reads another, so callers can set properties in any order. Any checking or conversion of values
 * is left to the code that uses the object.
 */
namespace UFIDA.Retail.InputData
{
    public class UserDefBase
    {
        /// <summary>
        /// Seeds defaults so that, right after construction, every property except relArchive and
        /// relField returns a non-null value. Those two are never assigned here and read as null
        /// until set.
        /// </summary>
        public UserDefBase()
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
            // decimalDigits is the only integer seeded with a nonzero value, 2. maxLen, length and
            // dataSource all start at 0.
            _decimalDigits = 2;
            _dataSource = 0;

            // Several settings from here on hold numbers as text, for example ctlWidth "1",
            // ctlCrow "0" and pageNumber "15". Code that needs them as numbers must parse them,
            // and the setters accept text that does not parse.
            _assembly = "1";
            _ctlType = "";
            _ctlName = "";
            _ctlWidth = "1";
            _ctlHeight = "1";
            _ctlCaption = "";
            _ctlPosition = "1";
            _ctlCrow = "0";
            _ctlIsclear = "1";
            // ctlInitParamsValue and template start with fixed non-empty text rather than empty
            // strings. An instance that never sets them still carries these values.
            _ctlInitParamsValue = "查询模板";
            _ctlTextMaxLen = "";
            _template = "ref_Employee";
            _pageNumber = "15";
            // ctlEnable is the only flag seeded true. Every other bool in this class starts false.
            _ctlEnable = true;
            _DetailctlName = "";
            _Format = "";
            // DefaultValue starts as "0" while defaultVal starts empty. They are separate fields,
            // and setting one leaves the other unchanged.
            _DefaultValue = "0";
            // string.Empty is the same value as "", so these fields start out like the other empty
            // strings above.
            _inincludedSQL = string.Empty;
            _class = string.Empty;
            _textDataType = "text";
            _condition = "";
        }

        /// <summary>
        /// 查询过滤条件
        /// </summary>
        private string _condition;
        /// <summary>
        /// This and every other property is a plain pass-through. The setter stores the value as
        /// given, including null or empty strings, with no trimming or validation.
        /// </summary>
        public string Condition
        {
            get { return _condition; }
            set { _condition = value; }
        }
        /// <summary>
        /// textbox数据类型
        /// </summary>
        private string _textDataType;
        public string TextDataType
        {
            get { return _textDataType; }
            set { _textDataType = value; }

        }
        /// <summary>
        /// 类名
        /// </summary>
        private string _class;
        public string Class
        {
            get { return _class; }
            set { _class = value; }
        }

        

        private string _inincludedSQL;
        public string InincludedSQL
        {
            get { return _inincludedSQL; }
            set { _inincludedSQL = value; }
        }

        private string _assembly;
        /// <summary>
        /// Several public names start in lower case, and some differ only in case from a
        /// neighbour's style, such as DefaultValue beside defaultVal. Code that finds properties by
        /// name must match the exact spelling.
        /// </summary>
        public string assembly
        {
            get { return _assembly; }
            set { _assembly = value; }
        }

        private string _ctlType;
        public string ctlType
        {
            get { return _ctlType; }
            set { _ctlType = value; }
        }
        private string _ctlName;
        public string ctlName
        {
            get { return _ctlName; }
            set { _ctlName = value; }
        }
        private string _ctlWidth;
        public string ctlWidth
        {
            get { return _ctlWidth; }
            set { _ctlWidth = value; }
        }
        private string _ctlHeight;
        public string ctlHeight
        {
            get { return _ctlHeight; }
            set { _ctlHeight = value; }
        }
        private string _ctlCaption;
        public string ctlCaption
        {
            get { return _ctlCaption; }
            set { _ctlCaption = value; }
        }
        private string _ctlPosition;
        public string ctlPosition
        {
            get { return _ctlPosition; }
            set { _ctlPosition = value; }
        }
        private string _ctlCrow;
        public string ctlCrow
        {
            get { return _ctlCrow; }
            set { _ctlCrow = value; }
        }
        private string _ctlIsclear;
        public string ctlIsclear
        {
            get { return _ctlIsclear; }
            set { _ctlIsclear = value; }
        }
        private string _ctlInitParamsValue;
        public string ctlInitParamsValue
        {
            get { return _ctlInitParamsValue; }
            set { _ctlInitParamsValue = value; }
        }
        private string _ctlTextMaxLen;
        public string ctlTextMaxLen
        {
            get { return _ctlTextMaxLen; }
            set { _ctlTextMaxLen = value; }
        }
        private string _template;
        public string template
        {
            get { return _template; }
            set { _template = value; }
        }
        private string _pageNumber;
        public string pageNumber
        {
            get { return _pageNumber; }
            set { _pageNumber = value; }
        }

        /// <summary>
        /// The only bool among the control settings. Its default comes from the constructor, not
        /// from the field declaration.
        /// </summary>
        private bool _ctlEnable;
        public bool ctlEnable
        {
            get { return _ctlEnable; }
            set { _ctlEnable = value; }
        }
        private string _DetailctlName;
        public string DetailctlName
        {
            get { return _DetailctlName; }
            set { _DetailctlName = value; }
        }

        private string _Format;
        public string Format
        {
            get { return _Format; }
            set { _Format = value; }
        }
        private string _DefaultValue;
        public string DefaultValue
        {
            get { return _DefaultValue; }
            set { _DefaultValue = value; }
        }


        private string _userDef_BasePKID;
        public string userDef_BasePKID
        {
            get { return _userDef_BasePKID; }
            set { _userDef_BasePKID = value; }
        }

        private string _item;
        public string item
        {
            get { return _item; }
            set { _item = value; }
        }


        private bool _used;
        public bool used
        {
            get { return _used; }
            set { _used = value; }
        }

        /// <summary>
        /// maxLen and length are independent integers. Nothing ties them to each other or to
        /// fixLength, so length may be set above maxLen without error.
        /// </summary>
        private int _maxLen;
        public int maxLen
        {
            get { return _maxLen; }
            set { _maxLen = value; }
        }

        private int _length;
        public int length
        {
            get { return _length; }
            set { _length = value; }
        }

        private bool _fixLength;
        public bool fixLength
        {
            get { return _fixLength; }
            set { _fixLength = value; }
        }

        private bool _checkVal;
        public bool checkVal
        {
            get { return _checkVal; }
            set { _checkVal = value; }
        }

        private bool _input;
        public bool input
        {
            get { return _input; }
            set { _input = value; }
        }

        private bool _archive;
        public bool archive
        {
            get { return _archive; }
            set { _archive = value; }
        }

        private bool _multiInput; 
        public bool multiInput
        {
            get { return _multiInput; }
            set { _multiInput = value; }
        }
        
        private string _defaultVal;
        public string defaultVal
        {
            get { return _defaultVal; }
            set { _defaultVal = value; }
        }

        /// <summary>
        /// No range check is made. Negative or very large digit counts are stored as given.
        /// </summary>
        private int _decimalDigits;
        public int decimalDigits
        {
            get { return _decimalDigits; }
            set { _decimalDigits = value; }
        }

        /// <summary>
        /// dataSource is an int with default 0. Any meaning of its values is decided by the code
        /// that reads it.
        /// </summary>
        private int _dataSource;
        public int dataSource
        {
            get { return _dataSource; }
            set { _dataSource = value; }
        }


        /// <summary>
        /// relArchive and relField are the only fields the constructor leaves unset, so their
        /// getters return null on a new instance. Test for null before using them.
        /// </summary>
        private string _relArchive;
        public string relArchive
        {
            get { return _relArchive; }
            set { _relArchive = value; }
        }

        private string _relField;
        public string relField
        {
            get { return _relField; }
            set { _relField = value; }
        }




    }
}
