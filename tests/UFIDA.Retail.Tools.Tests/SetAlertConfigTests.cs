/*
 * Runs setAlertConfig.exe under Mono in a fresh folder that holds an optional alert configuration
 * at its Windows path and a shell script under the batch file's name, then reports whether the
 * script left its marker file. The script is expected to run only when a configuration exists and
 * lacks the schedule that the second test names.
 */
using System;
using System.IO;
using Xunit;

namespace UFIDA.Retail.Tools.Tests
{
    public class SetAlertConfigTests
    {
        /// <summary>
        /// An 8-byte pointer selects SysWOW64 and com64.bat, and a 4-byte one selects system32 and
        /// com32.bat.
        /// </summary>
        private static readonly string system = IntPtr.Size == 8 ? "SysWOW64" : "system32";
        private static readonly string script = IntPtr.Size == 8 ? "com64.bat" : "com32.bat";

        private static bool RunsTheScript(string alertConfig)
        {
            using (TestFolder folder = new TestFolder())
            {
                if (alertConfig != null)
                {
                    folder.WriteWindowsFile(@"C:\Windows\" + system + @"\LS\AlertConfig.xml", alertConfig);
                }
                string marker = folder.Combine("ran");
                folder.Write("#!/bin/sh\ntouch ran\n", script);
                TestFolder.Run("chmod", "+x " + script, folder.Path);

                Assert.Equal(0, TestFolder.RunProgram("setAlertConfig.exe", folder.Path));
                // The script is started and not waited for.
                for (int i = 0; i < 50 && !File.Exists(marker); i++)
                {
                    // Up to 50 waits of 100 ms give the script about five seconds to create the
                    // marker, so a false result always costs that full wait.
                    System.Threading.Thread.Sleep(100);
                }
                return File.Exists(marker);
            }
        }

        // The installer step: an alert configuration without the member-sync schedule gets the registration script run.
        [Fact]
        public void ScheduleMissingRunsTheRegistrationScript()
        {
            Assert.True(RunsTheScript("<AlertConfig><AlertSchedule name=\"日结提醒\" /></AlertConfig>"));
        }

        [Fact]
        public void ScheduleThereOrNoConfigRunsNothing()
        {
            Assert.False(RunsTheScript("<AlertConfig><AlertSchedule name=\"会员信息同步\" /></AlertConfig>"));
            Assert.False(RunsTheScript(null));
        }
    }
}
