/*
 * Reads the windir environment variable through the ANSI Win32 call into a 2000-character buffer
 * and returns the characters the call reports as copied.
 */
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;

namespace U860RM_Public
{
    internal static class GetWinPathM
    {
        [DllImport("kernel32", EntryPoint = "GetEnvironmentVariableA", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        public static extern int GetEnvironmentVariable([MarshalAs(UnmanagedType.VBByRefStr)] ref string lpName, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpBuffer, int nSize);

        public static string GetWinPath()
        {
            string getWinPathRet = default(string);
            int retval, buflen;
            string name = "windir";
            buflen = 2000;
            string buf = new string('\0', buflen);
            retval = GetEnvironmentVariable(ref name, ref buf, buflen);
            // retval is the length written, so Left cuts off the NUL padding; an unset variable
            // makes the call return 0 and the result empty.
            getWinPathRet = Strings.Left(buf, retval);
            return getWinPathRet;
        }
    }
}
