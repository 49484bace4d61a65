using System;
using System.ComponentModel;
using System.Drawing;
using System.Data;
using System.Text;
using System.Windows.Forms;
using System.Net;
using MSXML2;
using System.Net.NetworkInformation;
using System.Xml;
using System.IO;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.SavingCardMaker
{
    public class FormLogin : Form
    {
        /// <summary>
        /// Every config file path is built from this directory, so the files sit next to the
        /// executable.
        /// </summary>
        private static string rootPath = AppDomain.CurrentDomain.BaseDirectory; //采用程序目录存储整个系统文件
        private static string xmlPath = Path.Combine(rootPath, @"config.xml"); //保存文件完全路径
        private static string xmlLogPath = Path.Combine(rootPath, @"logInfo.xml"); //保存文件完全路径
        private static string xmlLogSetPath = Path.Combine(rootPath, @"logSet.xml"); //保存文件完全路径

        /// <summary>
        /// Reads and writes the XML tables below; a null table from TabelByXML is treated as
        /// "nothing saved".
        /// </summary>
        private FileOperator fopt = new FileOperator();
        private DataTable urlTable = new DataTable();   //URL信息
        private DataTable logInfoTable = new DataTable();   //登录信息
        private DataTable logSetTable = new DataTable();    //登录设置
        private ListBox listBox2 = new ListBox();

        /// <summary>
        /// Order matters here: ApplyUIText writes resource text into txt_URL, and LoadUrl must run
        /// after it so a saved URL replaces that text.
        /// </summary>
        public FormLogin()
        {
            InitializeComponent();
            ApplyUIText();
            if (!Directory.Exists(rootPath))
            {
                Directory.CreateDirectory(rootPath);
            }
            LoadUrl();
            LoadLogInfo(true);
            //加载登录设置
            LoadLogSetInfo();

            // UserButton exposes an inner button1; the caption and click handler are attached to
            // that inner button rather than to the user control.
            user_Login.button1.Text = UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0001;
            user_Login.button1.Click += new EventHandler(login_Click);
            user_Cancel.button1.Text = UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0002;
            user_Cancel.button1.Click += new EventHandler(cancel_Click);
            tp.ShowAlways = true;
            tp.SetToolTip(txt_URL, UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0010);
        }
        /// <summary>
        /// 加载站点列表
        /// </summary>
        private void LoadUrl()
        {
            urlTable = fopt.TabelByXML(xmlPath);
            txt_URL.Text = "http://";
            if (urlTable == null)
            {
                return;
            }
            txt_URL.Text = urlTable.Rows[0]["Value"].ToString();
        }
        /// <summary>
        /// 加载登录列表
        /// </summary>
        private void LoadLogInfo(bool fbitFirst)
        {
            // Any failure while reading logInfo.xml is swallowed, leaving the login name box
            // empty.
            try
            {
                logInfoTable = fopt.TabelByXML(xmlLogPath);
                txt_LoginName.Text = string.Empty;
                if (logInfoTable == null)
                {
                    return;
                }

                txt_LoginName.Text = logInfoTable.Rows[0]["LogName"].ToString();
            }
            catch { }
        }
        /// <summary>
        /// 加载登录设置
        /// </summary>
        private void LoadLogSetInfo()
        {
            logSetTable = fopt.TabelByXML(xmlLogSetPath);
            if (logSetTable == null)
            {
                return;
            }
            int count = logSetTable.Rows.Count;
            if (count > 0)
            {
                // Only the exact string "1" ticks the box; any other value leaves the designer
                // default, which is unticked.
                if (logSetTable.Rows[0]["fbitSaveLog"].ToString() == "1")
                {
                    check_pwd.Checked = true;
                }
            }


        }
        #region 登录点击事件

        private void login_Click(object sender, EventArgs e)
        {
            LoginUrl();
        }
        #endregion

        #region 取消点击事件

        private void cancel_Click(object sender, EventArgs e)
        {
            this.Close();
            this.Dispose();
        }
        #endregion

        #region 检查文本框值是否为空
        /// <summary>
        /// Checks URL, login name, then password, in that order. The first one that is blank after
        /// trimming gets a warning and focus, and the method returns false. Whitespace-only input
        /// therefore counts as empty.
        /// </summary>
        private bool CheckTextInput()
        {
            if (string.IsNullOrEmpty(txt_URL.Text.Trim()))
            {
                MessageBox.Show(UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0003, UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0004, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                txt_URL.Focus();
                return false;
            }
            if (string.IsNullOrEmpty(txt_LoginName.Text.Trim()))
            {
                MessageBox.Show(UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0005, UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0004, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                txt_LoginName.Focus();
                return false;
            }
            if (string.IsNullOrEmpty(txtPassword.Text.Trim()))
            {
                MessageBox.Show(UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0006, UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0004, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                txtPassword.Focus();
                return false;
            }
            return true;
        }
        #endregion
        #region 调用服务器端登录验证
        /// <summary>
        /// 调用服务器端登录验证
        /// </summary>
        /// <param name="strServerAddress">站点地址</param>
        /// <param name="strError">错误信息</param>
        /// <returns>返回标识字符</returns>
        private string LoginAuther(string strServerAddress, ref string strError)
        {
            // Gathers every value sent to the server. An exception while encoding or collecting
            // machine data turns into a prefixed strError and an empty result. PostToServer
            // reports its own failures through strError instead of throwing.
            strError = string.Empty;
            string enpwd = string.Empty;
            string userID = string.Empty;
            string ipAddress = string.Empty;
            string computerName = string.Empty;
            string mac = string.Empty;
            // Sent as the Version query parameter.
            string strVerion = "1010";
            string serviceUrl = string.Format("{0}/System/Login/LoginByStoreCard.asp", strServerAddress);
            string strResult = string.Empty;

            try
            {
                enpwd = HexEncode2(txtPassword.Text);
                userID = NameEcode(txt_LoginName.Text.Trim());
                // Takes the first address the host name resolves to; it is passed to PostToServer
                // as cumpID.
                ipAddress = System.Net.Dns.GetHostByName(SystemInformation.ComputerName).AddressList[0].ToString();
                computerName = SystemInformation.ComputerName;
                mac = GetMacAddress();
                strResult = PostToServer(serviceUrl, userID, enpwd, ipAddress, computerName, mac,out strError, strVerion);
            }
            catch (Exception ex)
            {
                strError = UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0007 + ex.Message;
                return string.Empty;
            }
            return strResult;
        }
        #endregion
        #region 登录URL
        /// <summary>
        /// 登录URL
        /// </summary>
        private void LoginUrl()
        {
            if (!CheckTextInput())
            {
                return;
            }
            string hresult = string.Empty;
            string strServerAddress = txt_URL.Text;
            if (strServerAddress.ToLower().IndexOf("http://") < 0)
            {
                strServerAddress = "http://" + strServerAddress;
                txt_URL.Text = strServerAddress;
            }
            else
            {
                string[] s = strServerAddress.Split(new string[] { "://" }, StringSplitOptions.None);
                if (s.Length == 2)
                {
                    strServerAddress = "http://" + s[1];
                    txt_URL.Text = strServerAddress;
                }
            }
            string strResult = LoginAuther(strServerAddress, ref hresult);
            // A transport or preparation error is reported first; an empty reply with no error
            // gets a separate message.
            if (!string.IsNullOrEmpty(hresult))
            {
                MessageBox.Show(hresult, UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0004, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            if (string.IsNullOrEmpty(strResult))
            {
                MessageBox.Show(UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0008, UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0004, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            //继续登录验证
            try
            {
                // The reply must be XML whose root element is "Data" with an ErrDesc attribute.
                // Any other shape shows the same generic warning and stops.
                XmlDocument xmlNEW = new XmlDocument();
                xmlNEW.LoadXml(strResult);
                XmlNode rootOption = xmlNEW.SelectSingleNode("Data");
                if (rootOption == null)
                {
                    MessageBox.Show(UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0008, UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0004, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
                XmlAttribute flag = rootOption.Attributes["ErrDesc"];
                if (flag == null)
                {
                    MessageBox.Show(UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0008, UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0004, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
                string flagValue = flag.Value;
                // "ok" in any letter case means success; any other ErrDesc text is shown to the
                // user as the failure reason.
                if (flagValue.ToLower() == "ok")
                {
                    XmlAttribute accountValue = rootOption.Attributes["OrgID"];
                    if (accountValue == null)
                    {
                        MessageBox.Show(UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0008, UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0004, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        return;
                    }
                    // Surrounding braces are removed, so "{ABC}" becomes "ABC".
                    string accountID = accountValue.Value.Trim('{', '}');
                    string operatorName = txt_LoginName.Text.Trim();
                    string webSiteHostAddress = string.Empty;
                    string webSitePort = string.Empty;
                    // Uses the URL box, which already holds the normalised address from the step
                    // above.
                    GetHostAddress(txt_URL.Text.Trim(), ref webSiteHostAddress, ref webSitePort);
                    FormMarker savingcared = new FormMarker();
                    savingcared.HostAddress = webSiteHostAddress;
                    savingcared.WebSitePort = webSitePort;
                    savingcared.AccountID = accountID;
                    savingcared.OperatorName = operatorName;
                    // Passes this form's reference to FormMarker, since the login form is only
                    // hidden afterwards and not closed.
                    savingcared.LoginForm = this;
                    savingcared.Show();

                    // Login details are saved only after a successful login, and before the form
                    // is hidden.
                    SaveLogInfo(strServerAddress);
                    this.Hide();
                }
                else
                {
                    MessageBox.Show(flagValue, UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0009, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
            }
            catch (Exception exception)
            {
                // Covers malformed XML and failures while opening the next form. hresult is known
                // to be empty at this point, so the message below only appears when this catch
                // ran.
                hresult = exception.Message;
            }

            if (!string.IsNullOrEmpty(hresult))
            {
                MessageBox.Show(hresult, UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0009, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
            }
        }
        #endregion
        #region 获取服务器地址和端口
        private void GetHostAddress(string remoteServer, ref string hostAddress, ref string webSitePort)
        {
            if (remoteServer.ToLower().StartsWith("http"))
            {
                remoteServer = remoteServer.Substring("http://".Length);
            }
            if (remoteServer.IndexOf(":") > 0)
            {
                string[] hosts = remoteServer.Split(':');
                hostAddress = hosts[0];
                if (hosts.Length == 2)
                {
                    webSitePort = hosts[1];
                }
            }
        }
        #endregion
        #region 保存登录信息
        /// <summary>
        /// 保存登录信息
        /// </summary>
        private void SaveLogInfo(string strServerAddress)
        {
            // Saves the URL and login name and records two flags: fbitSaveLog ("1" when the box is
            // ticked) and fbitRe ("1" when it is not). When the box is unticked, logInfo.xml and
            // config.xml are deleted after being written, so the next start shows no saved site or
            // name. logSet.xml is always rewritten, and LoadLogSetInfo reads it at the next start.
            string fbitSaveLog = "0"; //是否保存登录信息
            string fbitRe = "0";//是否不保存
            string enpassword = string.Empty;
            //如果站点URL有重新的重新保存
            if (fopt.AddUrl(strServerAddress, xmlPath))
            {
                //重新加载站点列表
                LoadUrl();
            }
            //保存密码还是不保存密码
            if (check_pwd.Checked)
            {
                // The password is stored only in encrypted form and only when the box is ticked;
                // otherwise an empty string is saved with the name.
                enpassword = DESCryptoServiceHelper.Encrypt(txtPassword.Text);//加密
                fbitSaveLog = "1";
            }
            //保存登录名
            fopt.AddLogInfo(txt_LoginName.Text, enpassword, xmlLogPath);
            LoadLogInfo(false);
            //是否不保存密码
            if (!check_pwd.Checked)
            {
                //删除XML文件
                if (File.Exists(xmlLogPath))
                {
                    File.Delete(xmlLogPath);
                }
                if (File.Exists(xmlPath))
                {
                    File.Delete(xmlPath);
                }
                fbitRe = "1";
            }

            //设置保存状态
            fopt.EditSaveFlag(fbitSaveLog, fbitRe, xmlLogSetPath);
        }
        #endregion

        #region 其他方法

        /// <summary>
        /// Sends inXml as a UTF-8 text/xml POST body with an explicit Content-Length and no
        /// chunking, then reads the whole response as UTF-8. Exceptions from the request propagate
        /// to the caller, and strError is left empty.
        /// </summary>
        public  string NewPost(string serviceUrl, string inXml, out string strError)
        {
            byte[] postBytes = System.Text.Encoding.UTF8.GetBytes(inXml);   //传入到服务端的数据  
            strError = string.Empty;

            HttpWebRequest httpReq = (System.Net.HttpWebRequest)WebRequest.Create(serviceUrl);
            httpReq.PreAuthenticate = true;
            httpReq.SendChunked = false;
            httpReq.Method = "POST";
            httpReq.ContentType = "text/xml";
            httpReq.ContentLength = postBytes.Length;
            System.IO.Stream reqStream = httpReq.GetRequestStream();
            reqStream.Write(postBytes, 0, postBytes.Length);
            reqStream.Close();
            System.Net.HttpWebResponse postResult = (System.Net.HttpWebResponse)httpReq.GetResponse();
            System.IO.StreamReader stream = new StreamReader(postResult.GetResponseStream(), System.Text.Encoding.UTF8);
            string resultXML = stream.ReadToEnd();
            stream.Close();
            return resultXML;
        }
        /// <summary>
        /// Sends a synchronous POST with all values in the query string and an empty body. The
        /// values are joined exactly as given, so callers must encode them first. Timeouts (ms)
        /// are: resolve 10000, connect 10000, send 60000, receive 1800000, which is 30 minutes. On
        /// an exception the message goes to strError and an empty string is returned.
        /// </summary>
        private string PostToServer(string serviceUrl, string txtLoginName, string pwd, string cumpID, string cumpName, string mac,out string strError,string strVersion)
        {
            string result = string.Empty;
            strError = string.Empty;
            ServerXMLHTTPClass http = new ServerXMLHTTPClass();
            try
            {
                http.setTimeouts(10000, 10000, 60000, 1800000);
                http.open("POST", serviceUrl + "?txtLoginName=" + txtLoginName + "&pwd=" + pwd + "&cumpID=" + cumpID + "&cumpName=" + cumpName + "&mac=" + mac + "&Version=" + strVersion, false, null, null);
                http.setRequestHeader("Content-Type", "text/xml");
                http.send(string.Empty);
                result = http.responseText;
            }
            catch (Exception ex)
            {
                strError = ex.Message;
            }
            finally
            {
                http = null;
            }
            return result;
        }
        private string GetMacAddress()
        {
            #region 略

            // Uses the first interface, in enumeration order, that reports a non-empty physical
            // address.
            string macs = string.Empty;
            NetworkInterface[] NetCardList = NetworkInterface.GetAllNetworkInterfaces();
            foreach (NetworkInterface NetworkInterface in NetCardList)
            {
                PhysicalAddress phy = NetworkInterface.GetPhysicalAddress();//获取网络接口的物理地址
                if (string.IsNullOrEmpty(phy.ToString()) == false)
                {
                    macs = phy.ToString();//获取网卡MAC地址
                    break;
                }
            }
            string macAddress = string.Empty;
            // Only a 12-digit address is formatted, e.g. "001A2B3C4D5E" becomes
            // "00-1A-2B-3C-4D-5E"; anything else yields an empty string.
            if (!string.IsNullOrEmpty(macs) && macs.Length == 12)
            {
                macAddress = macs.Substring(0, 2) + "-" +
                                 macs.Substring(2, 2) + "-" +
                                 macs.Substring(4, 2) + "-" +
                                 macs.Substring(6, 2) + "-" +
                                 macs.Substring(8, 2) + "-" +
                                 macs.Substring(10, 2);
            }

            #endregion
            return macAddress;
        }
        /// <summary>
        /// HexEncode为十六进制编码
        /// </summary>
        private string HexEncode2(string strText)
        {
            #region 略

            //HexEncode
            string strResult = string.Empty;
            // Each character's code is written in lowercase hex without padding, prefixed by "00".
            // 'a' (97) gives "0061", tab (9) gives "009" and U+4E2D gives "004e2d", so the width
            // per character varies.
            foreach (char chr in strText)
            {
                string strHex16 = Convert.ToString((int)chr, 16);
                strResult = strResult + "00" + strHex16;
            }
            return strResult;

            #endregion
        }

        /// <summary>
        /// True only when GB18030 encodes the text in exactly two bytes; one-byte and four-byte
        /// encodings return false.
        /// </summary>
        public bool IsTwoBytesChar(string chr)//判断字符如果是两个字节的返回true，一个字节返回false  
        {
            #region 略

            string character = chr;
            System.Text.Encoding gb2012 = System.Text.Encoding.GetEncoding("GB18030");
            //判断字节数  
            if (gb2012.GetByteCount(character) == 2)
            { return true; }
            else
            { return false; }

            #endregion
        }

        public int ASCII(string chr)         //将字符转换为数值  
        {
            #region 略

            System.Text.Encoding gb2012 = System.Text.Encoding.GetEncoding("GB18030");
            byte[] bytes = gb2012.GetBytes(chr);
            if (IsTwoBytesChar(chr))
            {
                // Combines the two GB18030 bytes into a negative number. Bytes 0xB0,0xA1 give
                // 176*256+161-65536 = 45217-65536 = -20319. NameEcode depends on this sign.
                return bytes[0] * 256 + bytes[1] - 65536;
            }
            else
            { return bytes[0]; }

            #endregion
        }

        public string StringToHexString(string s)
        {
            #region 略

            // A negative value prints as 8 two's-complement hex digits, so -20319 becomes
            // "ffffb0a1"; one-byte values print plainly, e.g. 35 becomes "23".
            int character = ASCII(s);
            return Convert.ToString(character, 16);

            #endregion
        }

        /// <summary>
        /// URL-encodes a login name character by character using GB18030 bytes. A two-byte
        /// character's 8-digit hex is cut to its last four digits, "ffffb0a1" to "b0a1", which
        /// exceeds 0x7f and is written as "%b0%a1". Smaller codes become "+" for a space, "%xx" for
        /// characters in specChar ('#' becomes "%23"), or themselves.
        /// </summary>
        private string NameEcode(string str)
        {
            #region 略

            string result = "";
            char[] nameArray = str.ToCharArray();
            string specChar = "!#$%&'()*+,/:;<=>?[]^`{|}~%";
            for (int i = 0; i < str.Length; i++)
            {
                string nameChar = nameArray[i].ToString();
                string strCode = StringToHexString(nameChar);
                if (strCode.Length == 8)
                {
                    strCode = strCode.Substring(4, 4);
                }
                string code = "0x" + strCode;
                if (Convert.ToInt32(code, 16) > Convert.ToInt32("0x7f", 16))
                {
                    result = result + "%" + strCode.Substring(0, 2) + "%" + strCode.Substring(2, 2);
                }
                else
                {
                    if (nameChar == " ")
                    {
                        result = result + "+";
                    }
                    else if (specChar.IndexOf(nameChar) != -1)
                    {
                        result = result + "%" + strCode;
                    }
                    else
                    {
                        result = result + nameChar;
                    }
                }
            }
            return result;

            #endregion
        }

        #endregion

        /// <summary>
        /// Enter in the login name box moves focus to the password box.
        /// </summary>
        private void comboBox_LoginName_KeyPress(object sender, KeyPressEventArgs e)
        {
            string return_key = e.KeyChar.ToString();
            if (return_key == "\r")
            {
                txtPassword.Focus();
            }
        }
        #region 密码框判断回车
        /// <summary>
        /// Enter in the password box focuses the login button and then runs the same login path as
        /// clicking it.
        /// </summary>
        private void txtPassword_KeyPress(object sender, KeyPressEventArgs e)
        {
            string p = e.KeyChar.ToString();
            if (p == "\r")
            {
                this.user_Login.Focus();
                LoginUrl();
            }
        }
        /// <summary>
        /// 判断是否只含字母或数字
        /// </summary>
        public bool IsNatural_Number(string str)
        {
            // Matches ASCII letters and digits only; an empty string does not match.
            System.Text.RegularExpressions.Regex reg1 = new System.Text.RegularExpressions.Regex(@"^[A-Za-z0-9]+$");
            return reg1.IsMatch(str);
        }
        #endregion

        #region 站点地址框回车
        private void comboBox_Url_KeyPress(object sender, KeyPressEventArgs e)
        {
            string keychar = e.KeyChar.ToString();
            // Enter in the URL box moves focus to the login name box and ends handling.
            if (keychar == "\r")
            {
                this.txt_LoginName.Focus();
                return;
            }
            string tempKey = txt_URL.Text;
            if (keychar.Length == 1 && this.IsNatural_Number(keychar))
            {
                string temp = string.Empty;
                if (string.IsNullOrEmpty(txt_URL.Text))
                {
                    temp = tempKey + e.KeyChar.ToString();
                }
                else
                {
                    temp = txt_URL.Text.Replace(txt_URL.Text, string.Empty) + e.KeyChar.ToString();
                }

                if (!string.IsNullOrEmpty(temp.Trim()))
                {
                    if (urlTable != null)
                    {
                        if (temp.IndexOf("http://") < 0)
                        {
                            temp = "http://" + temp;
                        }
                    }

                }
            }
            else
            {
                if (!string.IsNullOrEmpty(tempKey.Trim()) && keychar == "\b")
                {
                    tempKey = tempKey.Substring(0, tempKey.Length - 1);

                    if (tempKey.IndexOf("http://") < 0)
                    {
                        tempKey = "http://" + tempKey;
                    }
                }
            }
        } 
        #endregion

        /// <summary>
        /// Re-applies the URL hint each time the box gains focus, matching the setup in the
        /// constructor.
        /// </summary>
        private void txt_URL_Enter(object sender, EventArgs e)
        {
            tp.ShowAlways = true;
            tp.SetToolTip(txt_URL, UFIDA_Retail_SavingCardMaker.RES_STR_INFO_0010);
        }
        #region 自绘控件
        /// <summary>
        /// Replaces designer captions with resource strings. This includes the URL box text, which
        /// LoadUrl later overwrites when a site is saved.
        /// </summary>
        private void ApplyUIText()
        {
            this.label2.Text = UFIDA_Retail_SavingCardMaker.RES_STR_CONTROL_FormLogin_label2_Text;
            this.check_pwd.Text = UFIDA_Retail_SavingCardMaker.RES_STR_CONTROL_FormLogin_check_pwd_Text;
            this.label3.Text = UFIDA_Retail_SavingCardMaker.RES_STR_CONTROL_FormLogin_label3_Text;
            this.txt_URL.Text = UFIDA_Retail_SavingCardMaker.RES_STR_CONTROL_FormLogin_txt_URL_Text;
            this.label1.Text = UFIDA_Retail_SavingCardMaker.RES_STR_CONTROL_FormLogin_label1_Text;
            this.Text = UFIDA_Retail_SavingCardMaker.RES_STR_CONTROL_FormLogin_Text;

        }
        #endregion
        #region Windows Form Designer generated code

        /// <summary>
        /// Releases designer components when disposing, then lets the base form clean up.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null)) { components.Dispose(); }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout. It wires the KeyPress handlers of the three text boxes and the URL
        /// box's Enter handler. It sets ControlBox to false, which removes the title-bar close box,
        /// so the cancel button closes the form.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormLogin));
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.user_Cancel = new UFIDA.Retail.SavingCardMaker.Control.UserButton();
            this.user_Login = new UFIDA.Retail.SavingCardMaker.Control.UserButton();
            this.txtPassword = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this.check_pwd = new System.Windows.Forms.CheckBox();
            this.label3 = new System.Windows.Forms.Label();
            this.pictureBox2 = new System.Windows.Forms.PictureBox();
            this.txt_LoginName = new System.Windows.Forms.TextBox();
            this.txt_URL = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            this.groupBox2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).BeginInit();
            this.SuspendLayout();
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.user_Cancel);
            this.groupBox2.Controls.Add(this.user_Login);
            this.groupBox2.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.groupBox2.Location = new System.Drawing.Point(0, 237);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(491, 72);
            this.groupBox2.TabIndex = 10;
            this.groupBox2.TabStop = false;
            // 
            // user_Cancel
            // 
            this.user_Cancel.Location = new System.Drawing.Point(264, 23);
            this.user_Cancel.Name = "user_Cancel";
            this.user_Cancel.Size = new System.Drawing.Size(79, 29);
            this.user_Cancel.TabIndex = 12;
            // 
            // user_Login
            // 
            this.user_Login.Location = new System.Drawing.Point(147, 23);
            this.user_Login.Name = "user_Login";
            this.user_Login.Size = new System.Drawing.Size(79, 29);
            this.user_Login.TabIndex = 11;
            // 
            // txtPassword
            // 
            this.txtPassword.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtPassword.Location = new System.Drawing.Point(181, 151);
            this.txtPassword.Name = "txtPassword";
            this.txtPassword.PasswordChar = '*';
            this.txtPassword.Size = new System.Drawing.Size(188, 21);
            this.txtPassword.TabIndex = 4;
            this.txtPassword.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtPassword_KeyPress);
            // 
            // label2
            // 
            this.label2.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(122, 154);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(53, 12);
            this.label2.TabIndex = 12;
            this.label2.Text = "密  码：";
            this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // check_pwd
            // 
            this.check_pwd.AutoSize = true;
            this.check_pwd.Location = new System.Drawing.Point(181, 195);
            this.check_pwd.Name = "check_pwd";
            this.check_pwd.Size = new System.Drawing.Size(120, 16);
            this.check_pwd.TabIndex = 6;
            this.check_pwd.Text = "记住站点和登录名";
            this.check_pwd.UseVisualStyleBackColor = true;
            // 
            // label3
            // 
            this.label3.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(122, 112);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(53, 12);
            this.label3.TabIndex = 19;
            this.label3.Text = "登录名：";
            this.label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // pictureBox2
            // 
            this.pictureBox2.BackgroundImage = global::UFIDA.Retail.SavingCardMaker.Properties.Resources.Top_cn;
            this.pictureBox2.Location = new System.Drawing.Point(0, 1);
            this.pictureBox2.Name = "pictureBox2";
            this.pictureBox2.Size = new System.Drawing.Size(491, 54);
            this.pictureBox2.TabIndex = 16;
            this.pictureBox2.TabStop = false;
            // 
            // txt_LoginName
            // 
            this.txt_LoginName.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txt_LoginName.Location = new System.Drawing.Point(181, 109);
            this.txt_LoginName.Name = "txt_LoginName";
            this.txt_LoginName.Size = new System.Drawing.Size(188, 21);
            this.txt_LoginName.TabIndex = 3;
            this.txt_LoginName.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.comboBox_LoginName_KeyPress);
            // 
            // txt_URL
            // 
            this.txt_URL.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.HistoryList;
            this.txt_URL.Location = new System.Drawing.Point(59, 64);
            this.txt_URL.Name = "txt_URL";
            this.txt_URL.Size = new System.Drawing.Size(420, 21);
            this.txt_URL.TabIndex = 2;
            this.txt_URL.Text = "http://";
            this.txt_URL.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.comboBox_Url_KeyPress);
            this.txt_URL.Enter += new System.EventHandler(this.txt_URL_Enter);
            // 
            // label1
            // 
            this.label1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(12, 67);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(41, 12);
            this.label1.TabIndex = 22;
            this.label1.Text = "站点：";
            this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // FormLogin
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Window;
            this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.ClientSize = new System.Drawing.Size(491, 309);
            this.ControlBox = false;
            this.Controls.Add(this.label1);
            this.Controls.Add(this.txt_URL);
            this.Controls.Add(this.txt_LoginName);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.check_pwd);
            this.Controls.Add(this.pictureBox2);
            this.Controls.Add(this.groupBox2);
            this.Controls.Add(this.txtPassword);
            this.Controls.Add(this.label2);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "FormLogin";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "系统登录";
            this.groupBox2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

        /// <summary>
        /// Stays null unless the designer adds components; Dispose checks for that.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.GroupBox groupBox2;
        private Control.UserButton user_Cancel;
        private Control.UserButton user_Login;
        private System.Windows.Forms.TextBox txtPassword;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.PictureBox pictureBox2;
        private System.Windows.Forms.CheckBox check_pwd;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.TextBox txt_LoginName;
        private System.Windows.Forms.TextBox txt_URL;
        private System.Windows.Forms.Label label1;
        /// <summary>
        /// Shows the URL hint; ShowAlways lets it appear even when the form is not active.
        /// </summary>
        private ToolTip tp = new ToolTip();
    }
}
