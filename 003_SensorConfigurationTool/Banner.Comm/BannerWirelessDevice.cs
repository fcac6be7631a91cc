using Bootloader;
using SensorConfigurationTool;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Text;
using static SensorConfigurationTool.Comms;

namespace Banner.Comm
{
    /// <summary>
    /// The sensor on the serial line. Three kinds of frame share the line:
    /// - Modbus RTU: [slave, function, ..., CRC16 low, CRC16 high]. Function 3 (4 for input
    ///   registers) reads and function 16 writes registers. Register N is sent as protocol
    ///   address N - 1 unless the caller asks for zero-based addresses. A reply whose function has
    ///   bit 0x80 set is the device refusing the request.
    /// - SeldenorBus: five bytes [command, data code, data high, data low, checksum], built and
    ///   judged by the SeldenorBus class.
    /// - Bootloader: [0xB5, command, block high, block low, length high, length low, data...,
    ///   CRC16 low, CRC16 high]. The reply repeats the header with the length of the data it
    ///   carries (the block read; nothing for the other commands), or has command | 0x80 when
    ///   refused. Block b of length n covers memory addresses b * n to b * n + n - 1. Commands:
    ///   1 restart into the bootloader, 2 signature (4 data bytes: the part number, high byte
    ///   first), 3/4 read/write a firmware block, 5/6 read/write an EEPROM block.
    /// On a single-wire line every byte sent comes back as an echo before the reply.
    /// </summary>
    public class BannerWirelessDevice
    {
        private const byte BootFrameStart = 0xB5;
        private enum BootCommand : byte { Restart = 1, Signature = 2, ReadFirmware = 3, WriteFirmware = 4, ReadEEPROM = 5, WriteEEPROM = 6 }

        private readonly Action<int> _partNumberCallback;
        private readonly Dictionary<int, BootLoaderInformation> _bootLoaders;
        private SerialPort _port;

        public DeviceType DeviceType { get; set; } = DeviceType.None;
        public ConnectionType Connection { get; set; } = ConnectionType.Direct;
        public bool Connected { get; set; }
        public string CommPort { get; set; } = "COM1";
        public int BaudRate { get; set; } = 19200;
        public Parity Parity { get; set; } = Parity.None;
        public bool SingleWire { get; set; }
        /// <summary>Milliseconds to wait for each reply.</summary>
        public int TimeOut { get; set; } = 500;
        /// <summary>Number of times a request is sent before it counts as failed.</summary>
        public int Retries { get; set; } = 1;
        /// <summary>Every request and reply is added to it as text.</summary>
        public ICollection<string> CommsBuffer { get; set; } = new List<string>();
        /// <summary>Blocks exchanged so far by the running bootloader operation.</summary>
        public int NumberOfOperations { get; private set; }
        public BootLoaderInformation CurrentBootloader { get; private set; }

        /// <param name="slaveId">The slave ID the sensor starts with; each Modbus call names its own slave</param>
        /// <param name="partNumberCallback">Called with each part number read from the bootloader</param>
        public BannerWirelessDevice(int slaveId, Action<int> partNumberCallback)
        {
            _partNumberCallback = partNumberCallback;
            _bootLoaders = new XMLToBootLoaders(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "chips.xml")).BootLoaders;
            CurrentBootloader = _bootLoaders.Values.First();
        }

        #region Serial line

        private void Log(string text)
        {
            CommsBuffer?.Add(text);
        }

        private static string ToHex(IEnumerable<byte> bytes)
        {
            return string.Join(" ", bytes.Select(b => b.ToString("X2")));
        }

        private void OpenPort()
        {
            if (_port != null && _port.IsOpen && _port.PortName == CommPort && _port.BaudRate == BaudRate && _port.Parity == Parity)
                return;
            _port?.Close();
            _port = new SerialPort(CommPort, BaudRate, Parity, 8, StopBits.One);
            _port.Open();
        }

        /// <summary>
        /// Sends one request and collects the reply until it is as long as lengthOf says (given the
        /// bytes so far) or TimeOut runs out. The echo of a single-wire line is dropped.
        /// </summary>
        private List<byte> Transact(byte[] request, Func<List<byte>, int> lengthOf)
        {
            var rx = new List<byte>();
            try
            {
                OpenPort();
                _port.DiscardInBuffer();
                _port.Write(request, 0, request.Length);
                Log("TX: " + ToHex(request));
                int echo = SingleWire ? request.Length : 0;
                var buffer = new byte[512];
                DateTime deadline = DateTime.Now.AddMilliseconds(TimeOut);
                while (rx.Count < echo || rx.Count - echo < lengthOf(rx.GetRange(echo, rx.Count - echo)))
                {
                    int wait = (int)(deadline - DateTime.Now).TotalMilliseconds;
                    if (wait <= 0)
                        break;
                    _port.ReadTimeout = wait;
                    int read = _port.Read(buffer, 0, buffer.Length);
                    rx.AddRange(buffer.Take(read));
                }
                rx.RemoveRange(0, Math.Min(echo, rx.Count));
                Log("RX: " + ToHex(rx));
            }
            catch (TimeoutException)
            {
                rx.Clear();
                Log("RX: timeout");
            }
            catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException || ex is InvalidOperationException || ex is ArgumentException)
            {
                rx.Clear();
                Log("Port " + CommPort + ": " + ex.Message);
            }
            return rx;
        }

        private static ushort Crc16(IList<byte> bytes, int count)
        {
            ushort crc = 0xFFFF;
            for (int i = 0; i < count; i++)
            {
                crc ^= bytes[i];
                for (int bit = 0; bit < 8; bit++)
                    crc = (ushort)((crc & 1) != 0 ? (crc >> 1) ^ 0xA001 : crc >> 1);
            }
            return crc;
        }

        private static byte[] WithCrc(List<byte> frame)
        {
            ushort crc = Crc16(frame, frame.Count);
            frame.Add((byte)crc);
            frame.Add((byte)(crc >> 8));
            return frame.ToArray();
        }

        private static bool CrcMatches(List<byte> frame)
        {
            ushort crc = Crc16(frame, frame.Count - 2);
            return frame[frame.Count - 2] == (byte)crc && frame[frame.Count - 1] == (byte)(crc >> 8);
        }

        /// <summary>
        /// Sends a CRC-framed request up to tries times. Returns the reply once it is whole, its
        /// CRC matches and it answers the request (sameRequest); null when the device refused it
        /// or no such reply came.
        /// </summary>
        private List<byte> CrcTransact(byte[] request, int tries, Func<List<byte>, int> lengthOf, Func<List<byte>, bool> sameRequest)
        {
            for (int i = 0; i < Math.Max(tries, 1); i++)
            {
                List<byte> reply = Transact(request, lengthOf);
                if (reply.Count < 4 || reply.Count != lengthOf(reply) || !CrcMatches(reply))
                    continue;
                if ((reply[1] & 0x80) != 0)
                    return null;
                if (sameRequest(reply))
                    return reply;
            }
            return null;
        }

        #endregion

        #region Modbus

        public List<ushort> Modbus_ReadRegisters(int slaveId, int start, int count)
        {
            return Modbus_ReadRegisters(slaveId, start, count, false, 0, false);
        }

        /// <summary>
        /// Reads count registers from start.
        /// </summary>
        /// <param name="inputRegisters">Read input registers (function 4) instead of holding registers</param>
        /// <param name="retries">Times to send the request; 0 uses Retries</param>
        /// <param name="zeroBased">start is the protocol address itself rather than a register number</param>
        /// <returns>The values read, or an empty list when the read failed</returns>
        public List<ushort> Modbus_ReadRegisters(int slaveId, int start, int count, bool inputRegisters, int retries, bool zeroBased)
        {
            int address = zeroBased ? start : start - 1;
            byte function = (byte)(inputRegisters ? 4 : 3);
            byte[] request = WithCrc(new List<byte> { (byte)slaveId, function, (byte)(address >> 8), (byte)address, (byte)(count >> 8), (byte)count });
            List<byte> reply = CrcTransact(request, retries == 0 ? Retries : retries,
                r => r.Count < 3 || (r[1] & 0x80) != 0 ? 5 : 5 + r[2],
                r => r[0] == slaveId && r[1] == function && r[2] == count * 2);
            var values = new List<ushort>();
            for (int i = 0; reply != null && i < count; i++)
                values.Add((ushort)((reply[3 + 2 * i] << 8) | reply[4 + 2 * i]));
            return values;
        }

        /// <summary>
        /// Writes values to the registers from start (function 16).
        /// </summary>
        public bool Modbus_WriteRegisters(int slaveId, int start, List<ushort> values)
        {
            int address = start - 1;
            var frame = new List<byte> { (byte)slaveId, 16, (byte)(address >> 8), (byte)address, (byte)(values.Count >> 8), (byte)values.Count, (byte)(values.Count * 2) };
            foreach (ushort value in values)
            {
                frame.Add((byte)(value >> 8));
                frame.Add((byte)value);
            }
            byte[] request = WithCrc(frame);
            return CrcTransact(request, Retries,
                r => r.Count < 2 || (r[1] & 0x80) != 0 ? 5 : 8,
                r => r.Take(6).SequenceEqual(request.Take(6))) != null;
        }

        #endregion

        #region SeldenorBus

        /// <summary>
        /// Sends the message until its ProcessRX says to proceed or stop, at most Retries times.
        /// </summary>
        private ConnectionAction Transact(ISynchronousComms message)
        {
            ConnectionAction action = ConnectionAction.None;
            for (int i = 0; i < Math.Max(Retries, 1); i++)
            {
                List<byte> rx = Transact(message.TXMessageBin.ToArray(), r => 5);
                message.TXStatus = Errors.None;
                message.RXStatus = rx.Count == 0 ? Errors.Timeout : Errors.None;
                message.RXMessageBin = rx;
                if (!message.ExpectsResponse)
                    return ConnectionAction.Proceed;
                action = message.ProcessRX();
                if (action != ConnectionAction.Repeat)
                    break;
            }
            return action;
        }

        private SeldenorBus SeldenorBusTransact(SeldenorBus.Command command, byte dataCode, ushort data = 0)
        {
            var message = new SeldenorBus { TXCommandEnum = command, TXDataCode = dataCode, TXData = data };
            return Transact(message) == ConnectionAction.Proceed ? message : null;
        }

        private int SeldenorBusRead(byte dataCode)
        {
            SeldenorBus reply = SeldenorBusTransact(SeldenorBus.Command.ReadConfig, dataCode);
            return reply == null ? -1 : reply.RXData;
        }

        private bool SeldenorBusWrite(byte dataCode, int value)
        {
            return SeldenorBusTransact(SeldenorBus.Command.WriteConfig, dataCode, (ushort)value) != null;
        }

        /// <returns>-1 on error, 0 when every sensor answers, otherwise the slave ID</returns>
        public int SeldenorBus_GetSlaveID()
        {
            return SeldenorBusRead(SeldenorBus.SeldenorBusSlidDataCode);
        }

        public bool SeldenorBus_SetSlaveID(byte slaveId)
        {
            return SeldenorBusWrite(SeldenorBus.SeldenorBusSlidDataCode, slaveId);
        }

        /// <returns>The baud rate index (0 = 9600, 1 = 19200, 2 = 38400), -1 on error</returns>
        public int SeldenorBus_GetBaudRate()
        {
            return SeldenorBusRead(SeldenorBus.SeldenorBusBaudRateDataCode);
        }

        public bool SeldenorBus_SetBaudRate(int index)
        {
            return SeldenorBusWrite(SeldenorBus.SeldenorBusBaudRateDataCode, index);
        }

        /// <returns>The parity index, -1 on error</returns>
        public int SeldenorBus_GetParity()
        {
            return SeldenorBusRead(SeldenorBus.SeldenorBusParityDataCode);
        }

        public bool SeldenorBus_SetParity(int index)
        {
            return SeldenorBusWrite(SeldenorBus.SeldenorBusParityDataCode, index);
        }

        public bool SeldenorBus_ResetDefault()
        {
            return SeldenorBusWrite(SeldenorBus.SeldenorBusResetDataCode, 0);
        }

        #endregion

        #region Bootloader

        private List<byte> BootTransact(BootCommand command, int block, int length, IEnumerable<byte> data = null)
        {
            var frame = new List<byte> { BootFrameStart, (byte)command, (byte)(block >> 8), (byte)block, (byte)(length >> 8), (byte)length };
            if (data != null)
                frame.AddRange(data);
            byte[] request = WithCrc(frame);
            List<byte> reply = CrcTransact(request, Retries,
                r => r.Count < 6 ? 8 : 8 + ((r[4] << 8) | r[5]),
                r => r[0] == BootFrameStart && r.Take(4).SequenceEqual(request.Take(4)));
            return reply?.GetRange(6, reply.Count - 8);
        }

        /// <summary>
        /// Reads the bootloader's part number, after restarting the sensor into its bootloader when
        /// autoboot is true, and takes that part's description from the chip file.
        /// </summary>
        public bool BannerBus_ReadSignatureWithRestart(out int partNum, bool autoboot)
        {
            partNum = 0;
            NumberOfOperations = 0;
            if (autoboot && BootTransact(BootCommand.Restart, 0, 0) == null)
                return false;
            List<byte> signature = BootTransact(BootCommand.Signature, 0, 0);
            if (signature == null || signature.Count < 4)
                return false;
            partNum = (signature[0] << 24) | (signature[1] << 16) | (signature[2] << 8) | signature[3];
            if (_bootLoaders.TryGetValue(partNum, out BootLoaderInformation bootloader))
                CurrentBootloader = bootloader;
            _partNumberCallback?.Invoke(partNum);
            return true;
        }

        private List<byte> ReadMemory(bool autoboot, BootCommand command, int minAddress, int size)
        {
            if (!BannerBus_ReadSignatureWithRestart(out _, autoboot))
                return null;
            int blocksize = CurrentBootloader.Blocksize;
            var memory = new List<byte>();
            for (int block = 0; block < size / blocksize; block++)
            {
                List<byte> data = BootTransact(command, minAddress / blocksize + block, blocksize);
                if (data == null || data.Count != blocksize)
                    return null;
                memory.AddRange(data);
                NumberOfOperations++;
            }
            return memory;
        }

        private bool WriteMemory(bool autoboot, BootCommand command, int minAddress, int size, List<byte> memory)
        {
            if (memory.Count > size || !BannerBus_ReadSignatureWithRestart(out _, autoboot))
                return false;
            int blocksize = CurrentBootloader.Blocksize;
            for (int block = 0; block * blocksize < memory.Count; block++)
            {
                List<byte> data = memory.Skip(block * blocksize).Take(blocksize).ToList();
                data.AddRange(Enumerable.Repeat((byte)0xFF, blocksize - data.Count));
                if (BootTransact(command, minAddress / blocksize + block, blocksize, data) == null)
                    return false;
                NumberOfOperations++;
            }
            return true;
        }

        /// <summary>
        /// The number and version stored at index of block (absolute block number) of memory,
        /// which starts at address minAddress: as ascii text up to a 0 byte or the block end, or as
        /// a four-byte number and three version bytes, written "number vA.B.C". Empty when the
        /// block lies outside memory.
        /// </summary>
        private string NumberAndVersion(List<byte> memory, int minAddress, int block, int index, VersionFormat format)
        {
            int blocksize = CurrentBootloader.Blocksize;
            int offset = block * blocksize + index - minAddress;
            int end = Math.Min((block + 1) * blocksize - minAddress, memory.Count);
            if (offset < 0 || offset >= end)
                return "";
            List<byte> field = memory.GetRange(offset, end - offset);
            if (format == VersionFormat.ascii)
                return Encoding.ASCII.GetString(field.TakeWhile(b => b != 0).ToArray()).Trim();
            if (field.Count < 7)
                return "";
            long number = ((long)field[0] << 24) | ((long)field[1] << 16) | ((long)field[2] << 8) | field[3];
            return number + " v" + field[4] + "." + field[5] + "." + field[6];
        }

        private bool ReadNumberAndVersion(out string numberAndVersion, bool autoboot, BootCommand command, int block, int index, VersionFormat format)
        {
            numberAndVersion = "";
            if (!BannerBus_ReadSignatureWithRestart(out _, autoboot))
                return false;
            List<byte> data = BootTransact(command, block, CurrentBootloader.Blocksize);
            if (data == null)
                return false;
            numberAndVersion = NumberAndVersion(data, block * CurrentBootloader.Blocksize, block, index, format);
            return numberAndVersion != "";
        }

        public bool BannerBus_GetHexFileNumberAndVersion(out string numberAndVersion, bool autoboot)
        {
            BootLoaderInformation bl = CurrentBootloader;
            return ReadNumberAndVersion(out numberAndVersion, autoboot, BootCommand.ReadFirmware, bl.HexVersionBlock, bl.HexVersionIndex, bl.HexVersionFormat);
        }

        public bool BannerBus_GetEEPROMNumberAndVersion(out string numberAndVersion, bool autoboot)
        {
            BootLoaderInformation bl = CurrentBootloader;
            return ReadNumberAndVersion(out numberAndVersion, autoboot, BootCommand.ReadEEPROM, bl.EEPROMVersionBlock, bl.EEPROMVersionIndex, bl.EEPROMVersionFormat);
        }

        /// <summary>The firmware image from MinFWAddress, FirmwareSize bytes; null on failure.</summary>
        public List<byte> BannerBus_ReadEntireHex(bool autoboot)
        {
            return ReadMemory(autoboot, BootCommand.ReadFirmware, CurrentBootloader.MinFWAddress, CurrentBootloader.FirmwareSize);
        }

        public bool BannerBus_ReadEntireEEPROM(out List<byte> eeprom, bool autoboot)
        {
            eeprom = ReadMemory(autoboot, BootCommand.ReadEEPROM, CurrentBootloader.MinEEPAddress, CurrentBootloader.EEPSize);
            return eeprom != null;
        }

        /// <summary>
        /// Writes the image to the firmware memory from MinFWAddress, block by block; an image
        /// larger than FirmwareSize is refused before anything is sent.
        /// </summary>
        public bool BannerBus_WriteHex(List<byte> hex, bool autoboot)
        {
            return WriteMemory(autoboot, BootCommand.WriteFirmware, CurrentBootloader.MinFWAddress, CurrentBootloader.FirmwareSize, hex);
        }

        public bool BannerBus_WriteEEPROM(List<byte> eeprom, bool autoboot)
        {
            return WriteMemory(autoboot, BootCommand.WriteEEPROM, CurrentBootloader.MinEEPAddress, CurrentBootloader.EEPSize, eeprom);
        }

        /// <summary>The number and version in a firmware image that starts at MinFWAddress.</summary>
        public string GetHexNumberAndVersionFromFile(List<byte> hex)
        {
            BootLoaderInformation bl = CurrentBootloader;
            return NumberAndVersion(hex, bl.MinFWAddress, bl.HexVersionBlock, bl.HexVersionIndex, bl.HexVersionFormat);
        }

        public bool GetEEPROMNumberAndVersionFromFile(out string numberAndVersion, List<byte> eeprom)
        {
            BootLoaderInformation bl = CurrentBootloader;
            numberAndVersion = NumberAndVersion(eeprom, bl.MinEEPAddress, bl.EEPROMVersionBlock, bl.EEPROMVersionIndex, bl.EEPROMVersionFormat);
            return numberAndVersion != "";
        }

        public int GetNumPacketsReadHex()
        {
            return CurrentBootloader.FirmwareSize / CurrentBootloader.Blocksize;
        }

        public int GetNumPacketsReadEEPROM()
        {
            return CurrentBootloader.EEPSize / CurrentBootloader.Blocksize;
        }

        /// <summary>
        /// Half the byte count: the caller divides it by Blocksize and doubles it, which gives the
        /// blocks written, one operation each, for an image padded to whole pairs of blocks as
        /// ParseIntelHexStream gives it.
        /// </summary>
        public int GetNumPacketsWriteHexFileSize(int bytes)
        {
            return bytes / 2;
        }

        public int GetNumPacketsWriteEEPROMFileSize(int bytes)
        {
            return bytes / 2;
        }

        #endregion
    }
}
