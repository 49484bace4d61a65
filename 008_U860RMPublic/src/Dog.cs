/*
 * License checks: getDogLicense queries the native M86Right export with a year-month code, and
 * ReadMonitor2 asks LicenseC for a model's license, turning any exception into an error
 * description. getDogLicense first probes with the code "RC"; only when that returns 21 is the
 * caller's strPNO checked, otherwise "OO" is queried instead.
 */
using System;
using System.Runtime.InteropServices;
using UFIDA.U8.DRP.Lib.Business.U8DRP_License;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace U860RM_Public
{
    internal static class Dog
    {
        [DllImport("SGV_SD.dll", EntryPoint = "M80Right", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        private static extern int M80Right([MarshalAs(UnmanagedType.VBByRefStr)] ref string subID);

        [DllImport("M80SGV_SD.dll", EntryPoint = "M86Right", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        private static extern short M86Right([MarshalAs(UnmanagedType.VBByRefStr)] ref string PNo, short CurDate);

        public static short getDogLicense(string strPNO)
        {
            short getDogLicenseRet = 0;
            short byear;
            string tim = Conversions.ToString(DateAndTime.Now);
            // Encodes the current date as (year - 2000) * 100 + month, e.g. March 2024 gives 24 *
            // 100 + 3 = 2403; the checked cast throws OverflowException from year 2328 on, when
            // the value exceeds short.MaxValue.
            byear = checked((short)((DateAndTime.Year(Conversions.ToDate(tim)) - 2000) * 100 + DateAndTime.Month(Conversions.ToDate(tim))));
            string strCode = "RC";
            if (M86Right(ref strCode, byear) == 21)
            {
                getDogLicenseRet = M86Right(ref strPNO, byear);
            }
            else
            {
                strCode = "OO";
                getDogLicenseRet = M86Right(ref strCode, byear);
            }
            return getDogLicenseRet;
        }

        /// <summary>
        /// Returns the value of LicenseC.GetModelLicense for sModel, which may also fill ErrDesc;
        /// on an exception ErrDesc gets a prefixed description, the error is passed to RaiseError
        /// and ReadMonitor2Ret stays 0.
        /// </summary>
        public static short ReadMonitor2(string sModel, ref object ErrDesc)
        {
            ProjectData.ClearProjectError();
            LicenseC L;
            short ReadMonitor2Ret = default(short);
            try
            {
                L = new LicenseC();
                short ret = L.GetModelLicense(sModel, ref ErrDesc);
                ReadMonitor2Ret = ret;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                ErrDesc = string.Concat("获取许可发生错误：", Information.Err().Description);

                var myUnhandledError = "Monitor";
                var functionName = "ReadMonitor2";
                UDRP_Helpers.RaiseError(ref myUnhandledError, ref functionName);
                ProjectData.ClearProjectError();
            }
            return ReadMonitor2Ret;
        }
    }
}
