/*
 * Hashes a string with MD5 after encoding it in the named charset. It returns the digest as 32
 * uppercase hex characters with no separators.
 */
using System;
using System.Text;
using System.Web;
using System.Security.Cryptography;

namespace tenpay
{
    public class MD5Util
    {
        public static string GetMD5(string encypStr, string charset)
        {
            string retStr;
            MD5CryptoServiceProvider m5 = new MD5CryptoServiceProvider();

            //创建md5对象
            byte[] inputBye;
            byte[] outputBye;

            //使用GB2312编码方式把字符串转化为字节数组．
            try
            {
                inputBye = Encoding.GetEncoding(charset).GetBytes(encypStr);
            }
            catch (Exception)
            {
                // An unknown or null charset name makes GetEncoding throw, and GB2312 is used
                // instead.
                inputBye = Encoding.GetEncoding("GB2312").GetBytes(encypStr);
            }
            outputBye = m5.ComputeHash(inputBye);
            retStr = BitConverter.ToString(outputBye);

            // BitConverter gives pairs such as 0A-1B, and removing the dashes leaves 0A1B.
            retStr = retStr.Replace("-", "").ToUpper();
            return retStr;
        }

    }

}
