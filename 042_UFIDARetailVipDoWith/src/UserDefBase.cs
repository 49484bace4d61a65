/*
 * A plain settings holder for one user-defined item: its storage rules (lengths, decimal digits,
 * data source, defaults) and the look of an input control (type, size, caption, position,
 * template, page size). The parameterless constructor gives almost every field a default, and the
 * public get/set properties read and write those fields directly, with no checks, conversions or
 * side effects. Nothing in the class ties one field to another, so callers must keep related
 * values consistent themselves. There is no static state; each instance carries its own settings.
 */
namespace UFIDA.Retail.VipDoWith
{
    public class UserDefBase
    {
        /// <summary>
        /// Identifier of the record this instance describes; it starts as an empty string rather
        /// than null.
        /// </summary>
        private string _userDef_BasePKID;
        private string _item;
        private bool _used;
        /// <summary>
        /// maxLen and length are independent integers; nothing here checks that length stays within
        /// maxLen or that either is non-negative.
        /// </summary>
        private int _maxLen;
        private int _length;
        private bool _fixLength;
        private bool _checkVal;
        private bool _input;
        private bool _archive;
        private bool _multiInput;
        /// <summary>
        /// _defaultVal and _DefaultValue below are separate fields with separate properties, so
        /// setting one leaves the other unchanged.
        /// </summary>
        private string _defaultVal;
        private int _decimalDigits;
        private int _dataSource;
        /// <summary>
        /// _relArchive and _relField get no value in the constructor, so on a new instance they
        /// read as null until assigned.
        /// </summary>
        private string _relArchive;
        private string _relField;
        private string _assembly;
        /// <summary>
        /// The control settings from here on are kept as strings, even where they hold numbers,
        /// such as width, height, position and page size.
        /// </summary>
        private string _ctlType;
        private string _ctlName;
        private string _ctlWidth;
        private string _ctlHeight;
        private string _ctlCaption;
        private string _ctlPosition;
        private string _ctlCrow;
        private string _ctlIsclear;
        private string _ctlInitParamsValue;
        private string _ctlTextMaxLen;
        private string _template;
        private string _pageNumber;
        private bool _ctlEnable;
        private string _DetailctlName;
        private string _Format;
        /// <summary>
        /// Starts as "0", unlike _defaultVal, which starts as an empty string.
        /// </summary>
        private string _DefaultValue;
        private string _textDataType;

        /// <summary>
        /// Sets the defaults a new instance exposes before any property is assigned. Callers that
        /// only override a few properties inherit the rest from here.
        /// </summary>
        public UserDefBase()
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
            this._defaultVal = "";
            // Defaults to 2, so a reader that never assigns decimalDigits sees two decimal places
            // rather than zero.
            this._decimalDigits = 2;
            this._dataSource = 0;
            // The string fields below that default to "1" or "0" hold numeric text. A caller
            // needing a number must parse it: for example, pageNumber's "15" parses to 15.
            this._assembly = "1";
            this._ctlType = "";
            this._ctlName = "";
            this._ctlWidth = "1";
            this._ctlHeight = "1";
            this._ctlCaption = "";
            this._ctlPosition = "1";
            this._ctlCrow = "0";
            this._ctlIsclear = "1";
            // Defaults to a fixed non-empty literal, so the control's initial parameter is never
            // empty on a new instance.
            this._ctlInitParamsValue = "查询模板";
            // Empty by default; unlike the other numeric text fields, this one would fail
            // int.Parse until a value is set.
            this._ctlTextMaxLen = "";
            // Default template name used when a caller does not assign one.
            this._template = "ref_Employee";
            // Page size as text, "15" by default.
            this._pageNumber = "15";
            // The only control flag that starts true; every other bool in the class starts false.
            this._ctlEnable = true;
            this._DetailctlName = "";
            this._Format = "";
            this._DefaultValue = "0";
            this._textDataType = "text";
        }

        /// <summary>
        /// Each property below is a direct pass-through to its backing field: any value is
        /// accepted, including null for strings, and is returned unchanged.
        /// </summary>
        public string assembly
        {
            get
            {
                return this._assembly;
            }
            set
            {
                this._assembly = value;
            }
        }

        public string ctlType
        {
            get
            {
                return this._ctlType;
            }
            set
            {
                this._ctlType = value;
            }
        }

        public string ctlName
        {
            get
            {
                return this._ctlName;
            }
            set
            {
                this._ctlName = value;
            }
        }

        public string ctlWidth
        {
            get
            {
                return this._ctlWidth;
            }
            set
            {
                this._ctlWidth = value;
            }
        }

        public string ctlHeight
        {
            get
            {
                return this._ctlHeight;
            }
            set
            {
                this._ctlHeight = value;
            }
        }

        public string ctlCaption
        {
            get
            {
                return this._ctlCaption;
            }
            set
            {
                this._ctlCaption = value;
            }
        }

        public string ctlPosition
        {
            get
            {
                return this._ctlPosition;
            }
            set
            {
                this._ctlPosition = value;
            }
        }

        public string ctlCrow
        {
            get
            {
                return this._ctlCrow;
            }
            set
            {
                this._ctlCrow = value;
            }
        }

        public string ctlIsclear
        {
            get
            {
                return this._ctlIsclear;
            }
            set
            {
                this._ctlIsclear = value;
            }
        }

        public string ctlInitParamsValue
        {
            get
            {
                return this._ctlInitParamsValue;
            }
            set
            {
                this._ctlInitParamsValue = value;
            }
        }

        public string ctlTextMaxLen
        {
            get
            {
                return this._ctlTextMaxLen;
            }
            set
            {
                this._ctlTextMaxLen = value;
            }
        }

        public string template
        {
            get
            {
                return this._template;
            }
            set
            {
                this._template = value;
            }
        }

        public string pageNumber
        {
            get
            {
                return this._pageNumber;
            }
            set
            {
                this._pageNumber = value;
            }
        }

        public bool ctlEnable
        {
            get
            {
                return this._ctlEnable;
            }
            set
            {
                this._ctlEnable = value;
            }
        }

        public string DetailctlName
        {
            get
            {
                return this._DetailctlName;
            }
            set
            {
                this._DetailctlName = value;
            }
        }

        public string Format
        {
            get
            {
                return this._Format;
            }
            set
            {
                this._Format = value;
            }
        }

        /// <summary>
        /// Distinct from defaultVal; the two do not mirror each other, so code reading one will not
        /// see writes to the other.
        /// </summary>
        public string DefaultValue
        {
            get
            {
                return this._DefaultValue;
            }
            set
            {
                this._DefaultValue = value;
            }
        }

        public string userDef_BasePKID
        {
            get
            {
                return this._userDef_BasePKID;
            }
            set
            {
                this._userDef_BasePKID = value;
            }
        }

        public string item
        {
            get
            {
                return this._item;
            }
            set
            {
                this._item = value;
            }
        }

        public bool used
        {
            get
            {
                return this._used;
            }
            set
            {
                this._used = value;
            }
        }

        /// <summary>
        /// No bound is enforced against length; a caller can set maxLen lower than length.
        /// </summary>
        public int maxLen
        {
            get
            {
                return this._maxLen;
            }
            set
            {
                this._maxLen = value;
            }
        }

        public int length
        {
            get
            {
                return this._length;
            }
            set
            {
                this._length = value;
            }
        }

        /// <summary>
        /// Stores the flag only; this class does not make length and maxLen agree when it is true.
        /// </summary>
        public bool fixLength
        {
            get
            {
                return this._fixLength;
            }
            set
            {
                this._fixLength = value;
            }
        }

        public bool checkVal
        {
            get
            {
                return this._checkVal;
            }
            set
            {
                this._checkVal = value;
            }
        }

        public bool input
        {
            get
            {
                return this._input;
            }
            set
            {
                this._input = value;
            }
        }

        public bool archive
        {
            get
            {
                return this._archive;
            }
            set
            {
                this._archive = value;
            }
        }

        public bool multiInput
        {
            get
            {
                return this._multiInput;
            }
            set
            {
                this._multiInput = value;
            }
        }

        /// <summary>
        /// Starts as an empty string, while DefaultValue starts as "0"; pick the property the
        /// consuming code actually reads.
        /// </summary>
        public string defaultVal
        {
            get
            {
                return this._defaultVal;
            }
            set
            {
                this._defaultVal = value;
            }
        }

        /// <summary>
        /// Accepts any int, including negatives; the default is 2.
        /// </summary>
        public int decimalDigits
        {
            get
            {
                return this._decimalDigits;
            }
            set
            {
                this._decimalDigits = value;
            }
        }

        /// <summary>
        /// Integer code with a default of 0; no set of allowed values is checked here.
        /// </summary>
        public int dataSource
        {
            get
            {
                return this._dataSource;
            }
            set
            {
                this._dataSource = value;
            }
        }

        /// <summary>
        /// Unlike the other string properties, this can return null on a fresh instance because the
        /// constructor leaves it unset.
        /// </summary>
        public string relArchive
        {
            get
            {
                return this._relArchive;
            }
            set
            {
                this._relArchive = value;
            }
        }

        /// <summary>
        /// Also null until assigned, for the same reason as relArchive; callers should check for
        /// null before using it.
        /// </summary>
        public string relField
        {
            get
            {
                return this._relField;
            }
            set
            {
                this._relField = value;
            }
        }
    }
}
