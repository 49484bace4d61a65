using System;
using System.IO;
using System.Xml;
using Xunit;

namespace UFIDA.Retail.Tools.Tests
{
    public class CreateWindowsUserTests
    {
        private static readonly string modelPath = IntPtr.Size == 4 ? @"C:\Windows\System32\U8DRP_Model.xml" : @"C:\Windows\SysWOW64\U8DRP_Model.xml";

        private static string ModelAfterRun(string model)
        {
            using (TestFolder folder = new TestFolder())
            {
                string file = folder.WriteWindowsFile(modelPath, "<Model Model=\"" + model + "\" />");
                Assert.Equal(0, TestFolder.RunProgram("UFIDA.Retail.CreateWindowsUser.exe", folder.Path));
                XmlDocument document = new XmlDocument();
                document.Load(file);
                return document.DocumentElement.GetAttribute("Model");
            }
        }

        // The installer step adds module J1 to the module list once; the account and SQL steps that follow
        // need ADSI's WinNT provider, which Mono lacks, so they end in the event log.
        [Fact]
        public void ModuleJ1IsAddedOnce()
        {
            Assert.Equal("A1,B2,J1", ModelAfterRun("A1,B2"));
            Assert.Equal("A1,J1,B2", ModelAfterRun("A1,J1,B2"));
        }
    }
}
