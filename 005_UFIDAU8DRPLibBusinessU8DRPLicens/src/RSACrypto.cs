/*
 * Wraps RSA encryption, decryption, SHA1 hash signing and signature checking over strings, using
 * two XML keys set in the constructor. Each public method creates a new RSACryptoServiceProvider
 * in the machine key store and loads the public key (Encrypt, VerifyHash) or the private key
 * (Decrypt, SignHash). Binary results travel as text: ByteToString writes every byte as three
 * decimal digits, and StringToByte reverses that. VerifyHash decodes its data with StringToByte,
 * so it expects the data in that three-digit form.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace UFIDA.U8.DRP.Lib.Business.U8DRP_License
{
	internal class RSACrypto
	{
		#region//构造函数，初始化公钥和私钥
		/// <summary>
		/// Both keys are XML strings read by FromXmlString; neither changes after construction.
		/// </summary>
		string prikey, pubkey;

		public RSACrypto()
		{
			prikey = "<RSAKeyValue>PRIVATE_KEY_PLACEHOLDER</RSAKeyValue>";
			pubkey = "<RSAKeyValue><Modulus>svzmhWsnwfVPlbZAr4b+yduoF26dq7VTVm5n+2FpblxcRlRrwrOJ9HMUk3WkS8CsYW3rWrVU7/PUtkisjo/5ckI0eU92KuZZ8tex2vk7+crVVmKV5/JEtjF47aNn8CUCx4/iiy2qneguim/fQ/TGSX1zJlDnKbChML4EgI52iRk=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>";
		}
		#endregion

		#region //加密
		// 加密方法（使用了公钥）
		public string Encrypt(string DataToEncrypt, bool DoOAEPPadding)
		{
			var converter = new UTF8Encoding();
			byte[] encryptedData;
			byte[] DataByte = converter.GetBytes(DataToEncrypt ?? "");
			// This static flag affects every RSACryptoServiceProvider created afterwards in the
			// process, so it is set before each construction.
			RSACryptoServiceProvider.UseMachineKeyStore = true;
			var RSA = new RSACryptoServiceProvider();
			RSA.FromXmlString(pubkey);
			encryptedData = RSA.Encrypt(DataByte, DoOAEPPadding);
			return ByteToString(encryptedData);
		}
		#endregion

		#region //解密
		// 解密方法（使用了私钥）
		public string Decrypt(string DataToDecrypt, bool DoOAEPPadding)
		{
			UTF8Encoding converter;
			// A null or empty input becomes an empty byte array through StringToByte (see its
			// length arithmetic).
			byte[] decryptedData, DataByte = StringToByte(DataToDecrypt ?? "");
			RSACryptoServiceProvider.UseMachineKeyStore = true;
			var RSA = new RSACryptoServiceProvider();
			RSA.FromXmlString(prikey);
			decryptedData = RSA.Decrypt(DataByte, DoOAEPPadding);
			converter = new UTF8Encoding();
			return converter.GetString(decryptedData);
		}
		#endregion

		#region//数字签名，使用HASH方式私钥签名
		public string SignHash(string DataToSignHash)
		{
			var converter = new UTF8Encoding();
			var DataToSignHashBytes = converter.GetBytes(DataToSignHash ?? "");
			RSACryptoServiceProvider.UseMachineKeyStore = true;
			RSACryptoServiceProvider RSA;
			SHA1Managed hashProvider;
			byte[] DataHashedBytes, SignedHashBytes;
			RSA = new RSACryptoServiceProvider();
			RSA.FromXmlString(prikey);
			hashProvider = new SHA1Managed();
			DataHashedBytes = hashProvider.ComputeHash(DataToSignHashBytes);
			// The hash is signed with the SHA1 OID, so VerifyHash must also hash with SHA1 for the
			// check to match.
			SignedHashBytes = RSA.SignHash(DataHashedBytes, CryptoConfig.MapNameToOID("SHA1"));
			return ByteToString(SignedHashBytes);
		}
		#endregion

		#region//数字签名验证，使用HASH方式公钥验证
		public bool VerifyHash(string DataToVerifyHash, string signature)
		{
			string CheckSignatureValueString = signature ?? "";
			byte[] DataBytes, CheckSignature;
			SHA1Managed hashProvider;
			byte[] checkHash;
			RSACryptoServiceProvider asymmetricPublicKey;
			DataBytes = StringToByte(DataToVerifyHash ?? "");
			CheckSignature = StringToByte(CheckSignatureValueString);
			RSACryptoServiceProvider.UseMachineKeyStore = true;
			asymmetricPublicKey = new RSACryptoServiceProvider();
			asymmetricPublicKey.FromXmlString(pubkey);
			hashProvider = new SHA1Managed();
			checkHash = hashProvider.ComputeHash(DataBytes);
			// 最后这行需要有输入的数据、数据的HASH算法名称、比较的签名信息（都是Byte()类型）
			return (asymmetricPublicKey.VerifyHash(checkHash, CryptoConfig.MapNameToOID("SHA1"), CheckSignature));
		}
		#endregion

		#region //转换加解密需要的数据类型
		/// <summary>
		/// Pads each byte to three digits, so the bytes {7, 200} give "007200" and the text is
		/// always three times the array length.
		/// </summary>
		private string ByteToString(byte[] data)
		{
			string result = "";
			foreach (byte b in data)
			{
				result = result + b.ToString("000");
			}
			return result;
		}

		private byte[] StringToByte(string data)
		{
			byte[] result;
			// The element count is Length/3 rounded. Length 9 gives 2, an array of 3 and
			// substrings at 0, 3 and 6. Length 0 gives -1, an empty array and no loop. Length 10
			// rounds to 2, so the last digit is ignored. Length 11 rounds to 3 and Substring(9,3)
			// throws. The fraction is never .5, so the rounding mode does not matter.
			int i = Convert.ToInt32(Math.Round(data.Length / 3.00 - 1.00));
			result = new byte[i + 1];
			int loopTo = i;
			for (i = 0; i <= loopTo; i++)
			{
				// byte.Parse throws on non-digits or on values above 255.
				result[i] = byte.Parse(data.Substring(i * 3, 3));
			}
			return result;
		}
		#endregion

	}
}
