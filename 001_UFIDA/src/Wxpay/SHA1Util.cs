/*
 * Computes the SHA-1 digest of a string and returns it as lowercase hexadecimal, or null if
 * hashing throws.
 */
using System;
using System.Text;
using System.Security.Cryptography;

namespace Wxpay
{
    /// <summary>
    /// SHA1 工具类
    /// 详细：支持SHA1算法
    /// </summary>
    public class SHA1Util
    {
        public static string Sha1(string s)
        {
            char[] hexDigits = { '0', '1', '2', '3', '4', '5', '6', '7', '8', '9', 'a', 'b', 'c', 'd', 'e', 'f' };
            try
            {
                // On .NET Framework, Encoding.Default is the machine's ANSI code page, so
                // non-ASCII input can hash differently on different machines.
                byte[] btInput = Encoding.Default.GetBytes(s);
                //获得SHA1摘要算法的对象
                SHA1 mdInst = new SHA1CryptoServiceProvider();
                //计算指定字节数组的摘要
                byte[] md = mdInst.ComputeHash(btInput);
                //转换为十六进制字符串
                int j = md.Length;
                char[] str = new char[j * 2];
                int k = 0;
                for (int i = 0; i < j; i++)
                {
                    byte b = md[i];
                    // The high nibble comes first: byte 0xA7 becomes a then 7. A 20-byte digest
                    // yields 40 characters.
                    str[k++] = hexDigits[b >> 4 & 0xf];
                    str[k++] = hexDigits[b & 0xf];
                }
                return new string(str);
            }
            catch (Exception e)
            {
                Console.Error.WriteLine(e.StackTrace);
                return null;
            }
        }
    }
}
