using System;
using System.Security.Cryptography;
using System.Text;

namespace UFIDA.Retail.Common
{
    /// <summary>
    /// Reversible encryption of the passwords the program keeps: the database and proxy passwords
    /// in its config file (Base64), and (with a per-operator salt) the operator passwords: AES with a key
    /// and IV derived from the salt; the result is Base64 text.
    /// </summary>
    public static class Encryptor
    {
        private const string KeySeed = "Retail.Common.Encryptor";

        // The config file's passwords are Base64 of their UTF-8 text: the patch installer (009
        // FrontConfigurationReader) and SqlAccess.GetConnectionString read them so.
        public static string Encrypt(string text)
        {
            if (text == null) return null;
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(text));
        }

        public static string Decrypt(string text)
        {
            if (text == null) return null;
            return Encoding.UTF8.GetString(Convert.FromBase64String(text));
        }

        public static string Encrypt(string text, string salt)
        {
            if (string.IsNullOrEmpty(text))
            {
                return string.Empty;
            }
            using (Aes aes = CreateAes(salt))
            using (ICryptoTransform encryptor = aes.CreateEncryptor())
            {
                byte[] plain = Encoding.UTF8.GetBytes(text);
                return Convert.ToBase64String(encryptor.TransformFinalBlock(plain, 0, plain.Length));
            }
        }

        public static string Decrypt(string text, string salt)
        {
            if (string.IsNullOrEmpty(text))
            {
                return string.Empty;
            }
            using (Aes aes = CreateAes(salt))
            using (ICryptoTransform decryptor = aes.CreateDecryptor())
            {
                byte[] cipher = Convert.FromBase64String(text);
                return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(cipher, 0, cipher.Length));
            }
        }

        /// <summary>A new random salt (Base64 of 16 random bytes).</summary>
        public static string CreateKey()
        {
            byte[] salt = new byte[16];
            using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
            {
                rng.GetBytes(salt);
            }
            return Convert.ToBase64String(salt);
        }

        private static Aes CreateAes(string salt)
        {
            byte[] seed = Encoding.UTF8.GetBytes(KeySeed + (salt ?? string.Empty));
            Aes aes = Aes.Create();
            using (SHA256 sha = SHA256.Create())
            {
                aes.Key = sha.ComputeHash(seed);
            }
            using (MD5 md5 = MD5.Create())
            {
                aes.IV = md5.ComputeHash(seed);
            }
            return aes;
        }
    }
}
