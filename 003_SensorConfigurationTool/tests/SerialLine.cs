using System;
using System.Diagnostics;
using System.IO;
using System.IO.Ports;
using System.Threading;

namespace Banner.Comm.Tests
{
    /// <summary>
    /// A linked pair of pseudo-terminals made by socat: what is written to one end is read from
    /// the other, like the two ends of a serial cable.
    /// </summary>
    public sealed class SerialLine : IDisposable
    {
        private readonly Process _socat;
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "serial-line-" + Guid.NewGuid().ToString("N"));
        public string DeviceEnd => Path.Combine(_folder, "device");
        public string SensorEnd => Path.Combine(_folder, "sensor");

        public SerialLine()
        {
            Directory.CreateDirectory(_folder);
            _socat = Process.Start(new ProcessStartInfo("socat", $"pty,raw,echo=0,link={DeviceEnd} pty,raw,echo=0,link={SensorEnd}") { UseShellExecute = false });
            for (int i = 0; i < 100 && !(File.Exists(DeviceEnd) && File.Exists(SensorEnd)); i++)
                Thread.Sleep(50);
        }

        public SerialPort OpenSensorEnd()
        {
            var port = new SerialPort(SensorEnd, 19200, Parity.None, 8, StopBits.One);
            port.Open();
            return port;
        }

        public void Dispose()
        {
            if (!_socat.HasExited)
                _socat.Kill();
            _socat.WaitForExit();
            Directory.Delete(_folder, true);
        }
    }
}
