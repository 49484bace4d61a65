/*
 * Two DES helper classes share one pair of internal routines. Those routines take a caller-given
 * key and IV and turn UTF-8 text into Base64 ciphertext and back, and each public class fixes its
 * own key pair. Card passwords take a separate one-way path that uses the system default encoding
 * and outputs uppercase hex, so its output differs in form from the Base64 strings.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace UFIDA.Retail.Utility
{
    /// <summary>
    /// DES 加解密（CBC，UTF-8 文本，Base64 密文）。门店与总部用同一密钥，
    /// 双方的报文、会员电话等字段互相可读。空文本原样返回；解密时不是密文的文本（本门店明文保存的会员电话）也原样返回。
    /// </summary>
    public class DESCryptoServiceHelper
    {
        /// <summary>
        /// DES takes exactly 8-byte keys and IVs, so these strings must stay at 8 ASCII characters.
        /// </summary>
        private static readonly byte[] key = Encoding.ASCII.GetBytes("Rt8#pQ2z");
        private static readonly byte[] iv = Encoding.ASCII.GetBytes("3kLm9@Wx");
        /// <summary>储值卡密码只加密后比较，不解密；与总部 ClsStoredCard 的 desKey 相同</summary>
        private static readonly byte[] cardKey = Encoding.ASCII.GetBytes("CHANGEME");

        public static string Encrypt(string text)
        {
            return Encrypt(text, key, iv);
        }

        public static string Decrypt(string text)
        {
            return Decrypt(text, key, iv);
        }

        /// <summary>
        /// 储值卡密码：与总部发卡时保存的写法相同（DES，密钥与向量同为 cardKey，系统默认编码，大写十六进制）。
        /// </summary>
        public static string EncryptCardPassword(string password)
        {
            // A null or empty password comes back unchanged, not encrypted.
            if (string.IsNullOrEmpty(password))
            {
                return password;
            }
            using (DESCryptoServiceProvider des = new DESCryptoServiceProvider())
            using (ICryptoTransform encryptor = des.CreateEncryptor(cardKey, cardKey))
            {
                // Encoding.Default is the machine's ANSI code page, so a non-ASCII password
                // encrypts to the same bytes only on machines that share that code page.
                byte[] data = Encoding.Default.GetBytes(password);
                StringBuilder hex = new StringBuilder();
                // Default PKCS7 padding fills to whole 8-byte blocks. A 6-character ASCII password
                // gives 8 bytes, or 16 hex digits; an 8-character one gives 16 bytes, or 32
                // digits.
                foreach (byte b in encryptor.TransformFinalBlock(data, 0, data.Length))
                {
                    hex.AppendFormat("{0:X2}", b);
                }
                return hex.ToString();
            }
        }

        internal static string Encrypt(string text, byte[] desKey, byte[] desIV)
        {
            if (string.IsNullOrEmpty(text))
            {
                return text;
            }
            using (DESCryptoServiceProvider des = new DESCryptoServiceProvider())
            using (ICryptoTransform encryptor = des.CreateEncryptor(desKey, desIV))
            {
                // Output length: n UTF-8 bytes pad up to the next multiple of 8, and Base64 then
                // writes 4 characters for every 3 bytes. For example, 5 bytes pad to 8 and encode
                // as 12 characters.
                byte[] data = Encoding.UTF8.GetBytes(text);
                return Convert.ToBase64String(encryptor.TransformFinalBlock(data, 0, data.Length));
            }
        }

        internal static string Decrypt(string text, byte[] desKey, byte[] desIV)
        {
            if (string.IsNullOrEmpty(text))
            {
                return text;
            }
            using (DESCryptoServiceProvider des = new DESCryptoServiceProvider())
            using (ICryptoTransform decryptor = des.CreateDecryptor(desKey, desIV))
            {
                try
                {
                    // Text that is not valid Base64 throws FormatException, and Base64 that does
                    // not decrypt to valid padding throws CryptographicException; in both cases
                    // the input comes back unchanged.
                    byte[] data = Convert.FromBase64String(text);
                    return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 0, data.Length));
                }
                catch (Exception ex) when (ex is FormatException || ex is CryptographicException)
                {
                    return text;
                }
            }
        }
    }

    /// <summary>
    /// 与会员储值系统（UE）交换报文用的 DES 加解密，密钥与门店/总部之间的不同
    /// </summary>
    public class DESUECryptoServiceHelper
    {
        /// <summary>
        /// This class reuses the shared routines with its own key pair, so the output format and
        /// the pass-through rules are the same, and only text encrypted under this pair decrypts to
        /// its plaintext.
        /// </summary>
        private static readonly byte[] key = Encoding.ASCII.GetBytes("Ue5$hN7c");
        private static readonly byte[] iv = Encoding.ASCII.GetBytes("8Gq!rT2d");

        public static string Encrypt(string text)
        {
            return DESCryptoServiceHelper.Encrypt(text, key, iv);
        }

        public static string Decrypt(string text)
        {
            return DESCryptoServiceHelper.Decrypt(text, key, iv);
        }
    }
}
