using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.EnterpriseServices;
using System.IO;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Xml;
using UFIDA.U8.DRP.Lib.Base.Common;
using UFIDA.U8.DRP.Lib.Base.Common.UData;
using UFIDA.U8.DRP.Lib.Base.Common.UXml;
using UFIDA.U8.DRP.Lib.Base.ComPlus;

namespace UFIDA.U8.DRP.Lib.Business.U8DRP_License
{
    /// <summary>
    /// The three GUIDs in ComClass are the class, interface and events identifiers repeated in the
    /// constants below; the COM interop attributes only take constant expressions, which is why the
    /// values appear twice.
    /// </summary>
    [ComClass("F20AB66B-F2C0-43AB-9DE5-E29B281C6DD3", "9BCAAE88-82F6-471A-9655-EB7199B7581F", "F20AB66B-F2C0-43AB-9DE5-E29B281C6DD4"), ProgId("U8DRP_License.LicenseC"), Guid("F20AB66B-F2C0-43AB-9DE5-E29B281C6DD3"), Transaction(TransactionOption.NotSupported), ClassInterface(ClassInterfaceType.None)]
    public class LicenseC : U8DRP_ComPlusBase, LicenseC._LicenseC
    {
        /// <summary>
        /// COM class identifier; it must stay equal to the first ComClass argument and to the Guid
        /// attribute, or registered clients will no longer find the class.
        /// </summary>
        public const string ClassId = "F20AB66B-F2C0-43AB-9DE5-E29B281C6DD3";
        /// <summary>
        /// Identifier of the _LicenseC dispatch interface, equal to the Guid on that interface.
        /// </summary>
        public const string InterfaceId = "9BCAAE88-82F6-471A-9655-EB7199B7581F";
        /// <summary>
        /// Events identifier matching the third ComClass argument.
        /// </summary>
        public const string EventsId = "F20AB66B-F2C0-43AB-9DE5-E29B281C6DD4";
        /// <summary>
        /// Fixed width of the address block used in every request and in the local MAC string.
        /// GetDbServerMACS and GetDbServerName pad to 49 characters, and the web methods read
        /// exactly characters 3 to 51 of a decrypted request as that block.
        /// </summary>
        public static int LicenseSerDBNameLength = 49;
        /// <summary>
        /// Product sign name passed to Dog's auth-count calls when GetProductSignName finds an SD
        /// database; ResetLicenseSer clears the count kept under it.
        /// </summary>
        public static string AllInOneProductSignName_SD = "DRP_bibobibobibo";
        /// <summary>
        /// Product sign name used instead of the SD one when only the RM database answers to
        /// GetDBSDRM.
        /// </summary>
        public static string AllInOneProductSignName_RM = "RM_bibobibobibo";

        /// <summary>
        /// Dispatch interface that COM clients bind to; with ClassInterfaceType.None on the class,
        /// only the members declared here are visible to COM, and each DispId must match the one on
        /// the implementing method.
        /// </summary>
        [ComVisible(true), Guid("9BCAAE88-82F6-471A-9655-EB7199B7581F")]
        public interface _LicenseC
        {
            [DispId(0x60030000)]
            object GetLicense(ref string s);
            [DispId(0x60030065)]
            object GetLicenseAIO2(string Server);
            [DispId(0x60030064)]
            object GetLicenseAIO(ref string s, string Server);
            [DispId(0x60030001)]
            short GetModelLicense(string sModel, ref object ErrDesc);
            [DispId(0x60030011)]
            string GetModelValue(string sModels, ref object ErrDesc);
            [DispId(0x60030002)]
            string GetLicenseRemote(string s, string sServerOld);
            [DispId(0x60030052)]
            string GetLicenseNew(string s);
            [DispId(0x60030003)]
            int GetServiceStatus(string sServiceName);
            [DispId(0x60030010)]
            object GetBarCode(ref string s);
            [DispId(0x60030012)]
            string GetBarCodeRemote(string s, string sServer);
            [DispId(0x60030008)]
            string GetLicenseWeb(string sContent, string dataSign);
            [DispId(1)]
            string DeleLicenseServerConfig(string request, string request2);
            [DispId(0x60030049)]
            string GetLicenseWeb1(string sContent, string dataSign, string licenseSerConfig);
            [DispId(0x60030048)]
            string GetBarCodeWeb(string sContent, string dataSign);
            [DispId(0x60030149)]
            string ResetLicenseSer(string server, string ErrDesc);
            [DispId(0x60030050)]
            string TestDog(int intType, string strServer, string strInfo, ref string ErrDesc);
            [DispId(0x60030051)]
            string GetLicenseUserInfo(string strServer);
            [DispId(0x6003005B)]
            bool CheckLicenseDate(string prevCheckedDate, ref string ErrDesc);
            [DispId(0x60030053)]
            bool CheckLicenseDateRemote(string strServer, string prevCheckedDate, ref string ErrDesc);
            [DispId(0x60030054)]
            string GetServerHardcode(string strServer, int intType, ref string ErrDesc);
            [DispId(0x60030055)]
            bool SetServerActivation(string strServer, string strActivatedInfo, ref string ErrDesc);
            [DispId(0x60030056)]
            bool SetServerSerialNO(string strServer, string strSNInfo, ref string ErrDesc);
            [DispId(0x60030057)]
            string GetModelValueRemote(string sModels, string strServer, ref string ErrDesc);
            [DispId(0x60030058)]
            string GetDogSerialNO(string strServer, int intType, ref string ErrDesc);
            [DispId(0x60030059)]
            string GetLicenseServerInfosRemote(string strServer, ref string ErrDesc);
            [DispId(0x6003005A)]
            string GetLicenseServerInfos(ref string ErrDesc);
            [DispId(0x6003005C)]
            string EncodeU8RString(string strSource, ref string ErrDesc);
            [DispId(0x6003005D)]
            string GetServerNoExchangecode(string strServer, ref string ErrDesc);
            [DispId(0x6003005E)]
            bool SetServerNoExchangecode(string strServer, string szContent, ref string ErrDesc);
        }

        /// <summary>
        /// COM activation needs a public parameterless constructor; there is no per-instance state
        /// to set up, because every method reads files, Dog or databases afresh.
        /// </summary>
        [DebuggerNonUserCode]
        public LicenseC()
        {
        }

        /// <summary>
        /// Builds a comma list with one value per code in s from the local dongle licence. RC
        /// always returns the dongle's RC value. Other codes return their own table value only when
        /// RC is "125"; otherwise they return Dog.GetModel("OO"). Missing or empty values become
        /// "0". For example, a dongle string "RC:125,A1:5" with s = "RC,A1,B2" gives "125,5,0".
        /// </summary>
        [DispId(0x60030000)]
        public object GetLicense(ref string s)
        {
            string[] strArray;
            Hashtable hashtable;
            string str;
            string sModel;
            string str3;
            string str4 = "";
            string rcValue;
            // An empty argument asks Dog for the whole licence string, which is expected to look
            // like "KEY:VALUE,KEY:VALUE".
            str = Dog.getDogLicense2("");
            strArray = str.Split(',');
            hashtable = new Hashtable();
            int num6;
            // The table is filled only when the licence has more than one comma-separated piece; a
            // single piece leaves it empty, so RC then comes from Dog.GetModel.
            if (strArray.Length > 1)
            {
                foreach (string str7 in strArray)
                {
                    // A piece without a colon is stored under the empty key with value 0.
                    // Hashtable.Add throws ArgumentException on a repeated key, so two such
                    // pieces, or two pieces with the same code, make the whole call fail.
                    if (Strings.InStr(str7.ToString(), ":", CompareMethod.Binary) > 0)
                    {
                        str3 = str7.Split(':')[0].Trim();
                        // Conversions.ToInteger throws for a non-numeric value, so each value
                        // after the colon must parse as a number; stored values are integers, so
                        // "007" comes back later as "7".
                        num6 = Conversions.ToInteger(str7.Split(':')[1].Trim());
                    }
                    else
                    {
                        str3 = "";
                        num6 = 0;
                    }
                    // Negative rights are clamped to 0 so callers never see a value below zero.
                    if (num6 < 0)
                    {
                        num6 = 0;
                    }
                    hashtable.Add(str3, num6);
                }
            }
            rcValue = "";
            if (hashtable.ContainsKey("RC"))
            {
                rcValue = Conversions.ToString(hashtable["RC"]);
            }
            else
            {
                rcValue = Dog.GetModel("RC");
            }
            // An empty or blank s returns an empty string rather than a list of zeros.
            if (Operators.CompareString(s.Trim(), "", false) != 0)
            {
                strArray = Strings.Split(s.Trim(), ",", -1, CompareMethod.Binary);
                for (int firstIndex = 0; firstIndex < strArray.Length; firstIndex++)
                {
                    sModel = "0";
                    if (Operators.CompareString(strArray[firstIndex], "RC", false) == 0)
                    {
                        sModel = rcValue;
                    }
                    else
                    {
                        // "125" is compared as text, so rcValue must read exactly "125" after the
                        // integer round trip for per-code values to be used.
                        if (Operators.CompareString(rcValue, "125", false) == 0)
                        {
                            if (hashtable.ContainsKey(strArray[firstIndex]))
                            {
                                sModel = Conversions.ToString(hashtable[strArray[firstIndex]]);
                            }
                        }
                        else
                        {
                            sModel = Dog.GetModel("OO");
                        }
                        if (string.IsNullOrEmpty(sModel))
                        {
                            sModel = "0";
                        }
                    }
                    // Each value is followed by a comma, and the trailing comma is trimmed once
                    // the loop ends, so n codes give n values and n-1 commas.
                    str4 = str4 + sModel + ",";
                }
                if (Operators.CompareString(str4, "", false) != 0)
                {
                    str4 = str4.TrimEnd(',');
                }
            }
            return str4;
        }

        /// <summary>
        /// Returns Dog's whole all-in-one licence string for the given server, as TestDog does with
        /// type 1.
        /// </summary>
        [DispId(0x60030065)]
        public object GetLicenseAIO2(string Server)
        {
            return Dog.AllInOne_getDogLicense(Server);
        }

        /// <summary>
        /// Same selection rules as GetLicense, but the values come from
        /// Dog.GetAuthRightsTable(Server, "0"). When RC is not "125", every code other than RC
        /// yields "0" instead of a Dog lookup. For example, a table with RC=125 and A1=3, asked for
        /// "A1,RC", gives "3,125", and with RC=100 it gives "0,100".
        /// </summary>
        [DispId(0x60030064)]
        public object GetLicenseAIO(ref string s, string Server)
        {
            Hashtable authRightsTable;
            int num2;
            string str;
            string str3 = "";
            authRightsTable = Dog.GetAuthRightsTable(Server, "0");
            str = "";
            num2 = 0;
            if (authRightsTable.ContainsKey("RC"))
            {
                str = Conversions.ToString(authRightsTable["RC"]);
            }
            if (authRightsTable.ContainsKey("OO"))
            {
                string str2 = Conversions.ToString(authRightsTable["OO"]);
                if (!string.IsNullOrEmpty(str2))
                {
                    int.TryParse(str2, out num2);
                }
            }
            if (Operators.CompareString(s.Trim(), "", false) != 0)
            {
                string[] strArray = Strings.Split(s.Trim(), ",", -1, CompareMethod.Binary);
                for (int firstIndex = 0; firstIndex < strArray.Length; firstIndex++)
                {
                    string sModel = "0";
                    if (Operators.CompareString(strArray[firstIndex], "RC", false) == 0)
                    {
                        sModel = str;
                    }
                    else
                    {
                        if (Operators.CompareString(str, "125", false) == 0)
                        {
                            if (authRightsTable.ContainsKey(strArray[firstIndex]))
                            {
                                sModel = Conversions.ToString(authRightsTable[strArray[firstIndex]]);
                            }
                        }
                        else
                        {
                            sModel = "0";
                        }
                        if (string.IsNullOrEmpty(sModel))
                        {
                            sModel = "0";
                        }
                    }
                    str3 = str3 + sModel + ",";
                }
                if (Operators.CompareString(str3, "", false) != 0)
                {
                    str3 = str3.TrimEnd(',');
                }
            }
            return str3;
        }

        /// <summary>
        /// Returns the right for a single model code from U8DRP_DogLicense.xml in the system path,
        /// or 0. A status of 3 from GetServiceStatus (service present but not running) and any
        /// other non-zero status each set ErrDesc to a different message and return 0 without
        /// reading the file.
        /// </summary>
        [DispId(0x60030001)]
        public short GetModelLicense(string sModel, ref object ErrDesc)
        {
            string[] obj3;
            string[] obj2;
            XmlDataDocument xmlDocument;
            int num = GetServiceStatus("U8DRP_DogMonitor");
            if (num == 3)
            {
                ErrDesc = "加密狗监听服务未启动。";
            }
            else
            {
                if (num != 0)
                {
                    ErrDesc = "未找到加密狗监听服务。";
                }
                else
                {
                    xmlDocument = new XmlDataDocument();

                    object str2 = RuntimeHelpers.GetObjectValue(Operators.ConcatenateObject
                (modAPI.GetSystemPath(), @"\U8DRP_DogLicense.xml"));
                    object[] args = new object[] { RuntimeHelpers.GetObjectValue
                (str2) };
                    bool[] copyBack = new bool[] { true };
                    // The Load call is late-bound with a copy-back flag, the way a ByRef argument
                    // is passed through the VB runtime. A missing or malformed file makes Load
                    // throw out of this method.
                    NewLateBinding.LateCall(xmlDocument, null, "Load", args, null, null, copyBack, true);
                    if (copyBack[0])
                    {
                        str2 = RuntimeHelpers.GetObjectValue(args[0]);
                    }
                    // Model and Right are parallel comma lists: the right for the model at
                    // position i is the entry at position i of Right. For example, Model "A,B"
                    // with Right "1,0" gives 0 for "B". The right must parse as a short.
                    obj2 = Strings.Split(Conversions.ToString(Operators.ConcatenateObject
                (xmlDocument.DocumentElement.GetAttribute("Model"), "")), ",",
                -1, CompareMethod.Binary);
                    obj3 = Strings.Split(Conversions.ToString(Operators.ConcatenateObject
                (xmlDocument.DocumentElement.GetAttribute("Right"), "")), ",",
                -1, CompareMethod.Binary);
                    ErrDesc = Conversions.ToString(Operators.ConcatenateObject
                (xmlDocument.DocumentElement.GetAttribute("ErrDesc"), ""));
                    // A non-empty ErrDesc attribute in the file means the monitor recorded an
                    // error; it is passed back to the caller and the result is 0.
                    if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                    {
                        return 0;
                    }
                    // Only the first matching model counts, and an unknown model falls through to
                    // return 0.
                    for (int index = 0; index < obj2.Length; index++)
                    {
                        if (Operators.CompareString(obj2[index], sModel, false) == 0)
                        {
                            return Conversions.ToShort(obj3[index]);
                        }
                    }
                }
            }
            return 0;
        }

        /// <summary>
        /// Multi-code version of GetModelValue's file lookup. For each code in sModels it returns
        /// the right at the same position in the Right list, or an empty string when the code is
        /// not listed. Unlike GetModelLicense, it does not check the monitor service first. For
        /// example, Model "A,B" and Right "1,0" asked for "B,C" give "0,".
        /// </summary>
        [DispId(0x60030011)]
        public string GetModelValue(string sModels, ref object ErrDesc)
        {
            string[] strArray;
            string[] strArray2;
            string[] strArray3;
            string str2;
            string str = "";
            XmlDataDocument document;

            document = new XmlDataDocument();
            int num3;
            string str3;
            str2 = Conversions.ToString(Operators.ConcatenateObject
        (modAPI.GetSystemPath(), @"\U8DRP_DogLicense.xml"));
            document.Load(str2);
            strArray2 = Strings.Split(Conversions.ToString(Operators.ConcatenateObject
        (document.DocumentElement.GetAttribute("Model"), "")), ",", -1, CompareMethod.Binary);
            strArray3 = Strings.Split(Conversions.ToString(Operators.ConcatenateObject
        (document.DocumentElement.GetAttribute("Right"), "")), ",", -1, CompareMethod.Binary);
            strArray = Strings.Split(sModels, ",", -1, CompareMethod.Binary);
            ErrDesc = Conversions.ToString(Operators.ConcatenateObject
        (document.DocumentElement.GetAttribute("ErrDesc"), ""));
            // When the file carries an ErrDesc, the result stays empty and only ErrDesc reports
            // the problem.
            if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
            {
                str3 = "";
                for (num3 = 0; num3 < strArray.Length; num3++)
                {
                    string str4 = "";
                    for (int num = 0; num < strArray2.Length; num++)
                    {
                        if (Operators.CompareString(strArray2[num], strArray[num3], false) == 0)
                        {
                            str4 = strArray3[num];
                            break;
                        }
                    }
                    str3 = str3 + str4 + ",";
                }
                if (Operators.CompareString(str3, "", false) != 0)
                {
                    // Drops the trailing comma; because each code adds one comma, the string is
                    // never empty here unless sModels itself splits into nothing.
                    str3 = str3.Substring(0, str3.Length - 1);
                }
                str = str3;
            }
            return str;
        }

        /// <summary>
        /// Remote licence query used by clients. It returns GetLicenseAIO's values only when the
        /// auth count stored through Dog for this product equals the current address string;
        /// otherwise it returns a default of one "0" per requested code. The first call for a
        /// product, when Dog returns no stored count, registers the current addresses, so later
        /// callers with different database addresses get only zeros.
        /// </summary>
        [DispId(0x60030002)]
        public string GetLicenseRemote(string s, string sServerOld)
        {
            string str5;
            short num3 = 0;
            string str3 = "";
            object objectValue;
            string str2;
            string[] strArray;
            string str6;
            string str8;
            string str9;
            string str10;
            if (!string.IsNullOrEmpty(s))
            {
                int num2;
                strArray = s.Split(',');
                num2 = strArray.Length;
                // Builds the default answer: for three codes, "000" becomes "0,0,0," and then
                // "0,0,0".
                str3 = new string('0', num2);
                str3 = str3.Replace("0", "0,");
                str3 = str3.TrimEnd(',');
            }
            str2 = sServerOld;
            if (string.IsNullOrEmpty(str2))
            {
                str2 = "localhost";
            }
            try
            {
                if ((Operators.CompareString(str2, "", false) != 0) && str2.ToLower().StartsWith("http://"))
                {
                    num3 = 0x3e9;
                    throw new ApplicationException("加密监听服务中设置的加密服务器不能以 http:// 开头！");
                }
                objectValue = "";
                str9 = "";
                str6 = GetDbServerMACS();
                str10 = "";
                // May return null when neither database is recognised; that null is passed on to
                // Dog as the sign name.
                str8 = GetProductSignName();
                str10 = Dog.AllInOne_GetAuthCount(str2, str8);
                // An empty stored count means no machine has claimed this product yet, so the
                // current addresses are registered before the rights are read.
                if ((Operators.CompareString(str10, null, false) == 0) || (Operators.CompareString(str10, "", false) == 0))
                {
                    Dog.AllInOne_SetAuthCount(str2, str8, str6, ref str9);
                    objectValue = Conversions.ToString(this.GetLicenseAIO(ref s, str2));
                    LogError("s,sServer,AllInOneProductSignName,mac", string.Concat(new string[]
                        {
                    s, "#", str2, "#", str8, "#", str6
                        }));
                }
                else if (Operators.CompareString(str6, str10, false) == 0)
                {
                    objectValue = Conversions.ToString(this.GetLicenseAIO(ref s, str2));
                    LogError("s,sServer,result", string.Concat(new string[]
                        {
                    s, "#", str2, "#", Conversions.ToString(objectValue)
                        }));
                }
                else
                {
                    // Addresses differ from the registered ones: the mismatch and both address
                    // strings are logged, and the default zeros are returned.
                    LogError("U8DRP_License.GetLicenseRemote", "一个加密盒只能由一套分销/零售使用！如果更换服务器，请重启插有加密盒的服务器！");
                    LogError("U8DRP_License.GetLicenseRemote.M", str6);
                    LogError("U8DRP_License.GetLicenseRemote.S", str10);
                }
                // An empty result from GetLicenseAIO, which happens when s is blank or on a
                // mismatch, is replaced by the zero default so callers always get a string.
                if (Operators.CompareString(Conversions.ToString(objectValue), "", false) == 0)
                {
                    objectValue = str3;
                }
                str5 = Conversions.ToString(objectValue);
            }
            catch (Exception exception1)
            {
                ProjectData.SetProjectError(exception1);
                Exception exception = exception1;
                LogError("U8DRP_License.GetLicenseRemote", exception.Message);
                if (num3 >= 0x3e8)
                {
                    throw;
                }
                LogError("U8DRP_License.GetLicenseRemote", exception.Message);
                str5 = str3;
                ProjectData.ClearProjectError();
            }
            return str5;
        }

        /// <summary>
        /// Local counterpart of GetLicenseWeb1. It records the current SD and RM addresses in the
        /// config file if those slots are empty, then allows GetLicense only if one of the recorded
        /// adapter addresses appears among the current ones.
        /// </summary>
        [DispId(0x60030052)]
        public string GetLicenseNew(string s)
        {
            string localDbServerMACS = GetDbServerMACS();
            string str2 = localDbServerMACS.Trim().ToUpper();
            string[] strArray;
            char[] anyOf = new char[] { ';' };
            strArray = str2.Split(anyOf);
            // Splitting on ';' needs the separator that GetDbServerMACS always inserts, so index 1
            // exists even when both parts are empty.
            WriteLicenseSrvConfig(strArray[0], strArray[1]);
            string[] licenseServerConfig = GetLicenseServerConfig("");
            // The "123" prefix stands where the three-character tag sits in a decrypted web
            // request, so CheckIsLicenseRequest's Substring(3, 49) reads the address block in the
            // same place for both callers.
            if (!this.CheckIsLicenseRequest(licenseServerConfig, "123" + localDbServerMACS))
            {
                LogError("U8DRP_License.GetLicenseNew", "一个加密盒只能由一套分销/零售使用！如果更换服务器，在有加密盒的服务器上删除‘" + Environment.GetFolderPath(Environment.SpecialFolder.System) + @"\U8DRP_LicenseSerConfig.xml’文件！");
                return "";
            }
            return Conversions.ToString(GetLicense(ref s));
        }

        /// <summary>
        /// Returns 0 when the named Windows service is running, 1 when the service control manager
        /// cannot be opened, 2 when the service cannot be opened, and 3 when it exists but is in
        /// any state other than 4. Both handles are closed on every path that opened them.
        /// </summary>
        [DispId(0x60030003)]
        public int GetServiceStatus(string sServiceName)
        {
            modService.SERVICE_STATUS service_status = default(modService.SERVICE_STATUS);
            int num;
            int num3;
            string lpFileName = "";
            string lpWindowName = "ServicesActive";
            // Opens the active services database with access mask 1; a zero handle means failure.
            num3 = modService.OpenSCManager(ref lpFileName, ref lpWindowName, 1);
            if (num3 == 0)
            {
                return 1;
            }
            // Access mask 4 is enough to query status; a zero handle usually means the service is
            // not installed.
            num = modService.OpenService(num3, ref sServiceName, 4);
            if (num == 0)
            {
                int num4;
                num4 = modService.CloseServiceHandle(num3);
                return 2;
            }
            int num2;
            num2 = modService.QueryServiceStatus(num, ref service_status);
            if (service_status.dwCurrentState != 4)
            {
                num2 = modService.CloseServiceHandle(num);
                num2 = modService.CloseServiceHandle(num3);
                return 3;
            }
            num2 = modService.CloseServiceHandle(num);
            num2 = modService.CloseServiceHandle(num3);
            return 0;
        }

        /// <summary>
        /// Returns the dongle's barcode value as an object. The s argument is not read, and
        /// concatenating onto "" turns a Nothing result into an empty string.
        /// </summary>
        [DispId(0x60030010)]
        public object GetBarCode(ref string s)
        {
            object str;
            str = "";
            str = Operators.ConcatenateObject
                (str, Dog.GetBarcodeS("BarCode"));
            return RuntimeHelpers.GetObjectValue(str);
        }

        /// <summary>
        /// Reads the SN entry from the auth-rights table of the server named in U8DRP_Model.xml,
        /// returning "" when the entry is absent.
        /// </summary>
        [DispId(0x60030012)]
        public string GetBarCodeRemote(string s, string sServer)
        {
            Hashtable hashtable;
            string modelServer = GetModelServer();
            string str = "";
            hashtable = Dog.GetAuthRightsTable(modelServer, "0");
            if (hashtable.ContainsKey("SN"))
            {
                str = Conversions.ToString(hashtable["SN"]);
            }
            return str;
        }

        /// <summary>
        /// Reads the Server attribute from the root of U8DRP_Model.xml in the system folder.
        /// XmlElement.GetAttribute returns "" for a missing attribute, and any failure, such as a
        /// missing file, also yields "", which the callers then pass to Dog as the server.
        /// </summary>
        private string GetModelServer()
        {
            XmlDataDocument document;
            FileStream stream;
            string str3;
            StreamReader reader;
            string model;
            try
            {
                string fileName = Environment.GetFolderPath(Environment.SpecialFolder.System) + @"\U8DRP_Model.xml";
                stream = new FileStream(fileName, FileMode.Open);
                reader = new StreamReader(stream);
                model = reader.ReadToEnd();
                // The reader and stream are closed before parsing so the file is not held open
                // while XML errors are raised.
                reader.Close();
                stream.Close();
                document = new XmlDataDocument();
                document.LoadXml(model);
                str3 = document.DocumentElement.GetAttribute("Server");
            }
            catch (Exception exception1)
            {
                ProjectData.SetProjectError(exception1);
                Exception exception = exception1;
                str3 = "";
                ProjectData.ClearProjectError();
            }
            return str3;
        }

        /// <summary>
        /// Client side of the web licence exchange. It sends "tag + address block + s", encrypted,
        /// and accepts the decrypted answer only if it starts with the same three-digit millisecond
        /// tag and the same 49-character block, ignoring case; the remainder after character 52 is
        /// the licence list.
        /// </summary>
        private string GetWebServiceLicense(string s, string sServer)
        {
            string str;
            string str2;
            string str3 = s;
            // The millisecond field "fff" is always three digits, which fixes the tag width at 3;
            // the server echoes it, so a reply to an earlier request usually has a different tag.
            string str7 = DateTime.Now.ToString("fff");
            str = GetDbServerMACS();
            str3 = str7 + str + str3;
            str2 = EncryptQuest(str3);
            string dataSign = SignQuest(str2);
            string webServiceResponse = GetWebServiceResponse(str2, sServer, dataSign);
            string str4 = DncryptSrvResponse(webServiceResponse);
            // A reply needs more than 52 characters, 3 for the tag and 49 for the block, to carry
            // any licence data.
            if ((str4 == null) || (str4.Length <= (LicenseSerDBNameLength + 3)))
            {
                return "";
            }
            string str6 = str4.Substring(0, 3);
            string strA = str4.Substring(3, LicenseSerDBNameLength);
            if ((Operators.CompareString(str6, str7, false) != 0) || (Operators.CompareString(strA.ToUpper(), str.ToUpper(), false) != 0))
            {
                str4 = "";
            }
            else
            {
                str4 = str4.Substring(LicenseSerDBNameLength + 3);
            }
            return str4;
        }

        /// <summary>
        /// Returns the SQL Server data source of the SD enterprise connection, padded with spaces
        /// to 49 characters. If the late-bound call reports an error or anything throws, it returns
        /// 49 spaces. Names longer than 49 are returned unpadded and untruncated.
        /// </summary>
        private string GetDbServerName()
        {
            object strC = null;
            object[] objArray;
            bool[] flagArray;
            ProjectData.ClearProjectError();
            object objectValue;
            string str;
            object obj2;
            string dataSource;
            SqlConnectionStringBuilder builder;
            try
            {
                // Creates the login-info COM object by ProgID through late binding; CreateObject
                // throws if the ProgID is not registered, which lands in the catch.
                obj2 = RuntimeHelpers.GetObjectValue(Interaction.CreateObject
            ("U8DRP_LoginInfo.LoginInfoC", ""));
                object obj4 = obj2;
                string memberName = "getEntConn_Net";
                objArray = new object[4];
                objArray[0] = "";
                objArray[1] = "<Data sn='SD'/>";
                objArray[2] = "";
                objArray[3] = RuntimeHelpers.GetObjectValue(strC);
                object[] args = objArray;
                flagArray = new bool[4];
                flagArray[0] = false;
                flagArray[1] = false;
                flagArray[2] = false;
                // Only the fourth argument is copied back; it carries the callee's error text, and
                // a non-empty value means the returned connection string must not be used.
                flagArray[3] = true;
                object obj3 = NewLateBinding.LateGet
                (obj4, null, memberName, args, null, null, flagArray);
                if (flagArray[3])
                {
                    strC = RuntimeHelpers
                .GetObjectValue(objArray[3]);
                }
                objectValue = RuntimeHelpers.GetObjectValue(obj3);
                if (Operators.ConditionalCompareObjectNotEqual(strC, "", false))
                {
                    str = new string(char.Parse(" "), LicenseSerDBNameLength);
                }
                else
                {
                    builder = new SqlConnectionStringBuilder();
                    builder.ConnectionString = Conversions.ToString(objectValue);
                    dataSource = builder.DataSource;
                    if (dataSource.Length < LicenseSerDBNameLength)
                    {
                        dataSource = dataSource + new string(char.Parse(" "), LicenseSerDBNameLength - dataSource.Length);
                    }
                    str = dataSource;
                }
            }
            catch (Exception exception1)
            {
                ProjectData.SetProjectError(exception1);
                Exception exception = exception1;
                str = new string(char.Parse(" "), LicenseSerDBNameLength);
                ProjectData.ClearProjectError();
            }
            return str;
        }

        /// <summary>
        /// Builds "SDMACS;RMMACS" in upper case from the adapter addresses each enterprise database
        /// server reports, padded with spaces to 49 characters. A part is filled only when
        /// GetDBSDRM confirms the database type, so a missing RM system gives "SDMACS;". Any
        /// failure returns 49 spaces, which split to a single empty part with no ';'.
        /// </summary>
        private string GetDbServerMACS()
        {
            ProjectData.ClearProjectError();
            DataTable table;
            string str2;
            string netMAC;
            string str7;
            string str8;
            string str9;
            string entConnectionStr;
            string str11;
            try
            {
                str9 = "";
                str8 = "";
                netMAC = "";
                str7 = "";
                table = new DataTable();
                entConnectionStr = this.GetEntConnectionStr("SD");
                str11 = this.GetEntConnectionStr("RM");
                if (Operators.CompareString(this.GetDBSDRM(entConnectionStr), "SD", false) == 0)
                {
                    str8 = this.GetNetMAC(entConnectionStr);
                }
                if (Operators.CompareString(this.GetDBSDRM(str11), "RM", false) == 0)
                {
                    netMAC = this.GetNetMAC(str11);
                }
                str9 = str8 + ";" + netMAC;
                // Padding keeps the block exactly 49 characters for short strings so it lines up
                // with LicenseSerDBNameLength; strings already longer are kept whole and will not
                // fit the 49-character slot.
                if (str9.Length < LicenseSerDBNameLength)
                {
                    str9 = str9 + new string(char.Parse(" "), LicenseSerDBNameLength - str9.Length);
                }
                str2 = str9.ToUpper();
            }
            catch (Exception exception1)
            {
                ProjectData.SetProjectError(exception1);
                Exception exception = exception1;
                str2 = new string(char.Parse(" "), LicenseSerDBNameLength);
                LogError("U8DRP_License.GetDbServerMACS,ER:", Information.Err().Description);
                ProjectData.ClearProjectError();
            }
            return str2;
        }

        /// <summary>
        /// Returns the concatenated adapter addresses of the database server, each reduced to 12
        /// hex characters, in the order ipconfig lists them.
        /// </summary>
        private string GetNetMAC(string constr)
        {
            DataTable table;
            int num2;
            string str;
            string str3 = "";
            str = "";
            string c = "Select @@VERSION";
            string str2 = RuntimeHelpers.GetObjectValue(UDataProvider.ExecuteScalar(constr, c)).ToString();
            // For version strings naming SQL Server 2005 or 2008, turns on advanced options and
            // xp_cmdshell with RECONFIGURE before use; the calls throw if the login lacks
            // permission to change server configuration.
            if ((Strings.InStr(1, str2, "Microsoft SQL Server 2005 - 9.", CompareMethod.Binary) > 0) || (Strings.InStr(1, str2, "Microsoft SQL Server 2008", CompareMethod.Binary) > 0))
            {
                UDataProvider.ExecuteNonQuery(constr, "sp_configure 'allow updates', 0;");
                UDataProvider.ExecuteNonQuery(constr, "RECONFIGURE WITH OVERRIDE;");
                UDataProvider.ExecuteNonQuery(constr, "sp_configure 'show advanced options', 1;");
                UDataProvider.ExecuteNonQuery(constr, "RECONFIGURE WITH OVERRIDE;");
                UDataProvider.ExecuteNonQuery(constr, "sp_configure 'xp_cmdshell',1;");
                UDataProvider.ExecuteNonQuery(constr, "RECONFIGURE WITH OVERRIDE;");
            }
            table = new DataTable();
            // Each line of the command's output comes back as one row with the text in column 0.
            table = UDataProvider.GetTable(constr, "master.dbo.xp_cmdshell 'ipconfig /all'");
            int num3 = table.Rows.Count - 1;
            for (num2 = 0; num2 <= num3; num2++)
            {
                // IndexOf must be above 0, so only indented lines match, and the match is on the
                // English label.
                if (table.Rows[num2][0].ToString().ToLower().IndexOf("physical address") > 0)
                {
                    str = table.Rows[num2][0].ToString();
                    if (str.IndexOf(":") > 0)
                    {
                        // Keeps text from the first colon and strips colons, dashes, spaces,
                        // literal "\r" and "\n" sequences and carriage returns. An address written
                        // as six dash-separated pairs becomes 12 characters, the chunk size GetMac
                        // expects.
                        str = str.Substring(table.Rows[num2][0].ToString().IndexOf(":"));
                        str = str.Replace(":", "");
                        str = str.Replace("-", "");
                        str = str.Replace(" ", "");
                        str = str.Replace(@"\r", "");
                        str = str.Replace(@"\n", "");
                        str = str.Replace("\r", "");
                        str3 = str3 + str;
                    }
                }
            }
            return str3;
        }

        /// <summary>
        /// Chooses the sign name for the auth count. The SD database is checked first, so when both
        /// databases are recognised the SD name wins; when neither is, the result is null.
        /// </summary>
        private string GetProductSignName()
        {
            string str = null;
            string strConstr = this.GetEntConnectionStr("SD");
            string entConnectionStr = this.GetEntConnectionStr("RM");
            if (Operators.CompareString(this.GetDBSDRM(strConstr), "SD", false) == 0)
            {
                str = LicenseC.AllInOneProductSignName_SD;
            }
            else
            {
                if (Operators.CompareString(this.GetDBSDRM(entConnectionStr), "RM", false) == 0)
                {
                    str = LicenseC.AllInOneProductSignName_RM;
                }
            }
            return str;
        }

        /// <summary>
        /// Classifies a database as "SD" or "RM" from the U8DRP_SysName row of sys_userpara by
        /// looking for one of two product-name substrings in fchrValue. Because the check is
        /// IndexOf &gt; 0, a name that starts with the substring is not recognised. No row, a bad
        /// connection string or any other error gives "".
        /// </summary>
        private string GetDBSDRM(string constr)
        {
            string str;
            DataTable table;
            string str2;
            try
            {
                str2 = "";
                table = new DataTable();
                table = UDataProvider.GetTable(constr, "select * from sys_userpara where fchritem='U8DRP_SysName'");
                str2 = table.Rows[0]["fchrValue"].ToString();
                if (str2.IndexOf("网络分销管理") > 0)
                {
                    return "SD";
                }
                if (str2.IndexOf("连锁零售管理") > 0)
                {
                    str = "RM";
                }
                else
                {
                    str = "";
                }
            }
            catch (Exception exception1)
            {
                ProjectData.SetProjectError(exception1);
                Exception exception = exception1;
                str = "";
                ProjectData.ClearProjectError();
            }
            return str;
        }

        /// <summary>
        /// Late-binds LoginInfoC.getEntConn_Net with a &lt;Data sn='TYPE'/&gt; request to get the
        /// enterprise connection string for SD or RM. An error text returned through the fourth
        /// argument, or an exception, is logged and turns into "".
        /// </summary>
        private string GetEntConnectionStr(string type)
        {
            object strC = null;
            object[] objArray;
            bool[] flagArray;
            ProjectData.ClearProjectError();
            object objectValue;
            string str;
            object obj2;
            try
            {
                obj2 = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", ""));
                object obj4 = obj2;
                string memberName = "getEntConn_Net";
                objArray = new object[4];
                objArray[0] = "";
                objArray[1] = "<Data sn='" + type.ToUpper() + "'/>";
                objArray[2] = "";
                objArray[3] = RuntimeHelpers.GetObjectValue(strC);
                object[] args = objArray;
                flagArray = new bool[4];
                flagArray[0] = false;
                flagArray[1] = false;
                flagArray[2] = false;
                flagArray[3] = true;
                object obj3 = NewLateBinding.LateGet(obj4, null, memberName, args, null, null, flagArray);
                if (flagArray[3])
                {
                    strC = RuntimeHelpers
                .GetObjectValue(objArray[3]);
                }
                objectValue = RuntimeHelpers.GetObjectValue(obj3);
                if (Operators.ConditionalCompareObjectNotEqual(strC, "", false))
                {
                    LogError("U8DRP_License.GetEntConnectionStr,e:", Conversions.ToString(strC));
                    LogError("U8DRP_License.GetEntConnectionStr,ER:", Information.Err().Description);
                    str = "";
                }
                else
                {
                    str = Conversions.ToString(objectValue);
                }
            }
            catch (Exception exception1)
            {
                ProjectData.SetProjectError(exception1);
                Exception exception = exception1;
                LogError("U8DRP_License.GetEntConnectionStr,ER:", Information.Err().Description);
                str = "";
                ProjectData.ClearProjectError();
            }
            return str;
        }

        /// <summary>
        /// Barcode web call with an empty signature; it relies on GetWebServiceResponseBarcode for
        /// the URL handling.
        /// </summary>
        private string GetWebServiceBarCode(string s, string sServer)
        {
            return this.GetWebServiceResponseBarcode(s, sServer, "");
        }

        private string GetWebServiceResponse(string s, string sServer, string dataSign)
        {
            U8DRP_DogLicenseSrv.U8DRP_DogLicenseSrv service;
            string str2;
            try
            {
                service = new U8DRP_DogLicenseSrv.U8DRP_DogLicenseSrv();
                str2 = sServer;
                if (str2.EndsWith("\\"))
                {
                    str2 = str2.Substring(0, str2.Length - 1);
                }
                if (str2.EndsWith("/"))
                {
                    str2 = str2.Substring(0, str2.Length - 1);
                }
                service.Url = str2 + "/DRPWebService/U8DRP_DogLicenseSrv.asmx";
                // 0x186a0 is 100000 milliseconds, so the call waits up to 100 seconds before
                // timing out.
                service.Timeout = 0x186a0;
                return service.GetLicense(s, dataSign);
            }
            catch (Exception exception1)
            {
                ProjectData.SetProjectError(exception1);
                Exception exception = exception1;
                throw new Exception("执行Web服务出错：" + exception.Message, exception);
            }
        }

        /// <summary>
        /// Same URL building as GetWebServiceResponse, but it calls GetBarCode and keeps the
        /// proxy's default timeout.
        /// </summary>
        private string GetWebServiceResponseBarcode(string s, string sServer, string dataSign)
        {
            U8DRP_DogLicenseSrv.U8DRP_DogLicenseSrv service;
            string str2;
            try
            {
                service = new U8DRP_DogLicenseSrv.U8DRP_DogLicenseSrv();
                str2 = sServer;
                if (str2.EndsWith("\\"))
                {
                    str2 = str2.Substring(0, str2.Length - 1);
                }
                if (str2.EndsWith("/"))
                {
                    str2 = str2.Substring(0, str2.Length - 1);
                }
                service.Url = str2 + "/DRPWebService/U8DRP_DogLicenseSrv.asmx";
                return service.GetBarCode(s, dataSign);
            }
            catch (Exception exception1)
            {
                ProjectData.SetProjectError(exception1);
                Exception exception = exception1;
                throw new Exception("执行Web服务出错：" + exception.Message, exception);
            }
        }

        /// <summary>
        /// Encrypts an outgoing request with RSACrypto; the web server's DncryptCltQuest must use
        /// the matching Decrypt(s, false) call.
        /// </summary>
        private string EncryptQuest(string s)
        {
            var cry = new RSACrypto();
            return cry.Encrypt(s, false);
        }

        /// <summary>
        /// Returns the encrypted request unchanged as the data signature sent with it.
        /// </summary>
        private string SignQuest(string s)
        {
            return s;
        }

        /// <summary>
        /// Decrypts a web service reply with RSACrypto.Decrypt(s, false) and returns the plain
        /// text.
        /// </summary>
        private string DncryptSrvResponse(string s)
        {
            string str;
            if (!this.CheckSrvResponse(s))
            {
                str = "";
            }
            RSACrypto tool = new RSACrypto();
            str = tool.Decrypt(s, false);
            return str;
        }

        private bool CheckSrvResponse(string s)
        {
            return true;
        }

        /// <summary>
        /// Server side of the simple web exchange. It decrypts sContent, treats the first three
        /// characters as a tag and the rest as the code list for GetLicense, and returns the
        /// encrypted "tag + values". A request of three characters or fewer gets "".
        /// </summary>
        [DispId(0x60030008)]
        public string GetLicenseWeb(string sContent, string dataSign)
        {
            string lpString = sContent;
            string str = this.DncryptCltQuest(lpString, dataSign);
            if ((str == null) || (str.Length <= 3))
            {
                return "";
            }
            LicenseC c = this;
            string str4;
            string str2 = str.Substring(3);
            str4 = Conversions.ToString(c.GetLicense(ref str2));
            return this.EncryptResponse(str.Substring(0, 3) + str4);
        }

        /// <summary>
        /// Deletes U8DRP_LicenseSerConfig.xml so the next request can record new SD and RM
        /// addresses. Attributes are reset to Normal first because File.Delete throws on a
        /// read-only file. Errors go back to the caller.
        /// </summary>
        public string DeleLicenseServerConfig(string request, string request2)
        {
            try
            {
                string fileName = Environment.GetFolderPath(Environment.SpecialFolder.System) + @"\U8DRP_LicenseSerConfig.xml";
                if (File.Exists(fileName))
                {
                    File.SetAttributes(fileName, FileAttributes.Normal);
                    File.Delete(fileName);
                }
                return "";
            }
            catch (Exception exception1)
            {
                ProjectData.SetProjectError(exception1);
                Exception exception = exception1;
                throw;
            }
        }

        /// <summary>
        /// Server side of the address-bound exchange. It decrypts a "tag + 49-character block +
        /// codes" request, records the block's SD and RM parts as the owner if those slots are
        /// still empty, and answers only when CheckIsLicenseRequest finds a shared adapter address.
        /// The reply is the encrypted 52-character prefix followed by GetLicense's values, so the
        /// client can verify both tag and block.
        /// </summary>
        [DispId(0x60030049)]
        public string GetLicenseWeb1(string sContent, string dataSign, string licenseSerConfig)
        {
            string s = sContent;
            string[] licenseServerConfig;
            string str3;
            string str4;
            string[] strArray;
            string str = this.DncryptCltQuest(s, dataSign);
            if ((str == null) || (str.Length <= (LicenseSerDBNameLength + 3)))
            {
                return "";
            }
            // The block must contain a ';', or strArray[1] does not exist and the call throws.
            string str2 = str.Substring(3, LicenseSerDBNameLength).Trim().ToUpper();
            char[] separator = new char[] { ';' };
            strArray = str2.Split(separator);
            str4 = strArray[0];
            str3 = strArray[1];
            // Recording happens before the blank-block check, so a request with a blank block
            // still writes nothing new, because WriteLicenseSrvConfig only fills empty slots with
            // non-empty values.
            WriteLicenseSrvConfig(str4, str3);
            licenseServerConfig = GetLicenseServerConfig(licenseSerConfig);
            if (Operators.CompareString(str.Substring(3, LicenseSerDBNameLength).Trim(), "", false) == 0)
            {
                LogError("U8DRP_License.GetLicenseWeb1", "未传入M签名");
                return "";
            }
            if (!this.CheckIsLicenseRequest(licenseServerConfig, str))
            {
                LogError("U8DRP_License.GetLicenseWeb1", "一个加密盒只能由一套分销/零售使用！如果更换服务器，在有加密盒的服务器上删除‘" + Environment.GetFolderPath(Environment.SpecialFolder.System) + @"\U8DRP_LicenseSerConfig.xml’文件！");
                return "";
            }
            LicenseC c = this;
            string str6;
            string str5 = str.Substring(LicenseSerDBNameLength + 3);
            str6 = Conversions.ToString(c.GetLicense(ref str5));
            return this.EncryptResponse(str.Substring(0, LicenseSerDBNameLength + 3) + str6);
        }

        /// <summary>
        /// Keeps a first-writer-wins record of the owning SD and RM address strings in
        /// U8DRP_LicenseSerConfig.xml, one Server element with SD and RM attributes. An existing
        /// non-empty attribute is never replaced, so only DeleLicenseServerConfig lets a different
        /// server take over. The method always returns null.
        /// </summary>
        private string WriteLicenseSrvConfig(string sdconfig, string rmconfig)
        {
            XmlDataDocument xmlconfig;
            string str;
            bool docchanged = false;
            string config;
            string str3;
            string xmlstr = "";
            str3 = "";
            string filename = Environment.GetFolderPath(Environment.SpecialFolder.System) + @"\U8DRP_LicenseSerConfig.xml";
            xmlconfig = new XmlDataDocument();
            try
            {
                // If the file is missing or cannot be parsed, it is deleted and rewritten with
                // both given values; the checks below then find nothing empty to change.
                xmlconfig.Load(filename);
            }
            catch (Exception exception1)
            {
                ProjectData.SetProjectError(exception1);
                Exception exception = exception1;
                xmlstr = sdconfig;
                str3 = rmconfig;
                if (File.Exists(filename))
                {
                    File.SetAttributes(filename, FileAttributes.Normal);
                    File.Delete(filename);
                }
                str = string.Format("<?xml version=\"1.0\"?><Data><Server SD=\"{0}\" RM=\"{1}\" /></Data>",
                    xmlstr, str3);
                // OpenOrCreate on a file just deleted always creates it, so no stale bytes remain
                // beyond the new text.
                using (var fs = new FileStream(filename, FileMode.OpenOrCreate))
                using (var fw = new StreamWriter(fs))
                {
                    fw.Write(str);
                    fw.Close();
                    fs.Close();
                }
                xmlconfig.Load(filename);
                ProjectData.ClearProjectError();
            }
            config = UXml.GetNodeAttributeValue(xmlconfig.DocumentElement.ChildNodes[0], "SD");
            // A slot is filled only when it is empty and the new value is non-empty, and the file
            // is saved only if something changed.
            if ((Operators.CompareString(config, "", false) == 0) && (Operators.CompareString(sdconfig, "", false) != 0))
            {
                xmlstr = sdconfig;
                UXml.SetAttributeValue(xmlconfig, xmlconfig.DocumentElement.ChildNodes[0], "SD", xmlstr);
                docchanged = true;
            }
            config = UXml.GetNodeAttributeValue(xmlconfig.DocumentElement.ChildNodes[0], "RM");
            if ((Operators.CompareString(config, "", false) == 0) && (Operators.CompareString(rmconfig, "", false) != 0))
            {
                str3 = rmconfig;
                UXml.SetAttributeValue(xmlconfig, xmlconfig.DocumentElement.ChildNodes[0], "RM", str3);
                docchanged = true;
            }
            if (docchanged)
            {
                xmlconfig.Save(filename);
            }
            xmlconfig = null;
            return null;
        }

        /// <summary>
        /// Returns true when any 12-character adapter address in the stored SD or RM string equals,
        /// ignoring case, any address in the SD or RM part of the request's block. If both stored
        /// strings are empty, it returns false. For example, stored SD "AAAAAAAAAAAABBBBBBBBBBBB"
        /// and a request block "BBBBBBBBBBBB;" match on the second address.
        /// </summary>
        private bool CheckIsLicenseRequest(string[] LicenseSerConfig, string quest)
        {
            string[] strArray;
            string[] strArray2;
            string[] strArray3;
            string[] strArray4;
            if ((Operators.CompareString(LicenseSerConfig[0], "", false) == 0) &&
            (Operators.CompareString(LicenseSerConfig[1], "", false) == 0))
            {
                return false;
            }
            strArray = this.GetMac(LicenseSerConfig[0]);
            strArray2 = this.GetMac(LicenseSerConfig[1]);
            // The block is characters 3 to 51 of quest, trimmed and split on ';'; part 0 is the SD
            // addresses and part 1 the RM addresses, so the block must contain a ';'.
            strArray3 = this.GetMac(quest.Substring(3, LicenseSerDBNameLength).
            Trim().Split(';')[0]);
            strArray4 = this.GetMac(quest.Substring(3, LicenseSerDBNameLength).
            Trim().Split(';')[1]);
            foreach (string str in strArray)
            {
                foreach (string str2 in strArray3)
                {
                    if (Operators.CompareString(str.ToUpper(), str2.ToUpper(), false) == 0)
                    {
                        return true;
                    }
                }
                foreach (string str3 in strArray4)
                {
                    if (Operators.CompareString(str.ToUpper(), str3.ToUpper(), false) == 0)
                    {
                        return true;
                    }
                }
            }

            foreach (string str4 in strArray2)
            {
                foreach (string str5 in strArray3)
                {
                    if (Operators.CompareString(str4.ToUpper(), str5.ToUpper(), false) == 0)
                    {
                        return true;
                    }
                }
                foreach (string str6 in strArray4)
                {
                    if (Operators.CompareString(str4.ToUpper(), str6.ToUpper(), false) == 0)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Cuts a concatenated address string into 12-character pieces; 24 characters give two
        /// pieces and an empty string gives an empty array. A length that is not a multiple of 12
        /// returns null, not an array.
        /// </summary>
        private string[] GetMac(string macs)
        {
            string[] strArray = null;
            if ((macs.Length % 12) > 0)
            {
                return strArray;
            }
            // The length is an exact multiple of 12 here, so the rounding only converts the
            // quotient back to a whole number; the checked cast throws if more than 32767 pieces
            // are implied.
            short num2 = checked((short)Math.Round(macs.Length / 12.0));
            strArray = new string[num2];
            short index = 0;
            short num3 = checked((short)(num2 - 1));
            for (index = 0; index <= num3; index = checked((short)(index + 1)))
            {
                strArray[index] = macs.Substring(index * 12, 12);
            }
            return strArray;
        }

        /// <summary>
        /// Reads the stored SD and RM address strings from the config file into a two-element
        /// array. Any failure, including a missing file or attribute, gives two empty strings,
        /// which CheckIsLicenseRequest treats as an unclaimed licence.
        /// </summary>
        private string[] GetLicenseServerConfig(string config)
        {
            XmlDocument document;
            string[] strArray;
            string[] strArray2;
            document = new XmlDocument();
            strArray2 = new string[2];
            try
            {
                string str;
                str = Environment.GetFolderPath
            (Environment.SpecialFolder.System) + @"\U8DRP_LicenseSerConfig.xml";
                document.Load(str);
                strArray2[0] = document.DocumentElement.ChildNodes[0].Attributes["SD"].Value;
                strArray2[1] = document.DocumentElement.ChildNodes[0].Attributes["RM"].Value;
                strArray = strArray2;
            }
            catch (Exception exception1)
            {
                ProjectData.SetProjectError(exception1);
                Exception exception = exception1;
                strArray2[0] = "";
                strArray2[1] = "";
                strArray = strArray2;
                ProjectData.ClearProjectError();
            }
            return strArray;
        }

        /// <summary>
        /// Decrypts a client request with RSACrypto.Decrypt(s, false), the counterpart of
        /// EncryptQuest on the client side.
        /// </summary>
        private string DncryptCltQuest(string s, string dataSign)
        {
            string str;
            if (!this.CheckCltQuest(dataSign))
            {
                str = "";
            }
            RSACrypto tool = new RSACrypto();
            str = tool.Decrypt(s, false);
            return str;
        }

        private bool CheckCltQuest(string s)
        {
            return true;
        }

        /// <summary>
        /// Encrypts the reply for the client, which reads it with DncryptSrvResponse.
        /// </summary>
        private string EncryptResponse(string s)
        {
            var tool = new RSACrypto();
            return tool.Encrypt(s, false);
        }

        /// <summary>
        /// Web barcode entry point; it returns the local dongle barcode through GetBarCode and does
        /// not read sContent or dataSign.
        /// </summary>
        [DispId(0x60030048)]
        public string GetBarCodeWeb(string sContent, string dataSign)
        {
            string s = "BarCode";
            return Conversions.ToString(this.GetBarCode(ref s));
        }

        /// <summary>
        /// Clears the auth counts kept under both the RM and SD sign names by storing an empty
        /// address string, so the next GetLicenseRemote call registers whichever machine asks
        /// first. It returns null.
        /// </summary>
        [DispId(0x60030149)]
        public string ResetLicenseSer(string server, string ErrDesc)
        {
            ErrDesc = "";
            Dog.AllInOne_SetAuthCount(server, LicenseC.AllInOneProductSignName_RM,
                "", ref ErrDesc);
            Dog.AllInOne_SetAuthCount(server, LicenseC.AllInOneProductSignName_SD,
                "", ref ErrDesc);
            string str = null;
            return str;
        }

        /// <summary>
        /// Test hook chosen by intType: 1 returns Dog's full licence string, 2 stores strInfo as
        /// licence information, and 3 stores it as the serial number, both returning the Boolean
        /// result as text. Any other value returns "". Exceptions put their message into ErrDesc
        /// and are thrown again.
        /// </summary>
        [DispId(0x60030050)]
        public string TestDog(int intType, string strServer, string strInfo, ref string ErrDesc)
        {
            string str = "";
            try
            {
                switch (intType - 1)
                {
                    case 0:
                        str = Dog.AllInOne_getDogLicense(strServer);
                        break;

                    case 1:
                        str = Conversions.ToString(Dog.AllInOne_SetRightServerInfo(strServer, "Licence", strInfo, ref ErrDesc));
                        break;

                    case 2:
                        str = Conversions.ToString(Dog.AllInOne_SetRightServerInfo(strServer, "SN", strInfo, ref ErrDesc));
                        break;
                }
            }
            catch (Exception exception1)
            {
                ProjectData.SetProjectError(exception1);
                Exception exception = exception1;
                ErrDesc = exception.Message;
                throw exception;
            }
            return str;
        }

        /// <summary>
        /// Returns "first,second,CD" built from the auth-rights table: the CN entry is split by
        /// Dog.GetCNValuePair, and its second part is used only when the array has exactly two
        /// elements (upper bound 1). Missing entries leave empty fields, so an empty table gives
        /// ",,".
        /// </summary>
        [DispId(0x60030051)]
        public string GetLicenseUserInfo(string strServer)
        {
            Hashtable hashtable;
            string str = "";
            string str2 = "";
            string str3 = "";
            if (string.IsNullOrEmpty(strServer))
            {
                strServer = this.GetModelServer();
            }
            str2 = "";
            str = "";
            str3 = "";
            hashtable = Dog.GetAuthRightsTable(strServer, string.Empty);
            if (hashtable.ContainsKey("CD"))
            {
                str = Conversions.ToString(hashtable["CD"]);
            }
            if (hashtable.ContainsKey("CN"))
            {
                string[] strArray = Dog.GetCNValuePair(hashtable["CN"].ToString());
                if (Information.UBound(strArray, 1) == 1)
                {
                    str2 = strArray[0];
                    str3 = strArray[1];
                }
                else
                {
                    str2 = strArray[0];
                }
            }
            return (str2 + "," + str3 + "," + str);
        }

        /// <summary>
        /// Checks the expiry value under code "1E" in the local licence XML, but only when the
        /// monitor service is running and the file reports no error. Passing checkZeroValue true
        /// means a zero expiry counts as expired. Every failure path returns false, with ErrDesc
        /// set when the reason is known.
        /// </summary>
        [DispId(0x6003005B)]
        public bool CheckLicenseDate(string prevCheckedDate, ref string ErrDesc)
        {
            object obj2;
            ErrDesc = "";
            bool flag = false;
            string sServerOld = "";
            int num = this.GetServiceStatus("U8DRP_DogMonitor");
            if (num == 3)
            {
                ErrDesc = "加密狗监听服务未启动。";
            }
            else if (num != 0)
            {
                ErrDesc = "未找到加密狗监听服务。";
            }
            else
            {
                LicenseC c = this;
                string s = "1E";
                obj2 = ErrDesc;
                sServerOld = c.GetModelValue(s, ref obj2);
                ErrDesc = Conversions.ToString(obj2);
                if (Operators.CompareString(ErrDesc, "", false) == 0)
                {
                    flag = this.CheckLicenseDateValue(prevCheckedDate, sServerOld, true);
                }
            }
            return flag;
        }

        /// <summary>
        /// Remote form of CheckLicenseDate, reading "1E" from the server's auth-rights table. A
        /// missing or zero value becomes 9999 in CheckLicenseDateValue, so it passes.
        /// </summary>
        [DispId(0x60030053)]
        public bool CheckLicenseDateRemote(string strServer, string prevCheckedDate, ref string ErrDesc)
        {
            Hashtable hashtable;
            ErrDesc = "";
            string str = "";
            if (string.IsNullOrEmpty(strServer))
            {
                strServer = this.GetModelServer();
            }
            str = "";
            hashtable = Dog.GetAuthRightsTable(strServer, "0");
            if (hashtable.ContainsKey("1E"))
            {
                str = Conversions.ToString(hashtable["1E"]);
            }
            return this.CheckLicenseDateValue(prevCheckedDate, str, false);
        }

        /// <summary>
        /// Compares the licence expiry, read as a YYMM number, with the current YYMM and returns
        /// true while the expiry is not earlier. For example, month 7 of a year ending in 31 gives
        /// 3107, so an expiry of 3107 passes and 3106 fails. If prevCheckedDate parses as a date
        /// later than now, that later date is used instead.
        /// </summary>
        private bool CheckLicenseDateValue(string prevCheckedDate, string licenseDate, bool checkZeroValue = false)
        {
            int num;
            int num2;
            int num3;
            DateTime today;
            today = DateTime.Now;
            DateTime time;
            if (Information.IsDate(prevCheckedDate))
            {
                time = Conversions.ToDate(prevCheckedDate);
                if (DateTime.Compare(today, time) < 0)
                {
                    today = time;
                }
            }
            num2 = checked((int)NullToLong(licenseDate));
            // Zero means no expiry unless the caller asked for zero to be checked; 0x270f is 9999,
            // which is above any YYMM value.
            if (num2 == 0 && !checkZeroValue)
            {
                num2 = 0x270f;
            }
            num3 = today.Year;
            // The year's last two digits times 100 plus the month gives YYMM; Substring(2, 2)
            // assumes a four-digit year.
            num = checked((int)((NullToLong(num3.ToString().Substring(2, 2)) *
                100L) + today.Month));

            return num2 >= num;
        }

        /// <summary>
        /// Returns Dog's hardware code for the server, using the server from U8DRP_Model.xml when
        /// none is given and clearing ErrDesc before Dog can fill it.
        /// </summary>
        [DispId(0x60030054)]
        public string GetServerHardcode(string strServer, int intType, ref string ErrDesc)
        {
            if (string.IsNullOrEmpty(strServer))
            {
                strServer = this.GetModelServer();
            }
            ErrDesc = "";
            return Dog.AllInOne_GetHardeCode(strServer, intType, ref ErrDesc);
        }

        /// <summary>
        /// Stores activation information on the licence server under the "Licence" item, with the
        /// same server fallback and ErrDesc reset.
        /// </summary>
        [DispId(0x60030055)]
        public bool SetServerActivation(string strServer, string strActivatedInfo, ref string ErrDesc)
        {
            if (string.IsNullOrEmpty(strServer))
            {
                strServer = this.GetModelServer();
            }
            ErrDesc = "";
            return Dog.AllInOne_SetRightServerInfo(strServer, "Licence", strActivatedInfo, ref ErrDesc);
        }

        /// <summary>
        /// Stores a serial number on the licence server under the "SN" item, with the same server
        /// fallback and ErrDesc reset.
        /// </summary>
        [DispId(0x60030056)]
        public bool SetServerSerialNO(string strServer, string strSNInfo, ref string ErrDesc)
        {
            if (string.IsNullOrEmpty(strServer))
            {
                strServer = this.GetModelServer();
            }
            ErrDesc = "";
            return Dog.AllInOne_SetRightServerInfo(strServer, "SN", strSNInfo, ref ErrDesc);
        }

        /// <summary>
        /// Returns the raw auth-table value for each code in sModels, or an empty field when the
        /// code is absent, joined with commas. For example, a table with AuthType=2, asked for
        /// "AuthType,N4", gives "2,". No "125" rule or zero default is applied here.
        /// </summary>
        [DispId(0x60030057)]
        public string GetModelValueRemote(string sModels, string strServer, ref string ErrDesc)
        {
            string[] strArray;
            Hashtable hashtable;
            string str2;
            ErrDesc = "";
            if (string.IsNullOrEmpty(strServer))
            {
                strServer = this.GetModelServer();
            }
            str2 = "";
            hashtable = Dog.GetAuthRightsTable(strServer, string.Empty);
            strArray = sModels.Split(',');
            for (int index = 0; index < strArray.Length; index++)
            {
                if (hashtable.ContainsKey(strArray[index]))
                {
                    str2 = Conversions.ToString(str2 + hashtable[strArray[index]] + ",");
                }
                else
                {
                    str2 = (str2 + string.Empty + ",");
                }
            }
            if (Operators.CompareString(str2, "", false) != 0)
            {
                str2 = str2.Substring(0, str2.Length - 1);
            }
            return str2;
        }

        /// <summary>
        /// Returns the SN entry for type 0, the DN entry for type 1 and "SN,DN" for type -1, with
        /// missing parts left empty, so an empty table gives "," for -1. Any other type returns "".
        /// </summary>
        [DispId(0x60030058)]
        public string GetDogSerialNO(string strServer, int intType, ref string ErrDesc)
        {
            Hashtable hashtable;
            string str;
            if (string.IsNullOrEmpty(strServer))
            {
                strServer = this.GetModelServer();
            }
            str = "";
            hashtable = Dog.GetAuthRightsTable(strServer, "0");
            if (intType == 0)
            {
                if (hashtable.ContainsKey("SN"))
                {
                    str = Conversions.ToString(hashtable["SN"]);
                }
            }
            else
            {
                if (intType == 1)
                {
                    if (hashtable.ContainsKey("DN"))
                    {
                        str = Conversions.ToString(hashtable["DN"]);
                    }
                }
                else
                {
                    if (intType == -1)
                    {
                        if (hashtable.ContainsKey("SN"))
                        {
                            str = Conversions.ToString
                        (Operators.ConcatenateObject(hashtable["SN"], ","));
                        }
                        else
                        {
                            str = ",";
                        }
                        if (hashtable.ContainsKey("DN"))
                        {
                            str = Conversions.ToString
                        (Operators.ConcatenateObject(str, hashtable["DN"]));
                        }
                    }
                }
            }
            return str;
        }

        /// <summary>
        /// Remote lookup of the three licence-server fields AuthType, N4 and 1E, returned as three
        /// comma-separated values in that order.
        /// </summary>
        [DispId(0x60030059)]
        public string GetLicenseServerInfosRemote(string strServer, ref string ErrDesc)
        {
            string sModels = "AuthType,N4,1E";
            return this.GetModelValueRemote(sModels, strServer, ref ErrDesc);
        }

        /// <summary>
        /// Local-file version of the same three-field lookup through GetModelValue; ErrDesc is
        /// passed through an object variable because GetModelValue takes its error argument as
        /// object.
        /// </summary>
        [DispId(0x6003005A)]
        public string GetLicenseServerInfos(ref string ErrDesc)
        {
            string sModels = "AuthType,N4,1E";
            LicenseC c = this;
            string s = sModels;
            object obj2 = ErrDesc;
            string str2 = c.GetModelValue(s, ref obj2);
            ErrDesc = Conversions.ToString(obj2);
            return str2;
        }

        /// <summary>
        /// Passes strSource straight to Dog's all-in-one string encoder and returns its result and
        /// error text.
        /// </summary>
        [DispId(0x6003005C)]
        public string EncodeU8RString(string strSource, ref string ErrDesc)
        {
            return Dog.AllInOne_EncodeStr(strSource, ref ErrDesc);
        }

        /// <summary>
        /// Reads the no-exchange code from the licence server, falling back to the U8DRP_Model.xml
        /// server and clearing ErrDesc first.
        /// </summary>
        [DispId(0x6003005D)]
        public string GetServerNoExchangecode(string strServer, ref string ErrDesc)
        {
            ErrDesc = "";
            if (string.IsNullOrEmpty(strServer))
            {
                strServer = this.GetModelServer();
            }
            return Dog.AllInOne_GetNoExchangeCode(strServer, ref ErrDesc);
        }

        /// <summary>
        /// Writes szContent to the licence server with the "SetAntiTrans" action; Dog's result is
        /// converted to Boolean, which throws if it is not convertible.
        /// </summary>
        [DispId(0x6003005E)]
        public bool SetServerNoExchangecode(string strServer, string szContent, ref string ErrDesc)
        {
            ErrDesc = "";
            if (string.IsNullOrEmpty(strServer))
            {
                strServer = this.GetModelServer();
            }
            return Conversions.ToBoolean
        (Dog.AllInOne_SetNoExchangeCode(strServer, "SetAntiTrans", szContent, ref ErrDesc));
        }
    }
}
