/*
 * Turns session data into text and back. Serialize writes the object with BinaryFormatter and
 * Base64-encodes the bytes, and Deserialize reverses both steps.
 */
using System;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;

namespace UFIDA.Retail.Business.Session
{
    /// <summary>
    /// 单据数据与会话文本（Base64 的二进制序列化）之间的转换
    /// </summary>
    public class VouchSerializable
    {
        /// <summary>
        /// Only Serialize updates this; Deserialize leaves it unchanged.
        /// </summary>
        private string lastData = "";

        /// <summary>最近一次序列化的文本</summary>
        public string Data
        {
            get { return lastData; }
        }

        public string Serialize(ISerializableData data)
        {
            using (MemoryStream stream = new MemoryStream())
            {
                new BinaryFormatter().Serialize(stream, data);
                lastData = Convert.ToBase64String(stream.ToArray());
            }
            return lastData;
        }

        public ISerializableData Deserialize(string data)
        {
            using (MemoryStream stream = new MemoryStream(Convert.FromBase64String(data)))
            {
                // Throws InvalidCastException when the stored object does not implement
                // ISerializableData, and FromBase64String throws FormatException for text that is
                // not Base64.
                return (ISerializableData)new BinaryFormatter().Deserialize(stream);
            }
        }
    }
}
