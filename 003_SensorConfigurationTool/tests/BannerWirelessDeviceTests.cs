using SensorStandIn;
using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

namespace Banner.Comm.Tests
{
    public sealed class StandInFixture : IDisposable
    {
        public readonly SerialLine Line = new SerialLine();
        public readonly Sensor Sensor = new Sensor();
        private readonly SerialPort _port;
        private readonly CancellationTokenSource _stop = new CancellationTokenSource();
        private readonly Task _serving;

        public StandInFixture()
        {
            _port = Line.OpenSensorEnd();
            _serving = Task.Factory.StartNew(() => Sensor.Serve(_port, _stop.Token), TaskCreationOptions.LongRunning);
        }

        public void Dispose()
        {
            _stop.Cancel();
            _serving.Wait();
            _port.Close();
            Line.Dispose();
        }
    }

    public class BannerWirelessDeviceTests : IClassFixture<StandInFixture>
    {
        private readonly StandInFixture _fixture;
        private readonly Sensor _sensor;
        private readonly List<int> _partNumbersSeen = new List<int>();
        private readonly BannerWirelessDevice _device;

        public BannerWirelessDeviceTests(StandInFixture fixture)
        {
            _fixture = fixture;
            _sensor = fixture.Sensor;
            _sensor.SingleWire = false;
            _sensor.SlaveId = 1;
            _device = new BannerWirelessDevice(40, _partNumbersSeen.Add) { CommPort = fixture.Line.DeviceEnd, TimeOut = 500, Retries = 2 };
        }

        private static byte[] Image(int size, int versionAddress, string version)
        {
            byte[] image = Enumerable.Range(0, size).Select(i => (byte)(i * 13 + 7)).ToArray();
            byte[] text = Encoding.ASCII.GetBytes(version + "\0");
            text.CopyTo(image, versionAddress);
            return image;
        }

        [Fact]
        public void RegistersWrittenAreReadBack()
        {
            Assert.True(_device.Modbus_WriteRegisters(1, 1001, new List<ushort> { 10, 2000, 65535 }));

            Assert.Equal(new ushort[] { 10, 2000, 65535 }, _device.Modbus_ReadRegisters(1, 1001, 3));
            Assert.Equal(2000, _sensor.Registers[1001]);
            Assert.Contains(_device.CommsBuffer, line => line.StartsWith("TX: 01 03 03 E8 00 03"));
        }

        [Fact]
        public void TheSixArgumentReadChoosesInputRegistersAndZeroBasedAddresses()
        {
            _sensor.SetRegisters(1001, 1234);

            Assert.Equal(new ushort[] { 1234 }, _device.Modbus_ReadRegisters(1, 1000, 1, true, 0, true));
        }

        [Fact]
        public void ARefusedOrUnansweredReadGivesAnEmptyList()
        {
            Assert.Empty(_device.Modbus_ReadRegisters(1, 65530, 10));
            Assert.False(_device.Modbus_WriteRegisters(1, 65536, new List<ushort> { 1, 2 }));
        }

        [Fact]
        public void SlaveIdIsSetAndReadOverSeldenorBus()
        {
            Assert.True(_device.SeldenorBus_SetSlaveID(7));

            Assert.Equal(7, _device.SeldenorBus_GetSlaveID());
            Assert.Single(_device.Modbus_ReadRegisters(7, 1, 1));
        }

        [Fact]
        public void ASingleWireLineDropsTheEcho()
        {
            _sensor.SingleWire = true;
            _device.SingleWire = true;

            Assert.Equal(1, _device.SeldenorBus_GetSlaveID());
            Assert.Single(_device.Modbus_ReadRegisters(1, 1, 1));
        }

        [Fact]
        public void TheSignatureGivesThePartNumberAndItsBootloader()
        {
            int restarts = _sensor.Restarts;

            Assert.True(_device.BannerBus_ReadSignatureWithRestart(out int partNumber, true));

            Assert.Equal(140512, partNumber);
            Assert.Equal(restarts + 1, _sensor.Restarts);
            Assert.Equal(new[] { 140512 }, _partNumbersSeen);
            Assert.Equal(140512, _device.CurrentBootloader.PartNumber);

            Assert.True(_device.BannerBus_ReadSignatureWithRestart(out partNumber, false));
            Assert.Equal(restarts + 1, _sensor.Restarts);
        }

        [Fact]
        public void FirmwareWrittenIsReadBackWithItsVersion()
        {
            var bl = _device.CurrentBootloader;
            byte[] image = Image(bl.FirmwareSize, bl.HexVersionBlock * bl.Blocksize + bl.HexVersionIndex, "140513a v1.2.3");

            Assert.True(_device.BannerBus_WriteHex(image.ToList(), true));
            Assert.Equal(_device.GetNumPacketsWriteHexFileSize(image.Length) / bl.Blocksize * 2, _device.NumberOfOperations);
            Assert.Equal(image, _sensor.Firmware);

            Assert.Equal(image, _device.BannerBus_ReadEntireHex(false));
            Assert.Equal(_device.GetNumPacketsReadHex(), _device.NumberOfOperations);

            Assert.True(_device.BannerBus_GetHexFileNumberAndVersion(out string onDevice, false));
            Assert.Equal("140513a v1.2.3", onDevice);
            Assert.Equal(onDevice, _device.GetHexNumberAndVersionFromFile(image.ToList()));
        }

        [Fact]
        public void AnImageLargerThanTheMemoryIsRefused()
        {
            Assert.True(_device.BannerBus_ReadEntireEEPROM(out List<byte> before, false));

            Assert.False(_device.BannerBus_WriteEEPROM(Enumerable.Repeat((byte)0x5A, _sensor.Eeprom.Length + 1).ToList(), false));

            Assert.True(_device.BannerBus_ReadEntireEEPROM(out List<byte> after, false));
            Assert.Equal(before, after);
        }
    }
}
