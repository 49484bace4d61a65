/*
 * Drives a desktop test bench for a native card-transaction function. Each transaction path fills
 * the detailed-transaction fields, joins the ticked ones into one fixed-width request string, and
 * passes it to card_trans with a 500-byte reply buffer. It then logs both the request and the
 * reply field by field in listBox_TransLog. The text boxes and code labels hold the request state,
 * and the quick buttons overwrite them before sending; static fields carry values out of the modal
 * input dialogs those buttons open. Pasted hex packets are decoded into the same log by
 * fixed-offset slicing, and the settings tab loads an ini file into its combos.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using System.IO;

namespace WinDllCsharpDemo
{
    public partial class Form1 : Form
    {
        #region Dll_import

        /// <summary>
        /// The request goes in as a string and the reply is written into the caller's byte array.
        /// Every caller here sizes that array at 500 bytes, and DataShow_PosToDll reads the first
        /// 274 of them. No caller in this file examines the int result, so the reply is logged
        /// whatever it holds.
        /// </summary>
        [DllImport("libsand.dll", EntryPoint = "card_trans")]
        private static extern int card_trans(
            int com,
            string strin,
            byte[] strout);

        #endregion Dll_import

        #region My_var

        /// <summary>
        /// Passed as the port argument to each card_trans call in this file. Nothing here reassigns
        /// it, and the COM combo on the settings tab only displays the value read from the ini
        /// file.
        /// </summary>
        int com = 1;        // COM口
        /// <summary>
        /// Raised by one in each DataShow method, so a completed request-and-reply cycle advances
        /// it by two.
        /// </summary>
        int count_trans = 1;    // 记录交易序号
        /// <summary>
        /// Scratch copy of the cash trace number. It is needed because UTool.Addstr updates its
        /// argument through ref, and a control's Text property cannot be passed by ref.
        /// </summary>
        string strTraceTmp = "";// 变量

        /// <summary>
        /// These are static, so one value is shared by every Form1 instance and survives between
        /// transactions. The quick-transaction handlers read them right after their modal dialogs
        /// close, so a field that no dialog sets keeps the previous transaction's value.
        /// </summary>
        private static string amount = "";
        private static string traceno_void = "";
        private static string strOriHostSerial = "";
        private static string strOriTransDate = "";
        private static string strReservedRefound = "";
        /// <summary>
        /// The card type name and code are used only by the network quick buttons. The serial quick
        /// buttons hard-code the no-card-type entry and code 00 instead.
        /// </summary>
        private static string strCardType = "";
        private static string strCardTypeCode = "";

        #endregion My_var

        public Form1()
        {
            InitializeComponent();
            // This must follow InitializeComponent, which wires checkBox1_CheckedChanged. The
            // change from unchecked to checked raises that handler, so every field checkbox starts
            // ticked and a detailed transaction sends all nine fields by default.
            checkBox_SelectAll.Checked = true;
            listBox_TransLog.Items.Clear();

        }

        #region ProFunc

        /// <summary>
        /// Wraps the static field, so a value set through any instance is seen by all; the other
        /// properties in this region follow the same pattern.
        /// </summary>
        public string Amount
        {
            get { return amount; }
            set { amount = value; }
        }

        public string Traceno_void
        {
            get { return traceno_void; }
            set { traceno_void = value; }
        }

        /// <summary>
        /// Original host serial, placed by both refund handlers at the start of the reserved field.
        /// </summary>
        public string strOri_HostSerial
        {
            get { return strOriHostSerial; }
            set { strOriHostSerial = value; }
        }

        /// <summary>
        /// Original transaction date, appended after the host serial and padded on the right to 48
        /// characters by the refund handlers.
        /// </summary>
        public string strOri_TransDate
        {
            get { return strOriTransDate; }
            set { strOriTransDate = value; }
        }

        public string strReserved_Refound
        {
            get { return strReservedRefound; }
            set { strReservedRefound = value; }
        }

        public string str_CardType
        {
            get { return strCardType; }
            set { strCardType = value; }
        }

        /// <summary>
        /// Card type code copied into label_CardTypeCode by the network quick buttons, which sends
        /// it in place of the code bound to the card type combo.
        /// </summary>
        public string str_CardTypeCode
        {
            get { return strCardTypeCode; }
            set { strCardTypeCode = value; }
        }

        #region DataShowFunc
        /// <summary>
        /// Logs the request as the form currently describes it, not the string that was actually
        /// sent, so it must run before any field it reads is changed. Its checkbox tests and field
        /// order mirror GenDataUp, and the two must be edited together. An unticked field still
        /// gets its caption line, just with no value after it.
        /// </summary>
        private void DataShow_DllToPos()
        {
            string strLog;
            strLog = "";
            strLog += "                    TransData: 收银机 --> DLL";
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "操作类型(2 ASC)：     ";
            if (checkBox_OperateType.Checked == true)
            {
                strLog += label_OperateTypeCode.Text;
            }
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "交易类型(2 ASC)：     ";
            if (checkBox_TransType.Checked == true)
            {
                strLog += label_TransTypeCode.Text;
            }
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "卡类型(2 ASC)：       ";
            if (checkBox_CardType.Checked == true)
            {
                strLog += label_CardTypeCode.Text;
            }
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "收银机编号(6 ASC)：   ";
            if (checkBox_CashregNo.Checked == true)
            {
                strLog += textBox_CashregNo.Text;
            }
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "柜员号(6 ASC)：       ";
            if (checkBox_CasherNo.Checked == true)
            {
                strLog += textBox_CasherNo.Text;
            }
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "金额(12 ASC)：        ";
            if (checkBox_Amount.Checked == true)
            {
                // Uses the same zero padding as GenDataUp, so an amount of 1 is logged as
                // 000000000001.
                strLog += textBox_Amount.Text.ToString().PadLeft(12, '0');
            }
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "收银流水号(6 ASC)：   ";
            if (checkBox_CashTraceNo.Checked == true)
            {
                strLog += textBox_CashTraceNo.Text;
            }
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "原交易凭证号(6 ASC)： ";
            if (checkBox_VoidCashTraceNo.Checked == true)
            {
                strLog += textBox_VoidCashTraceNo.Text;
            }
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "预留字段(48 ASC)：    ";
            if (checkBox_Reserved.Checked == true)
            {
                strLog += textBox_Reserved.Text;
            }
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            // Each logged exchange ends with this marker and a blank line, which keep the entries
            // apart in exported files.
            listBox_TransLog.Items.Add("**************************   END   **************************");
            listBox_TransLog.Items.Add("");
            count_trans++;
        }

        /// <summary>
        /// Decodes the reply buffer as consecutive fixed-width ASCII fields laid end to end from
        /// offset 0. Each field is read with UTool.ByteToString, taking the offset and length given
        /// as its first two arguments. Moving or resizing one field shifts every later offset.
        /// </summary>
        private void DataShow_PosToDll(byte[] strout)
        {
            string strLog;
            strLog = "";
            strLog += "                    TransData: POS to Dll";
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "操作类型(2 ASC)：     ";
            strLog += UTool.ByteToString(0, 2, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "交易类型(2 ASC)：     ";
            strLog += UTool.ByteToString(2, 2, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "卡类型(2 ASC)：       ";
            strLog += UTool.ByteToString(4, 2, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "返回码(2 ASC)：       ";
            strLog += UTool.ByteToString(6, 2, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "返回信息(20 ASC)：    ";
            // Reads 40 bytes here, so the next field starts at 8 + 40 = 48.
            strLog += UTool.ByteToString(8, 40, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "收银机编号(6 ASC)：   ";
            strLog += UTool.ByteToString(48, 6, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "柜员号(6 ASC)：       ";
            strLog += UTool.ByteToString(54, 6, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "金额(12 ASC)：        ";
            strLog += UTool.ByteToString(60, 12, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "结算批次(6 ASC)：     ";
            strLog += UTool.ByteToString(72, 6, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "商户号(15 ASC)：      ";
            strLog += UTool.ByteToString(78, 15, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "商户名称(20 ASC)：    ";
            // Also 40 bytes: 93 + 40 = 133, which is where the terminal number begins.
            strLog += UTool.ByteToString(93, 40, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "终端号(8 ASC)：       ";
            strLog += UTool.ByteToString(133, 8, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "卡号(19 ASC)：        ";
            strLog += UTool.ByteToString(141, 19, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "卡有效期(4 ASC)：     ";
            strLog += UTool.ByteToString(160, 4, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "发卡行编码(6 ASC)：   ";
            strLog += UTool.ByteToString(164, 6, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "交易日期(8 ASC)：     ";
            strLog += UTool.ByteToString(170, 8, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "交易时间(6 ASC)：     ";
            strLog += UTool.ByteToString(178, 6, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "授权号(6 ASC)：       ";
            strLog += UTool.ByteToString(184, 6, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "参考号(12 ASC)：      ";
            strLog += UTool.ByteToString(190, 12, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "收银流水号(6 ASC)：   ";
            strLog += UTool.ByteToString(202, 6, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "原收银流水号(6 ASC)： ";
            strLog += UTool.ByteToString(208, 6, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "凭证号(6 ASC)：       ";
            strLog += UTool.ByteToString(214, 6, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "原交易凭证号(6 ASC)： ";
            strLog += UTool.ByteToString(220, 6, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            strLog += "预留字段(48 ASC)：    ";
            // Last field: 226 + 48 = 274 bytes used of the 500-byte buffer.
            strLog += UTool.ByteToString(226, 48, strout);
            listBox_TransLog.Items.Add(strLog);

            strLog = "";
            listBox_TransLog.Items.Add("**************************   END   **************************");
            listBox_TransLog.Items.Add("");
            count_trans++;
        }

        // data gen
        private string GenDataUp()
        {
            // Builds the request by plain concatenation with no separators, so the receiver can
            // only split it by position and every field must already be its full width. With all
            // nine boxes ticked and the voucher and reserved fields padded by button_Ok_Click, the
            // string is 2+2+2+6+6+12+6+6+48 = 90 characters. With no field ticked the result is
            // empty, and most callers check for that before sending.
            string strtmp;
            strtmp = "";
            if (checkBox_OperateType.Checked == true)
            {
                // The designer binds the three code labels to the same binding sources as the type
                // combos, so choosing a type in a combo changes the code shown here.
                strtmp += label_OperateTypeCode.Text;
            }

            if (checkBox_TransType.Checked == true)
            {
                strtmp += label_TransTypeCode.Text;
            }

            if (checkBox_CardType.Checked == true)
            {
                strtmp += label_CardTypeCode.Text;
            }

            if (checkBox_CashregNo.Checked == true)
            {
                strtmp += textBox_CashregNo.Text;
            }

            if (checkBox_CasherNo.Checked == true)
            {
                strtmp += textBox_CasherNo.Text;
            }

            if (checkBox_Amount.Checked == true)
            {
                // Pads on the left with zeros to 12 characters: an empty box sends 000000000000
                // and 250 sends 000000000250. PadLeft never shortens, so longer text would go out
                // whole.
                strtmp += textBox_Amount.Text.ToString().PadLeft(12, '0');
            }

            if (checkBox_CashTraceNo.Checked == true)
            {
                strtmp += textBox_CashTraceNo.Text;
            }

            if (checkBox_VoidCashTraceNo.Checked == true)
            {
                strtmp += textBox_VoidCashTraceNo.Text;
            }

            if (checkBox_Reserved.Checked == true)
            {
                strtmp += textBox_Reserved.Text;
            }

            return strtmp;
        }
        #endregion DataShowFunc

        #region PacketShowFunc
        /// <summary>
        /// Decodes the standard-series header from hex text, two characters per byte. The start
        /// flag and length are shown as they are, and the rest go through UTool.AscHexToStr. The
        /// slices end at 12, 28, 32, 38, 44, 46 and 52, which matches the 52 characters the caller
        /// passes.
        /// </summary>
        private void PacketShow_Head_GLQB(string strPacketIn)
        {
            string strLog;
            strLog = "";
            listBox_TransLog.Items.Add("------------------------------");
            strLog = "*           报文头           *";
            listBox_TransLog.Items.Add(strLog);
            listBox_TransLog.Items.Add("------------------------------");

            strLog = "起始标志(2 ASC)：     ";
            strLog += strPacketIn.Substring(0, 2);
            listBox_TransLog.Items.Add(strLog);

            strLog = "报文长度(4 ASC)：     ";
            strLog += strPacketIn.Substring(2, 4);
            listBox_TransLog.Items.Add(strLog);

            strLog = "控制字(3 ASC)：       ";
            // A 3-byte field takes 6 hex characters; every converted field here spans twice its
            // byte count.
            strLog += UTool.AscHexToStr(strPacketIn.Substring(6, 6));
            listBox_TransLog.Items.Add(strLog);

            strLog = "多应用标识(8 ASC)：   ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(12, 16));
            listBox_TransLog.Items.Add(strLog);

            strLog = "卡类型(2 ASC)：       ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(28, 4));
            listBox_TransLog.Items.Add(strLog);

            strLog = "通讯协议版本(3 ASC)： ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(32, 6));
            listBox_TransLog.Items.Add(strLog);

            strLog = "动态库版本(3 ASC)：   ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(38, 6));
            listBox_TransLog.Items.Add(strLog);

            strLog = "报文续包(2 ASC)：     ";
            strLog += strPacketIn.Substring(44, 2);
            listBox_TransLog.Items.Add(strLog);

            strLog = "超时时间(3 ASC)：     ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(46, 6));
            listBox_TransLog.Items.Add(strLog);
        }

        /// <summary>
        /// Body of a standard-series request to the terminal: 520 hex characters. Nine short fields
        /// end at character 120, followed by 200 bytes of card data shown as four 100-character
        /// slices on separate lines.
        /// </summary>
        private void PacketShow_Body_GLQB_DllToPos(string strPacketIn, string strHeadType)
        {
            string strLog;
            strLog = "";
            listBox_TransLog.Items.Add("------------------------------");
            strLog = "*           报文体           *";
            listBox_TransLog.Items.Add(strLog);
            listBox_TransLog.Items.Add("------------------------------");

            strLog = "操作类型(2 ASC)：     ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(0, 4));
            listBox_TransLog.Items.Add(strLog);

            strLog = "交易类型(2 ASC)：     ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(4, 4));
            listBox_TransLog.Items.Add(strLog);

            strLog = "收银机编号(6 ASC)：   ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(8, 12));
            listBox_TransLog.Items.Add(strLog);

            strLog = "柜员号(6 ASC)：       ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(20, 12));
            listBox_TransLog.Items.Add(strLog);

            strLog = "交易金额(12 ASC)：    ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(32, 24));
            listBox_TransLog.Items.Add(strLog);

            strLog = "收银机流水号(6 ASC)： ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(56, 12));
            listBox_TransLog.Items.Add(strLog);

            strLog = "原交易日期(8 ASC)：   ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(68, 16));
            listBox_TransLog.Items.Add(strLog);

            strLog = "原交易凭证号(6 ASC)： ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(84, 12));
            listBox_TransLog.Items.Add(strLog);

            strLog = "原交易参考号(12 ASC)：";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(96, 24));
            listBox_TransLog.Items.Add(strLog);

            strLog = "卡信息(200 ASC)：     ";
            // From here each line decodes 100 hex characters, that is 50 bytes of card data:
            // 120..220, 220..320, 320..420 and 420..520.
            strLog += UTool.AscHexToStr(strPacketIn.Substring(120, 100));
            listBox_TransLog.Items.Add(strLog);

            strLog = "               ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(220, 100));
            listBox_TransLog.Items.Add(strLog);

            strLog = "               ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(320, 100));
            listBox_TransLog.Items.Add(strLog);

            strLog = "               ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(420, 100));
            listBox_TransLog.Items.Add(strLog);
        }

        /// <summary>
        /// Decodes the application-series header, whose layout depends on direction. REQUEST takes
        /// 38 characters starting with a two-character flag, while the reply form takes 36 and
        /// starts at the length. The type string is compared literally, so the caller must pass
        /// exactly REQUEST or PESPOND; any other value prints only the banner.
        /// </summary>
        private void PacketShow_Head_GLQT(string strPacketIn, string strHeadType)
        {
            listBox_TransLog.Items.Add("------------------------------");
            string strLog = "*           报文头           *";
            listBox_TransLog.Items.Add(strLog);
            listBox_TransLog.Items.Add("------------------------------");

            if (strHeadType == "REQUEST")
            {
                strLog = "起始标志(2 ASC)：     ";
                strLog += strPacketIn.Substring(0, 2);
                listBox_TransLog.Items.Add(strLog);

                strLog = "报文长度(4 ASC)：     ";
                strLog += strPacketIn.Substring(2, 4);
                listBox_TransLog.Items.Add(strLog);

                strLog = "多应用标识符(8 ASC)： ";
                strLog += UTool.AscHexToStr(strPacketIn.Substring(6, 16));
                listBox_TransLog.Items.Add(strLog);

                strLog = "OBLIGATE(5 ASC)：     ";
                strLog += UTool.AscHexToStr(strPacketIn.Substring(22, 10));
                listBox_TransLog.Items.Add(strLog);

                strLog = "动态库版本(3 ASC)：   ";
                strLog += UTool.AscHexToStr(strPacketIn.Substring(32, 6));
                listBox_TransLog.Items.Add(strLog);
            }
            else if (strHeadType == "PESPOND")
            {
                strLog = "报文长度(4 ASC)：     ";
                strLog += strPacketIn.Substring(0, 4);
                listBox_TransLog.Items.Add(strLog);

                strLog = "多应用标识符(8 ASC)： ";
                strLog += UTool.AscHexToStr(strPacketIn.Substring(4, 16));
                listBox_TransLog.Items.Add(strLog);

                strLog = "OBLIGATE(5 ASC)：     ";
                strLog += UTool.AscHexToStr(strPacketIn.Substring(20, 10));
                listBox_TransLog.Items.Add(strLog);

                strLog = "动态库版本(3 ASC)：   ";
                strLog += UTool.AscHexToStr(strPacketIn.Substring(30, 6));
                listBox_TransLog.Items.Add(strLog);
            }
        }

        /// <summary>
        /// Expects exactly the four-character tail the caller slices off: the end flag and then the
        /// LRC, both shown as raw hex without conversion.
        /// </summary>
        private void PacketShow_End(string strPacketIn)
        {
            listBox_TransLog.Items.Add("------------------------------");
            string strLog = "*           报文尾           *";
            listBox_TransLog.Items.Add(strLog);
            listBox_TransLog.Items.Add("------------------------------");

            strLog = "报文结束标志(2 ASC)： ";
            strLog += strPacketIn.Substring(0, 2);
            listBox_TransLog.Items.Add(strLog);

            strLog = "LRC验证(2 ASC)：      ";
            strLog += strPacketIn.Substring(2, 2);
            listBox_TransLog.Items.Add(strLog);
        }

        /// <summary>
        /// Decodes the cash-register request layout: nine fields over 180 hex characters
        /// (4+4+4+12+12+24+12+12+96). It is used both for a whole pasted packet and for the body of
        /// an application-series request to the terminal, and strMsgType supplies only the banner
        /// line.
        /// </summary>
        private void PacketShow_CashToDll(string strPacketIn, string strMsgType)
        {
            listBox_TransLog.Items.Add("------------------------------");
            listBox_TransLog.Items.Add(strMsgType);
            listBox_TransLog.Items.Add("------------------------------");

            string strLog = "操作类型(2 ASC)：     ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(0, 4));
            listBox_TransLog.Items.Add(strLog);

            strLog = "交易类型(2 ASC)：     ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(4, 4));
            listBox_TransLog.Items.Add(strLog);

            strLog = "卡类型(2 ASC)：       ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(8, 4));
            listBox_TransLog.Items.Add(strLog);

            strLog = "收银机编号(6 ASC)：   ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(12, 12));
            listBox_TransLog.Items.Add(strLog);

            strLog = "柜员号(6 ASC)：       ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(24, 12));
            listBox_TransLog.Items.Add(strLog);

            strLog = "交易金额(12 ASC)：    ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(36, 24));
            listBox_TransLog.Items.Add(strLog);

            strLog = "收银机流水号(6 ASC)： ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(60, 12));
            listBox_TransLog.Items.Add(strLog);

            strLog = "原交易凭证号(6 ASC)： ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(72, 12));
            listBox_TransLog.Items.Add(strLog);

            strLog = "保留字段(48 ASC)：    ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(84, 96));
            listBox_TransLog.Items.Add(strLog);
        }

        /// <summary>
        /// Decodes the reply layout toward the cash register: 548 hex characters. It is reused as
        /// the body of the terminal reply in both manager series. The return message and the
        /// merchant name go through UTool.AscHexToChn, and every other field goes through
        /// AscHexToStr.
        /// </summary>
        private void PacketShow_DllToCash(string strPacketIn, string strMsgType)
        {
            listBox_TransLog.Items.Add("------------------------------");
            listBox_TransLog.Items.Add(strMsgType);
            listBox_TransLog.Items.Add("------------------------------");

            string strLog = "操作类型(2 ASC)：     ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(0, 4));
            listBox_TransLog.Items.Add(strLog);

            strLog = "交易类型(2 ASC)：     ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(4, 4));
            listBox_TransLog.Items.Add(strLog);

            strLog = "卡类型(2 ASC)：       ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(8, 4));
            listBox_TransLog.Items.Add(strLog);

            strLog = "返回码(2 ASC)：       ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(12, 4));
            listBox_TransLog.Items.Add(strLog);

            strLog = "返回信息(40 ASC)：    ";
            // 80 hex characters are 40 bytes, so the next field starts at 16 + 80 = 96.
            strLog += UTool.AscHexToChn(strPacketIn.Substring(16, 80));
            listBox_TransLog.Items.Add(strLog);

            strLog = "收银机编号(6 ASC)：   ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(96, 12));
            listBox_TransLog.Items.Add(strLog);

            strLog = "柜员号(6 ASC)：       ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(108, 12));
            listBox_TransLog.Items.Add(strLog);

            strLog = "交易金额(12 ASC)：    ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(120, 24));
            listBox_TransLog.Items.Add(strLog);

            strLog = "结算批次(6 ASC)：     ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(144, 12));
            listBox_TransLog.Items.Add(strLog);

            strLog = "商户号(15 ASC)：      ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(156, 30));
            listBox_TransLog.Items.Add(strLog);

            strLog = "商户名称(40 ASC)：    ";
            strLog += UTool.AscHexToChn(strPacketIn.Substring(186, 80));
            listBox_TransLog.Items.Add(strLog);

            strLog = "终端号(8 ASC)：       ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(266, 16));
            listBox_TransLog.Items.Add(strLog);

            strLog = "卡号(19 ASC)：        ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(282, 38));
            listBox_TransLog.Items.Add(strLog);

            strLog = "卡有效期(4 ASC)：     ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(320, 8));
            listBox_TransLog.Items.Add(strLog);

            strLog = "发卡行编码(6 ASC)：   ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(328, 12));
            listBox_TransLog.Items.Add(strLog);

            strLog = "交易日期(8 ASC)：     ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(340, 16));
            listBox_TransLog.Items.Add(strLog);

            strLog = "交易时间(6 ASC)：     ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(356, 12));
            listBox_TransLog.Items.Add(strLog);

            strLog = "授权号(6 ASC)：       ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(368, 12));
            listBox_TransLog.Items.Add(strLog);

            strLog = "参考号(12 ASC)：      ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(380, 24));
            listBox_TransLog.Items.Add(strLog);

            strLog = "收银机流水号(6 ASC)： ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(404, 12));
            listBox_TransLog.Items.Add(strLog);

            strLog = "原收银机流水号(6 ASC):";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(416, 12));
            listBox_TransLog.Items.Add(strLog);

            strLog = "凭证号(6 ASC)：       ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(428, 12));
            listBox_TransLog.Items.Add(strLog);

            strLog = "原交易凭证号(6 ASC):  ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(440, 12));
            listBox_TransLog.Items.Add(strLog);

            strLog = "保留字段(48 ASC)：    ";
            // The 48-byte reserved field is 96 hex characters, shown as two 48-character halves:
            // 452..500 and 500..548, which ends the body.
            strLog += UTool.AscHexToStr(strPacketIn.Substring(452, 48));
            listBox_TransLog.Items.Add(strLog);

            strLog = "               ";
            strLog += UTool.AscHexToStr(strPacketIn.Substring(500, 48));
            listBox_TransLog.Items.Add(strLog);

            strLog = "               ";
        }
        #endregion PacketShowFunc

        #endregion ProFunc

        #region ButtonClicks
        /// <summary>
        /// Only the select-all box drives the nine field boxes. Ticking or clearing a single field
        /// box later does not change select-all, and clearing select-all wipes any individual
        /// choices.
        /// </summary>
        private void checkBox1_CheckedChanged(object sender, EventArgs e)
        {
            if (checkBox_SelectAll.Checked == true)
            {
                checkBox_OperateType.Checked = true;
                checkBox_TransType.Checked = true;
                checkBox_CardType.Checked = true;
                checkBox_CashregNo.Checked = true;
                checkBox_CasherNo.Checked = true;
                checkBox_Amount.Checked = true;
                checkBox_CashTraceNo.Checked = true;
                checkBox_VoidCashTraceNo.Checked = true;
                checkBox_Reserved.Checked = true;
            }
            else
            {
                checkBox_OperateType.Checked = false;
                checkBox_TransType.Checked = false;
                checkBox_CardType.Checked = false;
                checkBox_CashregNo.Checked = false;
                checkBox_CasherNo.Checked = false;
                checkBox_Amount.Checked = false;
                checkBox_CashTraceNo.Checked = false;
                checkBox_VoidCashTraceNo.Checked = false;
                checkBox_Reserved.Checked = false;
            }
        }

        /// <summary>
        /// Validates the detailed-tab fields, normalises their widths, sends them and logs the
        /// exchange. Each rejection returns before card_trans is called.
        /// </summary>
        private void button_Ok_Click(object sender, EventArgs e)
        {
            string strUp = "";
            // Reply buffer for card_trans; 500 bytes covers the 274 that DataShow_PosToDll reads.
            byte[] strout = new byte[500];

            // Padding before the comparison catches every all-zero entry: 0, 00 and 000 all become
            // 000000000000 and are refused.
            if (textBox_Amount.Text == string.Empty || textBox_Amount.Text.PadLeft(12, '0') == "000000000000")
            {
                MessageBox.Show("交易金额不能为空或零，请重新输入！", "友情提示", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                textBox_Amount.Clear();
                return;
            }
            else
            {
                // The field's display name is passed along with the text. On a false result the
                // box is emptied and nothing is sent.
                Boolean IsNumResult = UTool.IsNumber("交易金额", textBox_Amount.Text);
                if (!IsNumResult)
                {
                    textBox_Amount.Clear();
                    return;
                }
            }

            // A voucher number such as 12 becomes 000012. An empty box becomes six spaces, so the
            // fixed-width request keeps its layout.
            if (textBox_VoidCashTraceNo.Text != string.Empty)
            {
                Boolean IsNumResult = UTool.IsNumber("原交易凭证号", textBox_VoidCashTraceNo.Text);
                if (!IsNumResult)
                {
                    textBox_VoidCashTraceNo.Clear();
                    return;
                }

                textBox_VoidCashTraceNo.Text = textBox_VoidCashTraceNo.Text.PadLeft(6, '0');
            }
            else
            {
                textBox_VoidCashTraceNo.Text = textBox_VoidCashTraceNo.Text.PadLeft(6, ' ');
            }

            // Reserved always goes out as 48 characters; for example, ABC becomes ABC followed by
            // 45 spaces.
            textBox_Reserved.Text = textBox_Reserved.Text.PadRight(48, ' ');

            if (label_TransTypeCode.Text == "30")//POS消费
            {
                textBox_VoidCashTraceNo.Text = textBox_VoidCashTraceNo.Text.PadLeft(6, ' ');
                if ((textBox_Reserved.Text.Length >= 0) && (textBox_Reserved.Text.Length < 48))
                {
                    textBox_Reserved.Text = textBox_Reserved.Text.PadRight(48, ' ');
                }
            }

            // A void needs a numeric original voucher number, zero-padded to six digits, and is
            // refused without one.
            if (label_TransTypeCode.Text == "40")//POS撤销
            {
                if (textBox_VoidCashTraceNo.Text != string.Empty)
                {
                    Boolean IsNumResult = UTool.IsNumber("原交易凭证号", textBox_VoidCashTraceNo.Text);
                    if (!IsNumResult)
                    {
                        textBox_VoidCashTraceNo.Clear();
                        return;
                    }

                    textBox_VoidCashTraceNo.Text = textBox_VoidCashTraceNo.Text.PadLeft(6, '0');
                }
                else
                {
                    MessageBox.Show("撤销时“原交易凭证号”不能为空，请重新输入！", "友情提示", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
            }

            // A refund needs the reserved field to start with a 12-digit original reference number
            // followed by MMDD. After the 48-character padding above, the text is always at least
            // 16 long, so the slices below are in range.
            if (label_TransTypeCode.Text == "50")//POS退货
            {
                if (textBox_Reserved.Text.Length >= 16)
                {
                    textBox_VoidCashTraceNo.Text = textBox_VoidCashTraceNo.Text.PadLeft(6, ' ');
                    string StrNum = textBox_Reserved.Text.Substring(0, 12);
                    string StrDate = textBox_Reserved.Text.Substring(12, 4);
                    Boolean Num = UTool.IsNumber("预留字段之原交易参考号", StrNum);
                    Boolean Date = UTool.IsNumber("预留字段之原交易日期", StrDate);
                    if (Num && Date)
                    {
                        // Parsing runs only after both IsNumber checks have passed. For example,
                        // 123456789012 followed by 0315 gives month 3 and day 15 and is accepted,
                        // while 1301 or 0300 is refused; the day is checked against 1..31 for
                        // every month.
                        int i_Month = int.Parse(textBox_Reserved.Text.Substring(12, 2));
                        int i_Day = int.Parse(textBox_Reserved.Text.Substring(14, 2));
                        if (StrNum == "000000000000" || !Num || !Date || i_Month > 12 || i_Month < 1 || i_Day > 31 || i_Day < 1)
                        {
                            MessageBox.Show("退货时预留字段的格式不对，请重新输入！\r\n12位原交易参考号+4位原交易日期（MMDD）", "友情提示", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                            textBox_Reserved.Clear();
                            return;
                        }
                    }
                    else
                    {
                        MessageBox.Show("退货时预留字段的格式不对，请重新输入！\r\n12位原交易参考号+4位原交易日期（MMDD）", "友情提示", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        textBox_Reserved.Clear();
                        return;
                    }
                }
                else
                {
                    MessageBox.Show("退货时预留字段的格式不对，请重新输入！\r\n12位原交易参考号+4位原交易日期（MMDD）", "友情提示", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    textBox_Reserved.Clear();
                    return;
                }
            }

            // Built after all padding, so the request reflects the normalised text boxes.
            strUp = GenDataUp();

            if (strUp.Length > 0)
            {
                // Order matters here: the request is logged before the trace number is advanced,
                // so the log shows the number that was actually sent.
                card_trans(com, strUp, strout);
                DataShow_DllToPos();

                strTraceTmp = textBox_CashTraceNo.Text;
                // UTool.Addstr receives 1, 6 and '0' and rewrites the copy through ref. The result
                // is written back and becomes the trace number for the next request.
                UTool.Addstr(1, 6, '0', ref strTraceTmp);
                textBox_CashTraceNo.Text = strTraceTmp;

                DataShow_PosToDll(strout);

                // This follows the detailed tab's auto-switch setting. Setting TopIndex to the
                // last index scrolls the newest lines into view.
                if (radioButton_TP2_ShowTransLog_1.Checked == true)
                {
                    tabControl_Trans.SelectedTab = tabPage3;
                    listBox_TransLog.TopIndex = listBox_TransLog.Items.Count - 1;
                }
            }
            else
            {
                MessageBox.Show("上传字段数为零请重新填写", "友情提示", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            // Voucher and reserved are emptied after every attempt, including the empty-request
            // warning, so they never carry into the next request; amount and trace number stay.
            textBox_VoidCashTraceNo.Clear();
            textBox_Reserved.Clear();
        }

        private void button_LogClear_Click(object sender, EventArgs e)
        {
            listBox_TransLog.Items.Clear();
        }

        /// <summary>
        /// Copies the log lines into an array, then writes them one per line to
        /// log.&lt;yyyyMMddHHmmss&gt;.txt in the current working directory, using the GB2312
        /// encoding.
        /// </summary>
        private void button_LogSave_Click(object sender, EventArgs e)
        {
            int ListCount = 0;
            string[] DataBuf = new string[listBox_TransLog.Items.Count];

            try
            {
                for (ListCount = 0; ListCount < listBox_TransLog.Items.Count; ListCount++)
                {
                    DataBuf[ListCount] = listBox_TransLog.Items[ListCount].ToString();
                }
            }
            catch (IOException e2)
            {
                MessageBox.Show("An IO exception has been thrown!\r\n" + e2.ToString(), "操作异常");
                return;
            }

            DateTime myDate = System.DateTime.Now;
            string strFile = "log.";
            // The name has one-second precision, so two exports in the same second get the same
            // name and FileMode.Create overwrites the first file.
            strFile += String.Format("{0:yyyyMMddHHmmss}", myDate);
            strFile += ".txt";
            FileStream FileStreamOut = new FileStream(strFile, FileMode.Create);
            StreamWriter StreamWriteOut = new StreamWriter(FileStreamOut, Encoding.GetEncoding("GB2312"));
            try
            {
                // After the copy loop, ListCount equals the number of log lines, so this loop
                // writes every copied line.
                for (int i = 0; i < ListCount; i++)
                {
                    StreamWriteOut.WriteLine(DataBuf[i]);
                }
                MessageBox.Show("           导出日志成功！\r\n文件名：" + strFile, "恭喜！操作成功");
            }
            catch (IOException e2)
            {
                MessageBox.Show("An IO exception has been thrown!\r\n" + e2.ToString(), "操作异常");
                return;
            }

            StreamWriteOut.Flush();
            StreamWriteOut.Close();
            FileStreamOut.Close();
        }

        /// <summary>
        /// Fills the three lookup tables that the designer bound to the type combos and code
        /// labels. Until this runs, the combos are empty and the code labels blank, so GenDataUp
        /// would send empty codes. Each adapter has ClearBeforeFill set, so a refill replaces rows
        /// rather than appending them.
        /// </summary>
        private void Form1_Load(object sender, EventArgs e)
        {
            this.tB_CardTypeTableAdapter.Fill(this.dBdemoDataSet.TB_CardType);
            this.tB_TransTypeTableAdapter.Fill(this.dBdemoDataSet.TB_TransType);
            this.tB_OperateTypeTableAdapter.Fill(this.dBdemoDataSet.TB_OperateType);
        }

        /// <summary>
        /// Decodes a pasted hex packet after UTool.PacketTrim prepares the text. The manager-series
        /// radio and the direction radio pick a layout, and the trimmed text must start with the
        /// prefix tied to that direction, or the error message is shown. Each branch needs text
        /// that reaches its last slice, for example 604 characters for a standard-series terminal
        /// reply. Shorter text makes Substring throw ArgumentOutOfRangeException, which is not
        /// caught here.
        /// </summary>
        private void button_TabPage5_OK_Click(object sender, EventArgs e)
        {
            string strLog;
            string strLog1 = "";
            strLog = textBox_PacketIn.Text;
            strLog1 = UTool.PacketTrim(strLog);

            if (radioButton_GLQT.Checked == true)//应用管理器系列
            {
                // Both cash-register directions are decoded whole, with no header or tail. This
                // code is the same in both manager series apart from the banner text.
                if (radioButton_CashToDll.Checked == true && strLog1.Substring(0, 4) == "4130")
                {
                    listBox_TransLog.Items.Add("##############################");
                    PacketShow_CashToDll(strLog1, "*   收银机-->动态库的报文   *");
                    tabControl_Trans.SelectedTab = tabPage3;
                }
                else if (radioButton_DllToCash.Checked == true && strLog1.Substring(0, 4) == "4131")
                {
                    listBox_TransLog.Items.Add("##############################");
                    PacketShow_DllToCash(strLog1, "*   动态库-->收银机的报文   *");
                    tabControl_Trans.SelectedTab = tabPage3;
                }
                else if (radioButton_DllToPos.Checked == true && strLog1.Substring(0, 6) == "020106")
                {
                    listBox_TransLog.Items.Add("##############################");
                    listBox_TransLog.Items.Add("*    动态库-->POS机的报文    *");
                    PacketShow_Head_GLQT(strLog1.Substring(0, 38), "REQUEST");
                    PacketShow_CashToDll(strLog1.Substring(38, 180), "*           报文体           *");
                    PacketShow_End(strLog1.Substring(218, 4));
                    tabControl_Trans.SelectedTab = tabPage3;
                }
                else if (radioButton_PosToDll.Checked == true && strLog1.Substring(0, 4) == "0290")
                {
                    listBox_TransLog.Items.Add("##############################");
                    listBox_TransLog.Items.Add("*    POS机-->动态库的报文    *");
                    PacketShow_Head_GLQT(strLog1.Substring(0, 36), "PESPOND");
                    PacketShow_DllToCash(strLog1.Substring(36, 548), "*           报文体           *");
                    tabControl_Trans.SelectedTab = tabPage3;
                }
                else
                {
                    MessageBox.Show("报文所属数据流错误！请重新选择", "友情提示");
                }
            }
            else if (radioButton_GLQB.Checked == true)//管理器标准版系列
            {
                if (radioButton_CashToDll.Checked == true && strLog1.Substring(0, 4) == "4130")
                {
                    listBox_TransLog.Items.Add("##############################");
                    PacketShow_CashToDll(strLog1, "*    收银机-->动态库的报文   *");
                    tabControl_Trans.SelectedTab = tabPage3;
                }
                else if (radioButton_DllToCash.Checked == true && strLog1.Substring(0, 4) == "4131")
                {
                    listBox_TransLog.Items.Add("##############################");
                    PacketShow_DllToCash(strLog1, "*    动态库-->收银机的报文   *");
                    tabControl_Trans.SelectedTab = tabPage3;
                }
                else if (radioButton_DllToPos.Checked == true && strLog1.Substring(0, 6) == "020283")
                {
                    listBox_TransLog.Items.Add("##############################");
                    listBox_TransLog.Items.Add("*    动态库-->POS机的报文    *");
                    PacketShow_Head_GLQB(strLog1.Substring(0, 52));
                    PacketShow_Body_GLQB_DllToPos(strLog1.Substring(52, 520), "*           报文体           *");
                    PacketShow_End(strLog1.Substring(572, 4));
                    tabControl_Trans.SelectedTab = tabPage3;
                }
                else if (radioButton_PosToDll.Checked == true && strLog1.Substring(0, 6) == "020297")
                {
                    listBox_TransLog.Items.Add("##############################");
                    listBox_TransLog.Items.Add("*    POS机-->动态库的报文    *");
                    PacketShow_Head_GLQB(strLog1.Substring(0, 52));
                    PacketShow_DllToCash(strLog1.Substring(52, 548), "*           报文体           *");
                    PacketShow_End(strLog1.Substring(600, 4));
                    tabControl_Trans.SelectedTab = tabPage3;
                }
                else
                {
                    MessageBox.Show("报文所属数据流错误！请重新选择", "友情提示");
                }
            }
            else
            {
                MessageBox.Show("报文所属数据流错误！请重新选择", "友情提示");
            }
        }

        private void button_PacketInClear_Click(object sender, EventArgs e)
        {
            textBox_PacketIn.Clear();
        }
        #endregion ButtonClicks

        #region MenuItemClicks
        /// <summary>
        /// The menu items select tab pages by reference, so renaming or reordering the tabs does
        /// not change which page each item opens.
        /// </summary>
        private void 快速交易ToolStripMenuItem_Click(object sender, EventArgs e)
        {
            tabControl_Trans.SelectedTab = tabPage1;
        }

        private void 详细交易ToolStripMenuItem_Click(object sender, EventArgs e)
        {
            tabControl_Trans.SelectedTab = tabPage2;
        }

        private void 交易日志ToolStripMenuItem_Click(object sender, EventArgs e)
        {
            tabControl_Trans.SelectedTab = tabPage3;
        }

        private void 交易设置ToolStripMenuItem_Click(object sender, EventArgs e)
        {
            tabControl_Trans.SelectedTab = tabPage4;
        }

        private void 报文分析ToolStripMenuItem_Click(object sender, EventArgs e)
        {
            tabControl_Trans.SelectedTab = tabPage5;
        }

        private void 使用说明ToolStripMenuItem_Click(object sender, EventArgs e)
        {
            MessageBox.Show("您是非注册用户，若想使用该功能，请先注册！", "友情提示");
        }

        private void 注册ToolStripMenuItem_Click(object sender, EventArgs e)
        {
            MessageBox.Show("试用软件，该功能暂时不能使用！", "友情提示");
        }

        private void 关于ToolStripMenuItem_Click(object sender, EventArgs e)
        {
            MessageBox.Show("软件名称：明川动态库调试软件\r\n软件功能：模拟收银机，调试明川动态库用\r\n开发部门：技术部--明川支付\r\n联系电话：00000000*000\r\n");
        }

        /// <summary>
        /// Opens the editor modally. This handler does not refill dBdemoDataSet afterwards, so the
        /// combos on this form keep the rows loaded in Form1_Load; the two handlers below behave
        /// the same way.
        /// </summary>
        private void 操作类型ToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Form_DB_OperType frm3 = new Form_DB_OperType();
            frm3.ShowDialog();
        }

        private void 交易类型ToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Form_DB_TranType frm4 = new Form_DB_TranType();
            frm4.ShowDialog();
        }

        private void 卡类型ToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Form_DB_CardType frm5 = new Form_DB_CardType();
            frm5.ShowDialog();
        }
        #endregion MenuItemClicks

        #region TabPage4Clicks

        /// <summary>
        /// Reloads the settings tab from the ini file opened below, reading the sections [COMDEF],
        /// [NETDEF], [PORTDEF] and [FUNCDEF] in that order. Each section is found by reading
        /// forward, so the file must list them in this order. The IP and port lists are cleared
        /// first so that repeated clicks do not duplicate entries.
        /// </summary>
        private void button_TB4_GetCurSet_Click(object sender, EventArgs e)
        {
            comboBox_TP4_IP.Items.Clear();
            comboBox_TP4_Port.Items.Clear();
            try
            {
                // The file is opened read-only, relative to the current working directory. Only
                // IOException is caught, so any other exception propagates to the caller.
                FileStream Mfs = new FileStream("sand.ini", FileMode.Open, FileAccess.Read);
                StreamReader MReader = new StreamReader(Mfs);
                string strtmp;
                strtmp = MReader.ReadLine();
                while (strtmp != "[COMDEF]")
                {
                    strtmp = MReader.ReadLine();
                }
                if (strtmp == "[COMDEF]")
                {
                    strtmp = MReader.ReadLine();
                    // The COM digit is the fifth character of the line after [COMDEF]: a line such
                    // as COM=3 shows 3. Only one character is taken, so COM=10 would show 1.
                    comboBox_TP4_COM.Text = strtmp.Substring(4, 1);
                }
                while (strtmp != "[NETDEF]")
                {
                    strtmp = MReader.ReadLine();
                }
                // Takes every line after the header up to the first empty line. At least one entry
                // is needed, because Items[0] below throws on an empty list.
                while (strtmp != "")
                {
                    strtmp = MReader.ReadLine();
                    if (strtmp != "")
                    {
                        comboBox_TP4_IP.Items.Add(strtmp.ToString());
                    }
                }
                comboBox_TP4_IP.Text = comboBox_TP4_IP.Items[0].ToString();
                while (strtmp != "[PORTDEF]")
                {
                    strtmp = MReader.ReadLine();
                }
                while (strtmp != "")
                {
                    strtmp = MReader.ReadLine();
                    if (strtmp != "")
                    {
                        comboBox_TP4_Port.Items.Add(strtmp.ToString());
                    }
                }
                // The port section follows the same rule: at least one entry must come before its
                // blank line.
                comboBox_TP4_Port.Text = comboBox_TP4_Port.Items[0].ToString();

                while (strtmp != "[FUNCDEF]")
                {
                    strtmp = MReader.ReadLine();
                }
                if (strtmp == "[FUNCDEF]")
                {
                    strtmp = MReader.ReadLine();
                    // The flags sit at characters 5 to 11 of the line after [FUNCDEF], one per
                    // radio pair. A line such as FUNC=1100001 selects: standard manager,
                    // cash-register card detection, no COMDEF, no COMDEF card type, no scanner, no
                    // HEX log, and the transaction log on. For the card flag, a 1 selects the
                    // second radio, the reverse of the other pairs.
                    if (strtmp.Substring(5, 1) == "1")
                    { radioButton1_TP4_GLQ.Checked = true; }
                    else
                    { radioButton2_TP4_GLQ.Checked = true; }
                    if (strtmp.Substring(6, 1) == "1")
                    { radioButton2_TP4_Card.Checked = true; }
                    else
                    { radioButton1_TP4_Card.Checked = true; }
                    if (strtmp.Substring(7, 1) == "1")
                    { radioButton1_TP4_COMDEF.Checked = true; }
                    else
                    { radioButton2_TP4_COMDEF.Checked = true; }
                    if (strtmp.Substring(8, 1) == "1")
                    { radioButton1_TP4_COMDEF_Card.Checked = true; }
                    else
                    { radioButton2_TP4_COMDEF_Card.Checked = true; }
                    if (strtmp.Substring(9, 1) == "1")
                    { radioButton1_TP4_Scanf.Checked = true; }
                    else
                    { radioButton2_TP4_Scanf.Checked = true; }
                    if (strtmp.Substring(10, 1) == "1")
                    { radioButton1_TP4_HexLog.Checked = true; }
                    else
                    { radioButton2_TP4_HexLog.Checked = true; }
                    if (strtmp.Substring(11, 1) == "1")
                    { radioButton1_TP4_TranLog.Checked = true; }
                    else
                    { radioButton2_TP4_TranLog.Checked = true; }
                }
                MReader.Close();
                Mfs.Close();
            }
            catch (IOException e2)
            {
                MessageBox.Show("An IO exception has been thrown!\r\n" + e2.ToString(), "操作异常");
            }
        }

        /// <summary>
        /// Only switches to the detailed-transaction tab; it writes nothing and does not copy the
        /// settings anywhere.
        /// </summary>
        private void button_TP4_MatCurSet_Click(object sender, EventArgs e)
        {
            tabControl_Trans.SelectedTab = tabPage2;
        }

        /// <summary>
        /// Finds the first IP entry, and then the first port entry, whose first two characters
        /// equal the chosen card type code. The tab's instruction text asks for entries that start
        /// with the code and an equals sign. With code 01 and no match, the box shows 01= as the
        /// start of a new entry. Every list entry must be at least two characters long for
        /// Substring(0, 2).
        /// </summary>
        private void comboBox_TP4_CardTypeCode_SelectedIndexChanged(object sender, EventArgs e)
        {
            int x;
            Boolean Bool_IP1 = false;
            Boolean Bool_IP2 = false;

            for (x = 0; x < comboBox_TP4_IP.Items.Count; x++)
            {
                if (comboBox_TP4_CardTypeCode.Text.ToString() == comboBox_TP4_IP.Items[x].ToString().Substring(0, 2))
                {
                    // Setting Text to a list entry can select that entry and raise the IP combo's
                    // own SelectedIndexChanged, which then resyncs the port and the card code.
                    comboBox_TP4_IP.Text = comboBox_TP4_IP.Items[x].ToString();
                    Bool_IP1 = true;
                    break;
                }
            }
            if (!Bool_IP1)
            {
                comboBox_TP4_IP.Text = comboBox_TP4_CardTypeCode.Text + "=";
            }

            for (x = 0; x < comboBox_TP4_Port.Items.Count; x++)
            {
                if (comboBox_TP4_CardTypeCode.Text.ToString() == comboBox_TP4_Port.Items[x].ToString().Substring(0, 2))
                {
                    comboBox_TP4_Port.Text = comboBox_TP4_Port.Items[x].ToString();
                    Bool_IP2 = true;
                    break;
                }
            }
            if (!Bool_IP2)
            {
                comboBox_TP4_Port.Text = comboBox_TP4_CardTypeCode.Text + "=";
            }
        }

        /// <summary>
        /// Takes the card code from the first two characters of the IP text and looks for the port
        /// entry with the same prefix. Without a match, the port box shows the first three
        /// characters, for example 01= from an entry that starts 01=. The IP text therefore needs
        /// at least three characters.
        /// </summary>
        private void comboBox_TP4_IP_SelectedIndexChanged(object sender, EventArgs e)
        {
            Boolean Bool_IP = false;
            int i;
            comboBox_TP4_CardTypeCode.Text = comboBox_TP4_IP.Text.ToString().Substring(0, 2);

            for (i = 0; i < comboBox_TP4_Port.Items.Count; i++)
            {
                if (comboBox_TP4_IP.Text.ToString().Substring(0, 2) == comboBox_TP4_Port.Items[i].ToString().Substring(0, 2))
                {
                    comboBox_TP4_Port.Text = comboBox_TP4_Port.Items[i].ToString();
                    Bool_IP = true;
                    break;
                }
            }
            if (!Bool_IP)
            {
                comboBox_TP4_Port.Text = comboBox_TP4_IP.Text.ToString().Substring(0, 3);
            }
        }

        /// <summary>
        /// Mirrors the IP handler, with the roles of the two combos swapped.
        /// </summary>
        private void comboBox_TP4_Port_SelectedIndexChanged(object sender, EventArgs e)
        {
            Boolean Bool_Port = false;
            int i;
            comboBox_TP4_CardTypeCode.Text = comboBox_TP4_Port.Text.ToString().Substring(0, 2);
            for (i = 0; i < comboBox_TP4_IP.Items.Count; i++)
            {
                if (comboBox_TP4_Port.Text.ToString().Substring(0, 2) == comboBox_TP4_IP.Items[i].ToString().Substring(0, 2))
                {
                    comboBox_TP4_IP.Text = comboBox_TP4_IP.Items[i].ToString();
                    Bool_Port = true;
                    break;
                }
            }
            if (!Bool_Port)
            {
                comboBox_TP4_IP.Text = comboBox_TP4_Port.Text.ToString().Substring(0, 3);
            }
        }

        private void linkLabel_Temp_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            MessageBox.Show("试用软件，该功能暂时不能使用！", "友情提示");
        }
        #endregion TabPage4Clicks

        #region 快速交易器Clicks

        /// <summary>
        /// The serial quick buttons preset the detailed-tab fields and send them through the same
        /// GenDataUp path, so the field checkboxes still decide what goes out. Initialization uses
        /// operate code A0, transaction code 90 and card code 00.
        /// </summary>
        private void button_RS232_Init_Click(object sender, EventArgs e)
        {
            string strUp = "";
            byte[] strout = new byte[500];

            // Each combo's text is set before its code label, so the explicit code stands even if
            // changing the combo moves the bound record and updates the label.
            comboBox_OperateType.Text = "交易";
            label_OperateTypeCode.Text = "A0";
            comboBox_TransType.Text = "初始化";
            label_TransTypeCode.Text = "90";
            comboBox_CardType.Text = "不传卡类型";
            label_CardTypeCode.Text = "00";
            // A cleared amount still sends 000000000000 when its box is ticked, while cleared
            // voucher and reserved boxes add nothing. With all boxes ticked and the default
            // cash-register, teller and trace numbers, the request is 2+2+2+6+6+12+6 = 36
            // characters.
            textBox_Amount.Clear();
            textBox_VoidCashTraceNo.Clear();
            textBox_Reserved.Clear();

            strUp = GenDataUp();

            card_trans(com, strUp, strout);
            DataShow_DllToPos();

            // Advanced after the request has been logged, as in button_Ok_Click.
            strTraceTmp = textBox_CashTraceNo.Text;
            UTool.Addstr(1, 6, '0', ref strTraceTmp);
            textBox_CashTraceNo.Text = strTraceTmp;

            DataShow_PosToDll(strout);

            if (radioButton_TP1_ShowTransLog_1.Checked == true)
            {
                tabControl_Trans.SelectedTab = tabPage3;
                listBox_TransLog.TopIndex = listBox_TransLog.Items.Count - 1;
            }
        }

        /// <summary>
        /// Same sequence as initialization, with transaction code 91.
        /// </summary>
        private void button_RS232_Login_Click(object sender, EventArgs e)
        {
            string strUp = "";
            byte[] strout = new byte[500];

            comboBox_OperateType.Text = "交易";
            label_OperateTypeCode.Text = "A0";
            comboBox_TransType.Text = "签到";
            label_TransTypeCode.Text = "91";
            comboBox_CardType.Text = "不传卡类型";
            label_CardTypeCode.Text = "00";
            textBox_Amount.Clear();
            textBox_VoidCashTraceNo.Clear();
            textBox_Reserved.Clear();

            strUp = GenDataUp();

            card_trans(com, strUp, strout);
            DataShow_DllToPos();

            strTraceTmp = textBox_CashTraceNo.Text;
            UTool.Addstr(1, 6, '0', ref strTraceTmp);
            textBox_CashTraceNo.Text = strTraceTmp;

            DataShow_PosToDll(strout);

            if (radioButton_TP1_ShowTransLog_1.Checked == true)
            {
                tabControl_Trans.SelectedTab = tabPage3;
                listBox_TransLog.TopIndex = listBox_TransLog.Items.Count - 1;
            }
        }

        /// <summary>
        /// Same sequence as initialization, with transaction code 92.
        /// </summary>
        private void button_RS232_Settle_Click(object sender, EventArgs e)
        {
            string strUp = "";
            byte[] strout = new byte[500];

            comboBox_OperateType.Text = "交易";
            label_OperateTypeCode.Text = "A0";
            comboBox_TransType.Text = "结算";
            label_TransTypeCode.Text = "92";
            comboBox_CardType.Text = "不传卡类型";
            label_CardTypeCode.Text = "00";
            textBox_Amount.Clear();
            textBox_VoidCashTraceNo.Clear();
            textBox_Reserved.Clear();

            strUp = GenDataUp();

            card_trans(com, strUp, strout);
            DataShow_DllToPos();

            strTraceTmp = textBox_CashTraceNo.Text;
            UTool.Addstr(1, 6, '0', ref strTraceTmp);
            textBox_CashTraceNo.Text = strTraceTmp;

            DataShow_PosToDll(strout);

            if (radioButton_TP1_ShowTransLog_1.Checked == true)
            {
                tabControl_Trans.SelectedTab = tabPage3;
                listBox_TransLog.TopIndex = listBox_TransLog.Items.Count - 1;
            }
        }

        /// <summary>
        /// Reads the static amount once the modal amount dialog closes. It then pads the voucher to
        /// six spaces and reserved to 48 characters so the request keeps its fixed layout.
        /// </summary>
        private void button_RS232_Sale_Click(object sender, EventArgs e)
        {
            string strUp = "";
            byte[] strout = new byte[500];

            Form_Amount_Sale frm_sale = new Form_Amount_Sale();
            frm_sale.ShowDialog();

            comboBox_OperateType.Text = "交易";
            label_OperateTypeCode.Text = "A0";
            comboBox_TransType.Text = "消费";
            label_TransTypeCode.Text = "30";
            comboBox_CardType.Text = "不传卡类型";
            label_CardTypeCode.Text = "00";
            textBox_Amount.Clear();
            textBox_Amount.Text = amount;
            textBox_VoidCashTraceNo.Text = textBox_VoidCashTraceNo.Text.PadLeft(6, ' ');
            textBox_Reserved.Text = textBox_Reserved.Text.PadRight(48, ' ');

            strUp = GenDataUp();

            if (strUp.Length > 0)
            {
                card_trans(com, strUp, strout);
                DataShow_DllToPos();

                strTraceTmp = textBox_CashTraceNo.Text;
                UTool.Addstr(1, 6, '0', ref strTraceTmp);
                textBox_CashTraceNo.Text = strTraceTmp;

                DataShow_PosToDll(strout);
            }
            else
            {
                MessageBox.Show("上传字段数为零请重新填写", "友情提示", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            // This check sits outside the length test, so the log tab is shown even after the
            // empty-request warning.
            if (radioButton_TP1_ShowTransLog_1.Checked == true)
            {
                tabControl_Trans.SelectedTab = tabPage3;
                listBox_TransLog.TopIndex = listBox_TransLog.Items.Count - 1;
            }
        }

        /// <summary>
        /// The voucher comes from the static value once the modal dialog closes, zero-padded, so 15
        /// becomes 000015. The amount box is not touched, so whatever it last held is sent if its
        /// box is ticked.
        /// </summary>
        private void button_RS232_Void_Click(object sender, EventArgs e)
        {
            string strUp = "";
            byte[] strout = new byte[500];

            Form_TraceNo_Void frm_void = new Form_TraceNo_Void();
            frm_void.ShowDialog();

            comboBox_OperateType.Text = "交易";
            label_OperateTypeCode.Text = "A0";
            comboBox_TransType.Text = "撤销";
            label_TransTypeCode.Text = "40";
            comboBox_CardType.Text = "不传卡类型";
            label_CardTypeCode.Text = "00";
            textBox_VoidCashTraceNo.Clear();
            textBox_VoidCashTraceNo.Text = Traceno_void.ToString().PadLeft(6, '0');
            textBox_Reserved.Text = textBox_Reserved.Text.PadRight(48, ' ');


            strUp = GenDataUp();

            if (strUp.Length > 0)
            {
                card_trans(com, strUp, strout);
                DataShow_DllToPos();

                strTraceTmp = textBox_CashTraceNo.Text;
                UTool.Addstr(1, 6, '0', ref strTraceTmp);
                textBox_CashTraceNo.Text = strTraceTmp;

                DataShow_PosToDll(strout);
            }
            else
            {
                MessageBox.Show("上传字段数为零请重新填写", "友情提示", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            if (radioButton_TP1_ShowTransLog_1.Checked == true)
            {
                tabControl_Trans.SelectedTab = tabPage3;
                listBox_TransLog.TopIndex = listBox_TransLog.Items.Count - 1;
            }
        }

        /// <summary>
        /// Three modal dialogs run in order: original host serial, original transaction date, then
        /// amount. Their values are read from the static fields only after all of them have closed.
        /// </summary>
        private void button_RS232_Refound_Click(object sender, EventArgs e)
        {
            string strUp = "";
            byte[] strout = new byte[500];

            Form_OriHostSerial frm_OriHostSerial = new Form_OriHostSerial();
            frm_OriHostSerial.ShowDialog();

            Form_OriTransDate frm_OriTransDate = new Form_OriTransDate();
            frm_OriTransDate.ShowDialog();

            Form_Amount_Sale frm_sale = new Form_Amount_Sale();
            frm_sale.ShowDialog();

            comboBox_OperateType.Text = "交易";
            label_OperateTypeCode.Text = "A0";
            comboBox_TransType.Text = "退货";
            label_TransTypeCode.Text = "50";
            comboBox_CardType.Text = "不传卡类型";
            label_CardTypeCode.Text = "00";
            textBox_Amount.Clear();
            textBox_Amount.Text = amount;
            // Existing voucher text is kept and padded here; an empty box becomes six spaces.
            textBox_VoidCashTraceNo.Text = textBox_VoidCashTraceNo.Text.PadLeft(6, ' ');
            textBox_Reserved.Clear();
            // Only the date part is padded, so the reserved text is the serial followed by the
            // date padded to 48 characters. A 12-character serial and a 4-character date give 60
            // characters.
            textBox_Reserved.Text = strOriHostSerial;
            textBox_Reserved.Text += strOriTransDate.PadRight(48, ' ');


            strUp = GenDataUp();
            if (strUp.Length > 0)
            {
                card_trans(com, strUp, strout);
                DataShow_DllToPos();

                strTraceTmp = textBox_CashTraceNo.Text;
                UTool.Addstr(1, 6, '0', ref strTraceTmp);
                textBox_CashTraceNo.Text = strTraceTmp;

                DataShow_PosToDll(strout);
            }
            else
            {
                MessageBox.Show("上传字段数为零请重新填写", "友情提示", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            if (radioButton_TP1_ShowTransLog_1.Checked == true)
            {
                tabControl_Trans.SelectedTab = tabPage3;
                listBox_TransLog.TopIndex = listBox_TransLog.Items.Count - 1;
            }
        }

        /// <summary>
        /// Network sale runs the amount dialog and then the card type dialog. The card type name
        /// and code come from the static fields, so an unchanged value repeats the previous
        /// transaction's card type.
        /// </summary>
        private void button_NET_Sale_Click(object sender, EventArgs e)
        {
            string strUp = "";
            byte[] strout = new byte[500];

            Form_Amount_Sale frm_sale = new Form_Amount_Sale();
            frm_sale.ShowDialog();
            Form_CardType frm_cardtype = new Form_CardType();
            frm_cardtype.ShowDialog();

            comboBox_OperateType.Text = "交易";
            label_OperateTypeCode.Text = "A0";
            comboBox_TransType.Text = "消费";
            label_TransTypeCode.Text = "30";
            comboBox_CardType.Text = strCardType;
            label_CardTypeCode.Text = strCardTypeCode.ToString();
            textBox_Amount.Clear();
            textBox_Amount.Text = amount;
            textBox_VoidCashTraceNo.Text = textBox_VoidCashTraceNo.Text.PadLeft(6, ' ');
            textBox_Reserved.Text = textBox_Reserved.Text.PadRight(48, ' ');

            strUp = GenDataUp();

            if (strUp.Length > 0)
            {
                card_trans(com, strUp, strout);
                DataShow_DllToPos();

                strTraceTmp = textBox_CashTraceNo.Text;
                UTool.Addstr(1, 6, '0', ref strTraceTmp);
                textBox_CashTraceNo.Text = strTraceTmp;

                DataShow_PosToDll(strout);
            }
            else
            {
                MessageBox.Show("上传字段数为零请重新填写", "友情提示", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            if (radioButton_TP1_ShowTransLog_1.Checked == true)
            {
                tabControl_Trans.SelectedTab = tabPage3;
                listBox_TransLog.TopIndex = listBox_TransLog.Items.Count - 1;
            }
        }

        /// <summary>
        /// Network void asks for the voucher, the amount and the card type in that order; unlike
        /// the serial void, it also replaces the amount.
        /// </summary>
        private void button_NET_Void_Click(object sender, EventArgs e)
        {
            string strUp = "";
            byte[] strout = new byte[500];

            Form_TraceNo_Void frm_void = new Form_TraceNo_Void();
            frm_void.ShowDialog();
            Form_Amount_Sale frm_sale = new Form_Amount_Sale();
            frm_sale.ShowDialog();
            Form_CardType frm_cardtype = new Form_CardType();
            frm_cardtype.ShowDialog();

            comboBox_OperateType.Text = "交易";
            label_OperateTypeCode.Text = "A0";
            comboBox_TransType.Text = "撤销";
            label_TransTypeCode.Text = "40";
            comboBox_CardType.Text = strCardType;
            label_CardTypeCode.Text = strCardTypeCode.ToString();
            textBox_Amount.Clear();
            textBox_Amount.Text = amount;
            textBox_VoidCashTraceNo.Clear();
            textBox_VoidCashTraceNo.Text = Traceno_void.ToString().PadLeft(6, '0');
            textBox_Reserved.Text = textBox_Reserved.Text.PadRight(48, ' ');

            strUp = GenDataUp();

            if (strUp.Length > 0)
            {
                card_trans(com, strUp, strout);
                DataShow_DllToPos();

                strTraceTmp = textBox_CashTraceNo.Text;
                UTool.Addstr(1, 6, '0', ref strTraceTmp);
                textBox_CashTraceNo.Text = strTraceTmp;

                DataShow_PosToDll(strout);
            }
            else
            {
                MessageBox.Show("上传字段数为零请重新填写", "友情提示", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            if (radioButton_TP1_ShowTransLog_1.Checked == true)
            {
                tabControl_Trans.SelectedTab = tabPage3;
                listBox_TransLog.TopIndex = listBox_TransLog.Items.Count - 1;
            }
        }

        /// <summary>
        /// Network refund combines the refund inputs with the card type dialog. The voucher box is
        /// cleared first, so it always goes out as six spaces, and the reserved text is built as in
        /// the serial refund.
        /// </summary>
        private void button_NET_Refound_Click(object sender, EventArgs e)
        {
            string strUp = "";
            byte[] strout = new byte[500];

            Form_OriHostSerial frm_OriHostSerial = new Form_OriHostSerial();
            frm_OriHostSerial.ShowDialog();

            Form_OriTransDate frm_OriTransDate = new Form_OriTransDate();
            frm_OriTransDate.ShowDialog();

            Form_Amount_Sale frm_sale = new Form_Amount_Sale();
            frm_sale.ShowDialog();

            Form_CardType frm_cardtype = new Form_CardType();
            frm_cardtype.ShowDialog();

            comboBox_OperateType.Text = "交易";
            label_OperateTypeCode.Text = "A0";
            comboBox_TransType.Text = "退货";
            label_TransTypeCode.Text = "50";
            comboBox_CardType.Text = strCardType;
            label_CardTypeCode.Text = strCardTypeCode.ToString();
            textBox_Amount.Clear();
            textBox_Amount.Text = amount;
            textBox_VoidCashTraceNo.Clear();
            textBox_VoidCashTraceNo.Text = textBox_VoidCashTraceNo.Text.PadLeft(6, ' ');
            textBox_Reserved.Clear();
            textBox_Reserved.Text = strOriHostSerial;
            textBox_Reserved.Text += strOriTransDate.PadRight(48, ' ');

            strUp = GenDataUp();
            if (strUp.Length > 0)
            {
                card_trans(com, strUp, strout);
                DataShow_DllToPos();

                strTraceTmp = textBox_CashTraceNo.Text;
                UTool.Addstr(1, 6, '0', ref strTraceTmp);
                textBox_CashTraceNo.Text = strTraceTmp;

                DataShow_PosToDll(strout);
            }
            else
            {
                MessageBox.Show("上传字段数为零请重新填写", "友情提示", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            if (radioButton_TP1_ShowTransLog_1.Checked == true)
            {
                tabControl_Trans.SelectedTab = tabPage3;
                listBox_TransLog.TopIndex = listBox_TransLog.Items.Count - 1;
            }
        }


        #endregion 快速交易器Clicks

        #region 详细交易器Clicks

        private void comboBox_CardType_SelectedIndexChanged(object sender, EventArgs e)
        {

        }

        #endregion 详细交易器Clicks
    }
}
