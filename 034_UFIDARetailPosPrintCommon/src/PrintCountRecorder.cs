/*
 * Counts how many times each document has been printed, keyed by the PrimaryKey parameter, in an
 * XML file of Note elements under a Notes root. GetPrintCount loads or creates the document and
 * finds or adds the note. It then raises and saves the count, unless the call is for a stub (a
 * non-empty StubName) and the document has already been printed. Finally it returns the count.
 */
using System;
using System.Collections;
using System.IO;
using System.Xml;

namespace UFIDA.Retail.PosPrint.Common
{
    /// <summary>
    /// 记录每张单据的打印次数（NotePrintCount.xml），小票上以 @PrintCount 打印；同一次打印的各联不重复计数
    /// </summary>
    public class PrintCountRecorder
    {
        public static int GetPrintCount(string connectionString, Hashtable parameters)
        {
            string primaryKey = parameters == null ? null : Convert.ToString(parameters["PrimaryKey"]);
            if (string.IsNullOrEmpty(primaryKey))
            {
                // Without a key nothing is recorded: the result is 1 and the file is not touched.
                return 1;
            }
            bool isStub = !string.IsNullOrEmpty(Convert.ToString(parameters["StubName"]));
            string filePath = PosPrintConfig.Instance.NotePrintCountFilePath;
            XmlDocument document = new XmlDocument();
            // Null stops the document from fetching external DTDs or entities while it loads.
            document.XmlResolver = null;
            if (File.Exists(filePath))
            {
                document.Load(filePath);
            }
            else
            {
                document.AppendChild(document.CreateElement("Notes"));
            }
            XmlElement note = null;
            foreach (XmlElement element in document.DocumentElement.ChildNodes)
            {
                if (element.GetAttribute("Key") == primaryKey)
                {
                    note = element;
                    break;
                }
            }
            if (note == null)
            {
                // A new key starts at 0, so the increment below makes its first print 1.
                note = document.CreateElement("Note");
                note.SetAttribute("Key", primaryKey);
                note.SetAttribute("Count", "0");
                document.DocumentElement.AppendChild(note);
            }
            int count = Convert.ToInt32(note.GetAttribute("Count"));
            // Example for key K. The first original print goes from 0 to 1 and is saved. A stub
            // print then returns 1 without saving. The next original print returns 2. A stub
            // printed before anything else still counts, because the count is 0.
            if (!isStub || count == 0)
            {
                count++;
                note.SetAttribute("Count", count.ToString());
                document.Save(filePath);
            }
            return count;
        }
    }
}
