// Stand-in for the customer line display driver (the pole display on a serial port). There is no
// display here: it keeps the lines it shows, one "name: value" line for each item it is given, so
// it can be seen what the customer would read.
// Built into UFIDA.Retail.NPos.DeviceManager; DeviceConfig.xml names it as a lineDisplay.
using System.Collections;
using System.Collections.Generic;

namespace UFIDA.Retail.NPos.Devices.Hardware
{
    public class LineDisplay : UFIDA.Retail.NPos.ILineDisplayControlExt
    {
        private readonly List<string> lines = new List<string>();

        public void DisplayFormatedText(Hashtable data, int state)
        {
            lines.Clear();
            if (data == null)
            {
                return;
            }
            List<string> names = new List<string>();
            foreach (object name in data.Keys)
            {
                names.Add(name.ToString());
            }
            names.Sort();
            foreach (string name in names)
            {
                lines.Add(name + ": " + data[name]);
            }
        }

        /// <summary>The lines on the display now.</summary>
        public string[] Lines
        {
            get { return lines.ToArray(); }
        }
    }
}
