/*
 * Wraps native licence-query and encoding exports behind static helpers that return plain strings,
 * numbers or flags. Most helpers follow one path: they allocate a fixed-size padded buffer,
 * replace an empty server name with "localhost", and pass both by reference to a native call. They
 * then cut the filled buffer at its first NUL through GetString. Exceptions are caught and turned
 * into an empty or default result, and where the helper has an ErrDesc parameter it receives the
 * message. GetAuthRightsTable and GetAuthModelValue parse the text from AllInOne_getDogLicense,
 * and the date-based helpers pass a year-month code to M86Right.
 */
namespace UFIDA.U8.DRP.Lib.Business.U8DRP_License
{
	using Microsoft.VisualBasic;
	using Microsoft.VisualBasic.CompilerServices;
	using System;
	using System.Collections;
	using System.Runtime.InteropServices;
	using System.Text;

	[StandardModule]
	internal sealed class Dog
	{
		private Dog()
		{
		}

		/// <summary>
		/// Returns "" for null or empty input, when the native call returns 0, or when it throws;
		/// in the last two cases ErrDesc receives the text. A nonzero result means success here,
		/// the reverse of AllInOne_GetHardeCode.
		/// </summary>
		public static string AllInOne_EncodeStr(string strSource, ref string ErrDesc)
		{
			string str = "";
			if (!string.IsNullOrEmpty(strSource))
			{
				try
				{
					// The native side writes into this 4096-character buffer, so output longer
					// than that cannot come back.
					string szBuf = Strings.Space(0x1000);
					int dwResult = EncodeEx2(ref strSource, ref szBuf);
					string strMessage = GetString(szBuf);
					if (dwResult == 0)
					{
						ErrDesc = strMessage;
					}
					else
					{
						str = strMessage;
					}
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					Exception exception = ex;
					ErrDesc = exception.Message;
					ProjectData.ClearProjectError();
				}
			}
			return str;
		}

		/// <summary>
		/// The native return value is not checked, so the trimmed buffer text is returned whatever
		/// it reports; only an exception yields "".
		/// </summary>
		public static string AllInOne_GetAuthCount(string Server, string keys)
		{
			string str;
			try
			{
				string szBuf = Strings.Space(0x1000);
				if (string.IsNullOrEmpty(Server))
				{
					Server = "localhost";
				}
				GetAuthCount(ref Server, ref keys, ref szBuf);
				str = GetString(szBuf);
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				str = "";
				ProjectData.ClearProjectError();
			}
			return str;
		}

		public static string AllInOne_getDogLicense(string Server)
		{
			string str;
			try
			{
				// The rights list gets a larger 10240-character buffer than the other queries.
				string szBuf = Strings.Space(0x2800);
				if (string.IsNullOrEmpty(Server))
				{
					Server = "localhost";
				}
				GetAuthRights(ref Server, ref szBuf);
				str = GetString(szBuf);
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				str = "";
				ProjectData.ClearProjectError();
			}
			return str;
		}

		/// <summary>
		/// intType 0 selects GetHardwareCode and any other value selects GetLocalHardwareCode. A
		/// result of 0 sends the trimmed text to the return value, and any other result sends it to
		/// ErrDesc instead.
		/// </summary>
		public static string AllInOne_GetHardeCode(string Server, int intType, ref string ErrDesc)
		{
			string str = "";
			try
			{
				int result;
				string szBuf = Strings.Space(0x1000);
				if (string.IsNullOrEmpty(Server))
				{
					Server = "localhost";
				}
				if (intType == 0)
				{
					result = GetHardwareCode(ref Server, ref szBuf);
				}
				else
				{
					result = GetLocalHardwareCode(ref Server, ref szBuf);
				}
				string strMessage = GetString(szBuf);
				if (result != 0L)
				{
					ErrDesc = strMessage;
				}
				else
				{
					str = strMessage;
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Exception exception = ex;
				ErrDesc = exception.Message;
				ProjectData.ClearProjectError();
			}
			return str;
		}

		public static string AllInOne_GetNoExchangeCode(string Server, ref string ErrDesc)
		{
			string str = "";
			try
			{
				// A StringBuilder with capacity 51200 is marshalled as a writable buffer; its text
				// is returned whole, without the GetString trim, and the native return value is
				// not checked.
				StringBuilder szBuf = new StringBuilder(" ", 0xc800);
				if (string.IsNullOrEmpty(Server))
				{
					Server = "localhost";
				}
				string szKey = "GetAntiTrans";
				GetRightServerInfo(ref Server, ref szKey, szBuf);
				string strMessage = szBuf.ToString();
				str = strMessage;
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Exception exception = ex;
				ErrDesc = exception.Message;
				ProjectData.ClearProjectError();
			}
			return str;
		}

		/// <summary>
		/// The result starts as the text "False" and keeps it only if the native call throws;
		/// otherwise the buffer text is returned.
		/// </summary>
		public static string AllInOne_SetNoExchangeCode(string Server, string key, string value, ref string ErrDesc)
		{
			string str = Conversions.ToString(false);
			try
			{
				StringBuilder szBuf = new StringBuilder(" ", 0x400);
				if (string.IsNullOrEmpty(Server))
				{
					Server = "localhost";
				}
				SetRightServerInfoFC(ref Server, ref key, ref value, szBuf);
				string strMessage = szBuf.ToString();
				str = strMessage;
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Exception exception = ex;
				ErrDesc = exception.Message;
				ProjectData.ClearProjectError();
			}
			return str;
		}

		/// <summary>
		/// Always returns null and discards the native result. ErrDesc is passed straight through
		/// as the native error buffer, so its usable size is the length of the string the caller
		/// supplies. No exception is caught here.
		/// </summary>
		public static string AllInOne_SetAuthCount(string Server, string keys, string values, ref string ErrDesc)
		{
			SetAuthCount(ref Server, ref keys, ref values, ref ErrDesc);
			string str = null;
			return str;
		}

		public static bool AllInOne_SetRightServerInfo(string Server, string key, string value, ref string ErrDesc)
		{
			bool flag = false;
			try
			{
				string szBuf = Strings.Space(0x200);
				if (string.IsNullOrEmpty(Server))
				{
					Server = "localhost";
				}
				// Only a native result of 0 gives true; any other value leaves the flag false and
				// copies the 512-character buffer, NUL-trimmed, into ErrDesc.
				long result = SetRightServerInfo(ref Server, ref key, ref value, ref szBuf);
				if (result == 0L)
				{
					flag = true;
				}
				else
				{
					ErrDesc = GetString(szBuf);
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Exception exception = ex;
				ErrDesc = exception.Message;
				ProjectData.ClearProjectError();
			}
			return flag;
		}

		/// <summary>
		/// Queries product "RC" first. If that returns 0x58 the caller's product number is queried;
		/// otherwise "OO" is queried, and that result is returned. All calls share the same 128-NUL
		/// signature buffer.
		/// </summary>
		public static short getDogLicense(string strPNO)
		{
			short curDate;
			string str = new string('\0', 0x80);
			string now = Conversions.ToString(DateAndTime.Now);
			// The code is (year − 2000) × 100 + month, so year 12 past 2000 in month 5 gives 1205.
			// The checked cast throws OverflowException once the value passes 32767.
			curDate = checked((short) ((((DateAndTime.Year(Conversions.ToDate(now)) - 0x7d0) * 100) + DateAndTime.Month(Conversions.ToDate(now)))));
			string productNo = "RC";
			if (M86Right(ref productNo, curDate, ref str) == 0x58)
			{
				return M86Right(ref strPNO, curDate, ref str);
			}
			productNo = "OO";
			return M86Right(ref productNo, curDate, ref str);
		}

		/// <summary>
		/// Builds a fresh table on every call, so each lookup goes to the native side again; a
		/// missing key gives "".
		/// </summary>
		public static string GetAuthModelValue(string strModel, string strServer)
		{
			Hashtable hashtable = GetAuthRightsTable(strServer, "0");
			string empty = string.Empty;
			if (hashtable.ContainsKey(strModel))
			{
				empty = Conversions.ToString(hashtable[strModel]);
			}
			return empty;
		}

		/// <summary>
		/// Needs at least two comma-separated items, so a single-item reply gives an empty table.
		/// Each item's key is the text before its first colon and its value the text after it, with
		/// later colon parts dropped. An empty value becomes strEmptyValue, and an item without a
		/// colon maps key "" to "0". The first occurrence of a key wins. For example, "A:1,B:,C"
		/// gives A=1, B=strEmptyValue and ""=0.
		/// </summary>
		public static Hashtable GetAuthRightsTable(string strServer, string strEmptyValue = "0")
		{
			Hashtable hashtable;
			string[] strArray = AllInOne_getDogLicense(strServer).Split(new char[] { ',' });
			if (((strArray != null) ? strArray.Length : 0) > 1)
			{
				int lastIndex = ((strArray != null) ? strArray.Length : 0) - 1;
				hashtable = new Hashtable();
				int index = 0;
				while ((long) index <= ((long) lastIndex))
				{
					string[] parts;
					string key;
					string value;
					string item = strArray[index];
					if (Strings.InStr(item.ToString(), ":", Microsoft.VisualBasic.CompareMethod.Binary) > 0)
					{
						parts = item.Split(new char[] { ':' });
						key = parts[0].Trim();
						value = parts[1].Trim();
						if (string.IsNullOrEmpty(value))
						{
							value = strEmptyValue;
						}
					}
					else
					{
						key = "";
						value = "0";
					}
					if (!hashtable.ContainsKey(key))
					{
						hashtable.Add(key, value);
					}
					index++;
				}
			}
			else
			{
				hashtable = new Hashtable();
			}
			return hashtable;
		}

		public static string GetBarcodeS(string strPNO)
		{
			// The 8-character buffer is returned as filled, without the NUL trim, and GetBarcode's
			// return value is not checked.
			string szBuf = Strings.Space(8);
			GetBarcode(ref szBuf);
			return szBuf;
		}

		public static string[] GetCNValuePair(string sCN)
		{
			string[] strArray = null;
			string[] strArray2 = new string[] { "==" };
			// InStr with an empty search string returns the start position for non-empty input and
			// 0 for null or empty input. As a result, any non-empty string is split on "==" and
			// null or empty input returns null.
			if (Strings.InStr(1, sCN, "", Microsoft.VisualBasic.CompareMethod.Binary) > 0)
			{
				strArray = sCN.Split(strArray2, StringSplitOptions.None);
			}
			return strArray;
		}

		/// <summary>
		/// Scans for the first NUL and keeps the text before it, so "AB\0  " gives "AB". With no
		/// NUL, the whole string comes back including any padding spaces. An empty string skips the
		/// loop, and null is returned unchanged.
		/// </summary>
		public static string GetString(string str)
		{
			string result = str;
			int lastIndex = checked(Strings.Len(str) - 1);
			for (int index = 0; index <= lastIndex; index++)
			{
				if (str[index] == '\0')
				{
					result = Strings.Left(str, index);
					break;
				}
			}
			return result;
		}

		/// <summary>
		/// When "RC" returns 890, "barcode" in any letter case returns the barcode and any other
		/// product number returns its M86Right result as decimal text. Otherwise "barcode" gives ""
		/// and any other value gives the "OO" result. A null strPNO throws at ToLower.
		/// </summary>
		public static string getDogLicense1(string strPNO)
		{
			short curDate;
			string szBuf = "";
			string now = Conversions.ToString(DateAndTime.Now);
			curDate = checked((short) ((((DateAndTime.Year(Conversions.ToDate(now)) - 0x7d0) * 100) + DateAndTime.Month(Conversions.ToDate(now)))));
			string productNo = "RC";
			// Here the signature buffer is an empty string rather than a padded one.
			if (M86Right(ref productNo, curDate, ref szBuf) == 890)
			{
				if (Operators.CompareString(strPNO.ToLower(), "barcode", false) == 0)
				{
					return GetBarcodeS(strPNO);
				}
				return Conversions.ToString((int) M86Right(ref strPNO, curDate, ref szBuf));
			}
			if (Operators.CompareString(strPNO.ToLower(), "barcode", false) == 0)
			{
				return "";
			}
			productNo = "OO";
			return Conversions.ToString((int) M86Right(ref productNo, curDate, ref szBuf));
		}

		/// <summary>
		/// Returns the M86Right result for strPNO as decimal text, using the same year-month code
		/// as getDogLicense.
		/// </summary>
		public static string GetModel(string strPNO)
		{
			short curDate;
			string szBuf = "";
			string now = Conversions.ToString(DateAndTime.Now);
			curDate = checked((short) ((((DateAndTime.Year(Conversions.ToDate(now)) - 0x7d0) * 100) + DateAndTime.Month(Conversions.ToDate(now)))));
			return Conversions.ToString((int) M86Right(ref strPNO, curDate, ref szBuf));
		}

		public static string getDogLicense2(string strPNO)
		{
			string str;
			try
			{
				// The 2048-character buffer is returned untrimmed, and the string GetRights
				// returns is not used.
				string szBuf = Strings.Space(0x800);
				GetRights(ref szBuf, 0x800);
				str = szBuf;
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				str = "";
				ProjectData.ClearProjectError();
			}
			return str;
		}


        /// <summary>
        /// VBByRefStr marshals each string as a writable ANSI buffer and copies its contents back
        /// into the managed string after the call. The length the caller gives the string therefore
        /// bounds what the native side may write.
        /// </summary>
        [DllImport("U8AllClient.dll", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
		private static extern int EncodeEx2([MarshalAs(UnmanagedType.VBByRefStr)] ref string strSource, [MarshalAs(UnmanagedType.VBByRefStr)] ref string szBuf);
        [DllImport("U8AllClient.dll", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
		private static extern long GetAuthCount([MarshalAs(UnmanagedType.VBByRefStr)] ref string strServer, [MarshalAs(UnmanagedType.VBByRefStr)] ref string szKey, [MarshalAs(UnmanagedType.VBByRefStr)] ref string szBuf);
        [DllImport("U8AllClient.dll", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
		private static extern long GetAuthRights([MarshalAs(UnmanagedType.VBByRefStr)] ref string strServer, [MarshalAs(UnmanagedType.VBByRefStr)] ref string szBuf);
        [DllImport("M80SGV_SD.dll", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
		private static extern short GetBarcode([MarshalAs(UnmanagedType.VBByRefStr)] ref string PNo);
        [DllImport("U8AllClient.dll", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
		private static extern int GetHardwareCode([MarshalAs(UnmanagedType.VBByRefStr)] ref string strServer, [MarshalAs(UnmanagedType.VBByRefStr)] ref string szBuf);
        [DllImport("U8AllClient.dll", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
		private static extern int GetLocalHardwareCode([MarshalAs(UnmanagedType.VBByRefStr)] ref string strServer, [MarshalAs(UnmanagedType.VBByRefStr)] ref string szBuf);
        [DllImport("M80SGV_SD.dll", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
		private static extern string GetRights([MarshalAs(UnmanagedType.VBByRefStr)] ref string csize, int length);
        [DllImport("U8AllClient.dll", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
		private static extern long GetRightServerInfo([MarshalAs(UnmanagedType.VBByRefStr)] ref string strServer, [MarshalAs(UnmanagedType.VBByRefStr)] ref string szKey, StringBuilder szBuf);
        [DllImport("U8AllClient.dll", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
		private static extern long SetAuthCount([MarshalAs(UnmanagedType.VBByRefStr)] ref string strServer, [MarshalAs(UnmanagedType.VBByRefStr)] ref string szKey, [MarshalAs(UnmanagedType.VBByRefStr)] ref string szBuf, [MarshalAs(UnmanagedType.VBByRefStr)] ref string szError);
        [DllImport("U8AllClient.dll", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
		private static extern int SetRightServerInfo([MarshalAs(UnmanagedType.VBByRefStr)] ref string strServer, [MarshalAs(UnmanagedType.VBByRefStr)] ref string szKey, [MarshalAs(UnmanagedType.VBByRefStr)] ref string szBuf, [MarshalAs(UnmanagedType.VBByRefStr)] ref string szError);
        [DllImport("U8AllClient.dll", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
		private static extern long SetRightServerInfoFC([MarshalAs(UnmanagedType.VBByRefStr)] ref string strServer, [MarshalAs(UnmanagedType.VBByRefStr)] ref string szKey, [MarshalAs(UnmanagedType.VBByRefStr)] ref string szContent, StringBuilder szBuf);
        [DllImport("SGV_SD.dll", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
		private static extern int M80Right([MarshalAs(UnmanagedType.VBByRefStr)] ref string subID);
        [DllImport("M80SGV_SD.dll", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
		private static extern short M86Right([MarshalAs(UnmanagedType.VBByRefStr)] ref string PNo, short CurDate, [MarshalAs(UnmanagedType.VBByRefStr)] ref string signdata);
	}
}
