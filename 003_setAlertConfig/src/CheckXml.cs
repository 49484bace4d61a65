/*
 * Runs a batch file when AlertConfig.xml exists in a bitness-dependent folder but lacks a
 * particular AlertSchedule entry. One static method picks the folder, loads the XML and starts the
 * process.
 */
using System;
using System.IO;
using System.Xml;
using System.Diagnostics; 

namespace setAlertConfig
{
    public class CheckXml
    {


        /// <summary>
        /// 创建XML
        /// </summary>
        public static void creatXMl()
        {
            string path = @"C:\Windows\system32\LS";
            string bat = "com32.bat";
            // IntPtr.Size is 8 only in a 64-bit process, which switches to SysWOW64 and the 64-bit
            // batch.
            if(IntPtr.Size == 8) // 64 bit machine 
            {
                path = @"C:\Windows\SysWOW64\LS";
                bat = "com64.bat";
            }
            string xmlPath = path + @"\AlertConfig.xml";
            try
            {
                // When the file is missing, nothing happens and no XML is written.
                if (File.Exists(xmlPath)) //判断文件是否存在
                {
                    XmlDocument doc = new XmlDocument();
                    doc.Load(xmlPath);
                    System.Xml.XmlNode root = doc.SelectSingleNode("AlertConfig/AlertSchedule[@name='会员信息同步']");
                    if (root == null) //如果没有节点
                    {
                        Process p = new Process();
                        // Only the bare batch name is used; no directory is taken from path.
                        p.StartInfo.FileName = bat;
                        p.Start();
                        p.Close();
                    }
                }
            }
            catch (Exception)
            {
            }
        }

    }

}
