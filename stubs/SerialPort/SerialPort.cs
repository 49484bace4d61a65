// Stand-in for the DataReceived event of System.IO.Ports.SerialPort: Mono declares the event but
// never raises it, so a program that reads its port in that event (the serial scale,
// COMDigitalScale) would never read anything. Built into UFIDA.Retail.NPos.DigitalScale, where this
// class takes SerialPort's name (a type in source wins over the framework's, warning CS0436). It is
// Mono's SerialPort itself, and raises DataReceived from a thread that watches the open port for
// new bytes, as the framework does on Windows. On Linux it also lets the port be a pseudo-terminal
// (libptyserial.so, from ptyserial.c beside this file), which is how the stand-in serial scale
// (stubs/SerialScale) is connected.
extern alias sys;

using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;

namespace System.IO.Ports
{
    public class SerialPort : sys::System.IO.Ports.SerialPort
    {
        private Thread watcher;

        [DllImport("__Internal")]
        private static extern void mono_dllmap_insert(IntPtr assembly, string dll, string func, string tdll, string tfunc);

        static SerialPort()
        {
            string shim = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "libptyserial.so");
            if (Type.GetType("Mono.Runtime") != null && File.Exists(shim))
            {
                mono_dllmap_insert(IntPtr.Zero, "MonoPosixHelper", "set_signal", shim, "set_signal");
            }
        }

        public SerialPort()
        {
        }

        public SerialPort(string portName, int baudRate)
            : base(portName, baudRate)
        {
        }

        public new event SerialDataReceivedEventHandler DataReceived;

        public new void Open()
        {
            base.Open();
            watcher = new Thread(WatchPort);
            watcher.IsBackground = true;
            watcher.Start();
        }

        public new void Close()
        {
            watcher = null;
            base.Close();
        }

        /// <summary>Raises DataReceived each time more bytes are waiting than after the last event.</summary>
        private void WatchPort()
        {
            SerialDataReceivedEventArgs chars = (SerialDataReceivedEventArgs)Activator.CreateInstance(typeof(SerialDataReceivedEventArgs),
                BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, new object[] { SerialData.Chars }, null);
            int waiting = 0;
            try
            {
                while (watcher == Thread.CurrentThread && IsOpen)
                {
                    int count = BytesToRead;
                    if (count > waiting)
                    {
                        SerialDataReceivedEventHandler handler = DataReceived;
                        if (handler != null)
                        {
                            handler(this, chars);
                        }
                        count = IsOpen ? BytesToRead : 0;
                    }
                    waiting = count;
                    Thread.Sleep(50);
                }
            }
            catch (IOException)
            {
            }
            catch (InvalidOperationException)
            {
            }
        }
    }
}
