using System.IO.Ports;

namespace SensorConfigurationTool
{
    /// <summary>
    /// The serial settings a sensor was found at, and the name of that sensor.
    /// </summary>
    public class CommItem
    {
        public CommItem(string commPort, int baudRate, Parity parity, bool singleWire, string deviceName)
        {
            CommPort = commPort;
            BaudRate = baudRate;
            Parity = parity;
            SingleWire = singleWire;
            DeviceName = deviceName;
        }

        public string CommPort { get; set; }
        public int BaudRate { get; set; }
        public Parity Parity { get; set; }
        public bool SingleWire { get; set; }
        public string DeviceName { get; set; }
    }
}
