/*
 * Holds one scale's serial-port and data-parsing settings as a mutable, cloneable record. It also
 * supplies static pairs of converters between the labels shown in the settings screen and the enum
 * values saved locally. Several getters substitute a default when the backing field is still null
 * or zero, so a freshly constructed instance already reports usable port values. Each Convert*
 * method turns a label into an enum, and each *View method turns the enum back into a label. Both
 * fall back to a fixed default for anything they do not recognise.
 */
namespace UFIDA.Retail.NPos.DigitalScale {
    using System;

    public class DigitalScaleData : ICloneable {
        private string _Brand;
        private string _Type;
        private string _Port;
        private int _BaudRate;
        private System.IO.Ports.Parity _Parity;
        private int _DataBits;
        private System.IO.Ports.StopBits _StopBits;
        private DataSequence _DataSequence;
        /// <summary>
        /// Starts as empty rather than null, and the getter also maps a later null back to empty.
        /// </summary>
        private string _DataSplite = string.Empty;
        private int _DataReadLength;
        private int _DataReadStart;
        private int _DataLength;
        private int _DataAccuracy;
        /// <summary>
        /// Starts at 1 rather than at the decimal default of 0.
        /// </summary>
        private decimal _ConvertToRate = 1;
        private bool _Enable;
        private DataSendMode _DataSendMode;

        public bool Enable {
            get {
                return _Enable;
            }
            set {
                _Enable = value;
            }
        }

        /// <summary>
        /// 电子磅品牌
        /// </summary>
        public string Brand {
            get {
                // Null reads as empty, so callers need no null check even though the field itself
                // may still be null.
                if(_Brand == null){return  string.Empty;}
                return _Brand;
            }
            set {
                _Brand = value;
            }
        }
        /// <summary>
        /// 电子磅型号
        /// </summary>
        public string Type {
            get {
                if(_Type == null){return  string.Empty;}
                return _Type;
            }
            set {
                _Type = value;
            }
        }
        /// <summary>
        /// 串口名
        /// </summary>
        public string Port {
            get {
                // A null port reads as COM1, but the field stays null until it is set, so Clone
                // copies the null rather than COM1.
                if (_Port == null) { return "COM1"; }
                return _Port;
            }
            set {
                _Port = value;
            }
        }
        /// <summary>
        /// 数据长度
        /// </summary>
        public int DataLength {
            get {
                return _DataLength;
            }
            set {
                _DataLength = value;
            }
        }
        /// <summary>
        /// 波特率
        /// </summary>
        public int BaudRate {
            get {
                // Zero is treated as unset: a value of 0 reads back as 9600, so a stored 0 is
                // never visible to callers.
                if (_BaudRate == 0) { return 9600;}
                return _BaudRate;
            }
            set {
                _BaudRate = value;
            }
        }
        /// <summary>
        /// 数据位
        /// </summary>
        public int DataBits {
            get {
                // As with BaudRate, 0 means unset and reads back as 8.
                if (_DataBits == 0) { return 8; }
                return _DataBits;
            }
            set {
                _DataBits = value;
            }
        }
        /// <summary>
        /// 停止位
        /// </summary>
        public System.IO.Ports.StopBits StopBits {
            get {
                // No default is substituted here; an unset field holds StopBits.None, the enum's
                // zero value.
                return _StopBits;
            }
            set {
                _StopBits = value;
            }
        }
        /// <summary>
        /// 校验位
        /// </summary>
        public System.IO.Ports.Parity Parity {
            get {
                // No default is substituted here; an unset field holds Parity.None, the enum's
                // zero value.
                return _Parity;
            }
            set {
                _Parity = value;
            }
        }
        /// <summary>
        /// 数据序列
        /// </summary>
        public DataSequence DataSequence {
            get {
                // An unset field holds Positive, the first member of DataSequence.
                return _DataSequence;
            }
            set {
                _DataSequence = value;
            }
        }
        /// <summary>
        /// 数据分隔符
        /// </summary>
        public string DataSplite {
            get {
                if(_DataSplite == null){return  string.Empty;}
                return _DataSplite;
            }
            set {
                _DataSplite = value;
            }
        }
        /// <summary>
        /// 数据读取长度
        /// </summary>
        public int DataReadLength {
            get {
                return _DataReadLength;
            }
            set {
                _DataReadLength = value;
            }
        }
        /// <summary>
        /// 数据开始读位置
        /// </summary>
        public int DataReadStart {
            get {
                return _DataReadStart;
            }
            set {
                _DataReadStart = value;
            }
        }
        /// <summary>
        /// 称重精度
        /// </summary>
        public int DataAccuracy {
            get {
                return _DataAccuracy;
            }
            set {
                _DataAccuracy = value;
            }
        }

        #region  从界面转数据库参数(本机保存)
        /// <summary>
        /// The match is exact and case-sensitive. Null or unknown text falls back to StopBits.None,
        /// the same value the none label gives.
        /// </summary>
        public static System.IO.Ports.StopBits ConvertToStopBits(string value) {
            switch (value) {
                case "无":
                    return System.IO.Ports.StopBits.None;
                case "1":
                    return System.IO.Ports.StopBits.One;
                case "1.5":
                    return System.IO.Ports.StopBits.OnePointFive;
                case "2":
                    return System.IO.Ports.StopBits.Two;
                default:
                    return System.IO.Ports.StopBits.None;
            }
        }
        #endregion

        #region  从数据库转界面参数(本机保存)
        /// <summary>
        /// Inverse of ConvertToStopBits, so each of the four listed values survives a round trip;
        /// for example OnePointFive gives "1.5", which converts back to OnePointFive. Any other
        /// value is shown as the none label.
        /// </summary>
        public static string StopBitsView(System.IO.Ports.StopBits stopBits) {
            switch (stopBits) {
                case System.IO.Ports.StopBits.None:
                    return "无";
                case System.IO.Ports.StopBits.One:
                    return "1";
                case System.IO.Ports.StopBits.OnePointFive:
                    return "1.5";
                case System.IO.Ports.StopBits.Two:
                    return "2";
                default:
                    return "无";
            }
        }
        #endregion

        #region  从界面转数据库参数(本机保存)
        /// <summary>
        /// Besides the none, odd and even labels, the digits "0" and "1" select Space and Mark
        /// parity, where the parity bit is fixed at 0 or 1. Null or unknown text gives Parity.None.
        /// </summary>
        public static System.IO.Ports.Parity ConvertToParity(string value) {
            switch (value)
            {
                case "无":
                    return System.IO.Ports.Parity.None;
                case "0":
                    return System.IO.Ports.Parity.Space;
                case "1":
                    return System.IO.Ports.Parity.Mark;
                case "奇数":
                    return System.IO.Ports.Parity.Odd;
                case "偶数":
                    return System.IO.Ports.Parity.Even;

                default:
                    return System.IO.Ports.Parity.None;
            }
        }
        #endregion

        #region  从数据库转界面参数(本机保存)
        /// <summary>
        /// Inverse of ConvertToParity: Space shows as "0" and Mark as "1", and any unlisted value
        /// shows as the none label.
        /// </summary>
        public static string ParityView(System.IO.Ports.Parity parity) {
            switch (parity)
            {
                case System.IO.Ports.Parity.None:
                    return "无";
                case System.IO.Ports.Parity.Space:
                    return "0";
                case System.IO.Ports.Parity.Mark:
                    return "1";
                case System.IO.Ports.Parity.Odd:
                    return "奇数";
                case System.IO.Ports.Parity.Even:
                    return "偶数";

                default:
                    return "无";
            }
        }
        #endregion

        #region  从界面转数据库参数(本机保存)
        /// <summary>
        /// Only the two listed labels are recognised; anything else, including null, yields
        /// Positive, which is also the enum's default.
        /// </summary>
        public static DataSequence ConvertToDataSequence(string value) {
            switch (value) {
                case "正序":
                    return DataSequence.Positive;
                case "反序":
                    return DataSequence.Reverse;
                default:
                    return DataSequence.Positive;
            }
        }
        #endregion

        #region  从数据库转界面参数(本机保存)
        /// <summary>
        /// Inverse of ConvertToDataSequence; an out-of-range value shows the same label as
        /// Positive.
        /// </summary>
        public static string DataSequenceView(DataSequence dataSequence) {
            switch (dataSequence) {
                case DataSequence.Positive:
                    return "正序";
                case DataSequence.Reverse:
                    return "反序";
                default:
                    return "正序";
            }
        }
        #endregion

        /// <summary>
        /// 转换率
        /// </summary>
        public decimal ConvertToRate {
            get {
                return _ConvertToRate;
            }
            set {
                _ConvertToRate = value;
            }
        }

        /// <summary>
        /// 数据发送方式
        /// </summary>
        public DataSendMode DataSendMode {
            get {
                return _DataSendMode;
            }
            set {
                _DataSendMode = value;
            }
        }

        #region  从界面转数据库参数(本机保存)
        /// <summary>
        /// Unrecognised labels give Stable, the same value an unset DataSendMode field holds.
        /// </summary>
        public static DataSendMode ConvertToDataSendMode(string value) {
            switch (value) {
                case "稳定模式":
                    return DataSendMode.Stable;
                case "连续模式":
                    return DataSendMode.Continuous;
                default:
                    return DataSendMode.Stable;
            }
        }
        #endregion

        #region  从数据库转界面参数(本机保存)
        /// <summary>
        /// Inverse of ConvertToDataSendMode; an out-of-range value shows the Stable label.
        /// </summary>
        public static string DataSendModeView(DataSendMode dataSendMode) {
            switch (dataSendMode) {
                case DataSendMode.Stable:
                    return "稳定模式";
                case DataSendMode.Continuous:
                    return "连续模式";
                default:
                    return "稳定模式";
            }
        }
        #endregion

        #region ICloneable 成员

        /// <summary>
        /// A shallow copy is a full copy here, because every field is a value type or an immutable
        /// string. Editing the clone therefore never changes the original.
        /// </summary>
        public object Clone() {
            return this.MemberwiseClone();
        }

        #endregion
    }
}
