/*
 * Checks the digital scale factory against the shipped settings and a custom override. The first
 * test starts the script under stubs/SerialScale on a file named COM1 in the working folder, with
 * a weight of 1.25, and reads the net weight through the configured scale. The second writes
 * Custom settings that switch the scale off and expects Open to fail.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using UFIDA.Retail.NPos.DigitalScale;
using Xunit;

namespace UFIDA.Retail.Devices.Tests
{
    public class DigitalScaleTests
    {
        [Fact]
        public void TheSerialScaleInTheSettingsGivesTheWeightOnIt()
        {
            // The settings' port COM1 is the stand-in scale's line, made in the working folder.
            string port = Path.Combine(Environment.CurrentDirectory, "COM1");
            // The script gets the port path and the weight to send, and runs without the shell so
            // that Id is the script's own process.
            Process scale = Process.Start(new ProcessStartInfo("bash", string.Format("\"{0}\" \"{1}\" 1.25", Path.Combine(Installation.Root, "stubs", "SerialScale", "scale"), port)) { UseShellExecute = false });
            try
            {
                // Waits up to 50 × 100 ms, 5 seconds, for the script to create the port file
                // before opening it.
                for (int i = 0; i < 50 && !File.Exists(port); i++)
                {
                    Thread.Sleep(100);
                }
                IDigitalScale digitalScale = DigitalScaleFactory.GetInstanceByType();
                Assert.True(digitalScale.Open());
                // NetWeight stays negative until a reading has arrived, so -1 marks "nothing read
                // yet".
                decimal weight = -1;
                // Reads up to 25 times and stops at the first non-negative weight.
                for (int i = 0; i < 25 && weight < 0; i++)
                {
                    weight = digitalScale.NetWeight;
                }
                Assert.True(digitalScale.Close());
                // The script's 1.25 is read as 1.250.
                Assert.Equal(1.250m, weight);
            }
            finally
            {
                // The script is killed by process ID and then awaited, so it never outlives the
                // test.
                Process.Start("kill", scale.Id.ToString()).WaitForExit();
                scale.WaitForExit();
            }
        }

        [Fact]
        public void AScaleSwitchedOffInTheCustomSettingsDoesNotOpen()
        {
            string custom = Installation.WriteCustom("DigitalScaleSet.xml",
                "<configuration><DeviceConfig><DigitalScale><enabled>false</enabled></DigitalScale></DeviceConfig></configuration>");
            try
            {
                Assert.False(DigitalScaleFactory.GetInstanceByType().Open());
            }
            finally
            {
                File.Delete(custom);
            }
        }
    }
}
