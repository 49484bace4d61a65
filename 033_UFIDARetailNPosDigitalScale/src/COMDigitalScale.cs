/*
 * Reads weights from a scale over a serial port and publishes them both to listeners and to a
 * blocking NetWeight getter. Open builds the SerialPort from configData when none exists and hooks
 * SPort_DataReceived. When enough bytes are buffered, that handler reads them all and passes them
 * to FormatDataVaule. FormatDataVaule splits the text into readings, cuts the weight field out of
 * each and rounds tiny values to zero. It then stores the result in netWeight, signals autoEvent
 * and raises DigitalScaleDataChangeEvent. NetWeight waits briefly on autoEvent, so each signal
 * releases one waiting read, and the static lastNum carries a pending reading between batches in
 * non-continuous mode.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using System.IO.Ports;
using System.Diagnostics;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.NPos.DigitalScale
{
    public class COMDigitalScale : IDigitalScale
    {
        private SerialPort _SPort;
        /// <summary>
        /// Signalled by FormatDataVaule each time a reading is stored. Being auto-reset, one signal
        /// releases exactly one wait in NetWeight, and a signal nobody has waited on stays set
        /// until the next read.
        /// </summary>
        private AutoResetEvent autoEvent = new AutoResetEvent(false);
        private DigitalScaleConfig config;
        private DigitalScaleData configData = new DigitalScaleData();
        private DigitalScaleDataChangeEventHandler dataChangeHandler;
        /// <summary>
        /// Lazily created instance returned by DigitalScale(); the public constructors build
        /// separate instances that do not touch it.
        /// </summary>
        private static COMDigitalScale digitalScale;
        private bool isOpen;
        private decimal netWeight = 0.000M;
        private DataSendMode sendMode;
        private object tag;
        /// <summary>
        /// Static, so shared by all instances: in non-continuous mode it holds the first steady
        /// batch value until a second batch confirms or replaces it, and zero means nothing is
        /// pending.
        /// </summary>
        private static decimal lastNum = 0;

        /// <summary>
        /// Handlers are added and removed under a lock on this instance. They are invoked on the
        /// thread that runs SPort_DataReceived, which for SerialPort is a worker thread rather than
        /// the caller's.
        /// </summary>
        public event DigitalScaleDataChangeEventHandler DigitalScaleDataChangeEvent
        {
            add
            {
                lock (this)
                {
                    dataChangeHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    dataChangeHandler -= value;
                }
            }
        }

        protected COMDigitalScale()
		{
        }

        /// <summary>
        /// Creates the shared instance on the first call and loads its settings from
        /// DigitalScaleConfig; later calls return the same object.
        /// </summary>
        public static COMDigitalScale DigitalScale()
        {
            if (digitalScale == null)
            {
                digitalScale = new COMDigitalScale();
                digitalScale.InitDigitalScale();
            }
            return digitalScale;
        }

        private void InitDigitalScale()
        {
            this.config = new DigitalScaleConfig();
            this.configData = this.config.DigitalScaleData;
        }

        /// <summary>
        /// Creates the port at once with only name and baud rate set, leaving other settings at
        /// SerialPort defaults, and wires the receive handler, so Open skips building a port from
        /// configData.
        /// </summary>
        public COMDigitalScale(string portName, int baudRate)
        {
            this._SPort = new SerialPort(portName, baudRate);
            this._SPort.DataReceived += new SerialDataReceivedEventHandler(this.SPort_DataReceived);
        }

        /// <summary>
        /// Leaves _SPort null, so the first Open builds the port from the supplied settings.
        /// </summary>
        public COMDigitalScale(DigitalScaleData data)
        {
            this.configData = data;
        }

        /// <summary>
        /// Does nothing and returns false unless the system parameter DigitalScaleEnabled is true.
        /// The port object is created only once; later calls reopen the existing object if needed.
        /// The returned value is also stored in isOpen.
        /// </summary>
        public bool Open()
        {
            if (Tools.GetBoolSysPara("DigitalScaleEnabled"))
            {
                if (this._SPort == null)
                {
                    Trace.WriteLine("_SPort NULL");
                    Trace.WriteLine("Port:" + this.configData.Port);
                    Trace.WriteLine("BaudRate:" + this.configData.BaudRate);
                    Trace.WriteLine("DataBits:" + this.configData.DataBits);
                    Trace.WriteLine("StopBits:" + this.configData.StopBits.ToString());
                    Trace.WriteLine("Parity:" + this.configData.Parity);
                    this._SPort = new SerialPort();
                    this._SPort.PortName = this.configData.Port;
                    this._SPort.BaudRate = this.configData.BaudRate;
                    this._SPort.DataBits = this.configData.DataBits;
                    this._SPort.StopBits = this.configData.StopBits;
                    this._SPort.Parity = this.configData.Parity;
                    this._SPort.DataReceived += new SerialDataReceivedEventHandler(this.SPort_DataReceived);
                }
                try
                {
                    if (!this._SPort.IsOpen)
                    {
                        this._SPort.Open();
                    }
                    Trace.WriteLine("_SPort isOpen " + this.isOpen.ToString());
                    return (this.isOpen = this._SPort.IsOpen);
                }
                catch (Exception ex)
                {
                    Trace.WriteLine(ex.Message);
                    Trace.WriteLine(ex.Source);
                    Trace.WriteLine(ex.StackTrace);
                    this._SPort.Close();
                    return (this.isOpen = false);
                }
            }
            return (this.isOpen = false);
        }

        /// <summary>
        /// Unhooks the receive handler before closing so no more data events reach this instance,
        /// then drops the port so the next Open rebuilds it from configData. A port that exists but
        /// is not open is left in place. Returns true whenever a port object existed, and false
        /// when there was none or closing threw.
        /// </summary>
        public bool Close()
        {
            bool flag;
            try
            {
                Trace.WriteLine("_SPort Close");
                if (this._SPort != null)
                {
                    if (this._SPort.IsOpen)
                    {
                        this._SPort.DataReceived -= new SerialDataReceivedEventHandler(this.SPort_DataReceived);
                        this._SPort.Close();
                        this._SPort = null;
                    }
                    flag = this.isOpen = true;
                }
                else
                {
                    flag = this.isOpen = false;
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.Source);
                Trace.WriteLine(ex.StackTrace);
                flag = this.isOpen = false;
            }
            return flag;
        }

        public bool IsOpen
        {
            get
            {
                return this.isOpen;
            }
        }

        /// <summary>
        /// Not supported over the serial link: reports success without sending anything to the
        /// scale.
        /// </summary>
        public bool Zero()
        {
            return true;
        }

        /// <summary>
        /// Not supported here: returns an empty string and sends no command.
        /// </summary>
        public string Tare()
        {
            return string.Empty;
        }

        public SerialPort SPort
        {
            get
            {
                return this._SPort;
            }
        }

        public DataSendMode SendMode
        {
            get
            {
                return this.sendMode;
            }
            set
            {
                this.sendMode = value;
            }
        }

        public object Tag
        {
            get
            {
                return this.tag;
            }
            set
            {
                this.tag = value;
            }
        }

        public DigitalScaleData ConfigData
        {
            get
            {
                return this.configData;
            }
            set
            {
                this.configData = value;
            }
        }

        public decimal NetWeight
        {
            // Waits up to 400 ms for a new reading. On timeout it stores and returns -0.001, so
            // callers can tell a timeout from a real zero. The loop body runs exactly once.
            get
            {
                bool flag = true;
                while (flag)
                {
                    if (this.autoEvent.WaitOne(400, false))
                    {
                        flag = false;
                    }
                    else
                    {
                        this.netWeight = -0.001M;
                        flag = false;
                    }
                }
                return this.netWeight;
            }
            // Overwrites the stored value without signalling autoEvent, so it does not release a
            // waiting reader.
            set
            {
                this.netWeight = value;
            }
        }

        /// <summary>
        /// Reads only when at least DataLength * 5 bytes are buffered, so a batch of several
        /// readings is processed together. With DataLength 10, nothing is read until 50 bytes
        /// arrive; smaller amounts wait in the buffer for the next event.
        /// </summary>
        private void SPort_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            try
            {
                if (this._SPort.BytesToRead > 0)
                {
                    int num = this._SPort.BytesToRead;
                    Trace.WriteLine("nValue:" + num.ToString());
                    if (num >= (this.configData.DataLength * 5))
                    {
                        byte[] buffer = new byte[num];
                        this._SPort.Read(buffer, 0, num);
                        this.FormatDataVaule(buffer);
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.Source);
                Trace.WriteLine(ex.StackTrace);
                this._SPort.Close();
            }
        }

        /// <summary>
        /// Turns one batch of raw bytes into weight readings, taking the mode from
        /// configData.DataSendMode on each call and copying it into sendMode. Returns an empty
        /// string in every case; its results are the effects on netWeight, autoEvent, lastNum and
        /// the event.
        /// </summary>
        private string FormatDataVaule(byte[] data)
        {
            try
            {
                if (this.configData.DataSequence == DataSequence.Reverse)
                {
                    // Reverses the whole byte array before decoding, so both the order of readings
                    // and the characters inside each one are flipped.
                    Array.Reverse(data);
                }
                string @string = Encoding.ASCII.GetString(data);
                // Splits on the single character whose code is DataSplite converted to Int32; e.g.
                // a value of 13 splits on carriage return.
                string[] strArray = @string.Split(new char[] { (char)Convert.ToInt32(this.configData.DataSplite) });
                decimal result = 0.000M;
                this.sendMode = this.configData.DataSendMode;
                // Continuous mode publishes every complete segment in order, so one batch can
                // raise the event several times, and the last segment's weight is what remains in
                // netWeight.
                if (this.sendMode == DataSendMode.Continuous)
                {
                    foreach (string str2 in strArray)
                    {
                        // Segments shorter than DataLength are skipped. A segment long enough for
                        // DataLength but shorter than DataReadStart + DataReadLength throws from
                        // Substring and ends the whole batch in the catch.
                        if (str2.Length >= this.configData.DataLength)
                        {
                            Trace.WriteLine("stringValue: " + str2);
                            if (decimal.TryParse(str2.Substring(this.configData.DataReadStart, this.configData.DataReadLength), out result))
                            {
                                Trace.WriteLine("Value: " + result.ToString());
                                if (result <= 0.000M)
                                {
                                    result = 0M;
                                }
                                // Readings of 0.002 or less, including negatives already cleared
                                // above, are reported as zero; 0.003 passes through unchanged.
                                if (result <= 0.002M)
                                {
                                    result = 0M;
                                }
                                this.netWeight = result;
                                this.autoEvent.Set();
                                if (this.dataChangeHandler != null)
                                {
                                    DigitalScaleEventArgs e = new DigitalScaleEventArgs();
                                    // Only the event value is scaled by ConvertToRate; netWeight
                                    // keeps the raw scale value. E.g. a raw 1.250 with a rate of
                                    // 1000 is stored as 1.250 and sent as 1250.
                                    result *= this.configData.ConvertToRate;
                                    e.Net = result.ToString();
                                    this.dataChangeHandler.Invoke(this, e);
                                }
                            }
                        }
                    }
                }
                else
                {
                    // Other modes collect every complete segment and publish only when the batch
                    // is steady. A segment whose parse fails still adds result, which then holds
                    // the previous segment's value, or 0 for the first.
                    List<decimal> list = new List<decimal>();
                    foreach (string str3 in strArray)
                    {
                        if (str3.Length >= this.configData.DataLength)
                        {
                            Trace.WriteLine("stringValue: " + str3);
                            if (decimal.TryParse(str3.Substring(this.configData.DataReadStart, this.configData.DataReadLength), out result))
                            {
                                Trace.WriteLine("Value: " + result.ToString());
                                if (result <= 0.000M)
                                {
                                    result = 0M;
                                }
                            }
                            list.Add(result);
                        }
                    }
                    // After sorting, list[0] is the minimum and the last item the maximum, so
                    // equal ends mean every reading in the batch is the same. An empty list makes
                    // the index throw; the catch then drops the batch and clears lastNum.
                    list.Sort();
                    // An all-zero batch is published at once, without the two-batch confirmation
                    // used below.
                    if ((list[list.Count - 1] == list[0]) && (list[0] == 0.000M))
                    {
                        if (list[0] <= 0.002M)
                        {
                            list[0] = 0M;
                        }
                        Trace.WriteLine("netValue: " + list[0].ToString());
                        this.netWeight = list[0];
                        this.autoEvent.Set();
                        if (this.dataChangeHandler != null)
                        {
                            DigitalScaleEventArgs args2 = new DigitalScaleEventArgs();
                            list[0] *= this.configData.ConvertToRate;
                            // Formats with DataAccuracy decimal places; with DataAccuracy 3, the
                            // zero is sent as "0.000".
                            args2.Net = list[0].ToString(string.Format("#0.{0}", new string('0', this.configData.DataAccuracy)));
                            this.dataChangeHandler.Invoke(this, args2);
                        }
                    }
                    else
                    {
                        // A non-zero batch counts only if all its readings match, so max minus min
                        // is zero. Batches that vary are dropped without touching lastNum.
                        decimal num4 = list[list.Count - 1] - list[0];
                        if (num4 == 0.000M)
                        {
                            // Two steady batches are needed. The first is parked in lastNum; the
                            // next is published only if it equals the parked value, and either way
                            // lastNum is cleared. E.g. batches of 1.250 then 1.250 publish 1.250,
                            // while 1.250 then 1.260 publish nothing and the following batch
                            // starts over.
                            decimal num5 = lastNum;
                            if (num5 == 0.000M)
                            {
                                lastNum = list[0];
                                // Sleeping here holds the receive thread, so further bytes build
                                // up in the port buffer meanwhile.
                                Thread.Sleep(300);
                            }
                            else
                            {
                                if ((list[0] - lastNum) == 0.000M)
                                {
                                    if (list[0] <= 0.002M)
                                    {
                                        list[0] = 0M;
                                    }
                                    this.netWeight = list[0];
                                    this.autoEvent.Set();
                                    if (this.dataChangeHandler != null)
                                    {
                                        DigitalScaleEventArgs args3 = new DigitalScaleEventArgs();
                                        list[0] *= this.configData.ConvertToRate;
                                        args3.Net = list[0].ToString();
                                        this.dataChangeHandler.Invoke(this, args3);
                                    }
                                }
                                lastNum = 0.000M;
                            }
                        }
                    }
                }
                return string.Empty;
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.Source);
                Trace.WriteLine(ex.StackTrace);
                lastNum = 0;
                return string.Empty;
            }
        }
    }
}
