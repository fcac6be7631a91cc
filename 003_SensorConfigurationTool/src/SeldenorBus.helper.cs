using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using static SensorConfigurationTool.Comms;

namespace SensorConfigurationTool
{
    /// <summary>
    /// Holds the last five-byte frame sent and the last one received. The layout of both is
    /// command, data code, data high, data low, then checksum. The TX and RX accessors read fixed
    /// positions from these lists.
    /// </summary>
    public class SeldenorBus : ISynchronousComms
    {
        #region IO Property Data Codes

        //single byte data codes for pc=n command
        private const byte GBParity = 0xA1;
        private const byte GBBaudRate = 0xA0;
        private const byte GBSlid = 0xA5;
        private const byte GBReset = 0xFF;

        //properties to expose the data codes to the rest of the world
        public static byte SeldenorBusParityDataCode { get => SeldenorBus.GBParity; }
        public static byte SeldenorBusBaudRateDataCode { get => SeldenorBus.GBBaudRate; }
        public static byte SeldenorBusSlidDataCode { get => SeldenorBus.GBSlid; }
        public static byte SeldenorBusResetDataCode { get => SeldenorBus.GBReset; }
        #endregion

        #region Intialization code and Constructor

        //the last known request and response
        private List<byte> _TXbinaryCommand;
        private List<byte> _RXbinaryCommand;

        /// <summary>
        /// Constructor. Set parameters and initialize lists
        /// </summary>
        public SeldenorBus()
        {
            // A capacity of 5 only presizes the lists; they start empty. Accessors treat missing
            // positions as 0 until a setter or a received frame fills them.
            _TXbinaryCommand = new List<byte>(5);
            _RXbinaryCommand = new List<byte>(5);
            MessageFormat = PacketFormat.Binary;
            ExpectsResponse = true;
        }


        #endregion

        #region Binary Messages

        /// <summary>
        ///  The Seldenor Bus command that is sent
        /// </summary>
        public byte TXCommand
        {
            get
            {
                return CommandGetter(CommandIndex.Command);
            }

            set
            {
                CommandSetter(CommandIndex.Command, value);
            }
        }

        /// <summary>
        /// The Seldenor Bus command that was sent.
        /// Values:
        ///Read =4,
        ///Write =3,
        ///InputUnits = 11,
        ///OutputUnits = 12,
        ///WriteCalByte = 13,
        ///ReadCalByte = 14,
        ///WriteManufactureByte =23
        /// </summary>
        public Command TXCommandEnum
        {
            get
            {
                return (Command)CommandGetter(CommandIndex.Command);
            }

            set
            {
                CommandSetter(CommandIndex.Command, (byte)value);
            }
        }

        /// <summary>
        /// The Seldenor Bus data code that was sent. Specifies the data being affected
        /// </summary>
        public byte TXDataCode
        {
            get
            {
                return CommandGetter(CommandIndex.DataCode);
            }

            set
            {
                CommandSetter(CommandIndex.DataCode, value);
            }
        }

        /// <summary>
        /// The upper byte of a 16bit datavalue that was sent on the Seldenor Bus
        /// </summary>
        public byte TXDataHigh
        {
            get
            {
                return CommandGetter(CommandIndex.DataHigh);
            }

            set
            {
                CommandSetter(CommandIndex.DataHigh, value);
            }
        }

        /// <summary>
        /// The lower byte of a 16bit datavalue that was sent on the Seldenor Bus
        /// </summary>
        public byte TXDataLow
        {
            get
            {
                return CommandGetter(CommandIndex.DataLow);
            }

            set
            {
                CommandSetter(CommandIndex.DataLow, value);
            }
        }

        /// <summary>
        /// 16 bit datavalue that was sent on the Seldenor Bus
        /// </summary>
        public UInt16 TXData
        {
            get
            {
                // The frame stores the high byte before the low byte. For example, high 0x12 and
                // low 0x34 give 0x1234.
                return (UInt16)((TXDataHigh << 8) | (TXDataLow));
            }
            set
            {
                // BitConverter uses host byte order. On a little-endian host, index 1 is the high
                // byte, so 0x1234 gives DataHigh 0x12 and DataLow 0x34.
                byte[] intBytes = BitConverter.GetBytes(value);
                TXDataHigh = intBytes[1];
                TXDataLow = intBytes[0];
            }
        }


        /// <summary>
        /// The calculated Seldenor Bus checksum for the received byte
        /// </summary>
        public byte RXChecksum
        {
            get
            {
                // Computed from the first four received bytes. It can be compared with the fifth
                // received byte, as ValidateRX does.
                return CalculateChecksum(_RXbinaryCommand);

            }
        }

        /// <summary>
        ///  The Seldenor Bus command that was received
        /// </summary>
        public byte RXCommand
        {
            get
            {
                return CommandGetter(CommandIndex.Command, false);
            }


        }

        /// <summary>
        /// The Seldenor Bus command that was received.
        /// Values:
        ///Read =4,
        ///Write =3,
        ///InputUnits = 11,
        ///OutputUnits = 12,
        ///WriteCalByte = 13,
        ///ReadCalByte = 14,
        ///WriteManufactureByte =23
        /// </summary>
        public Command RXCommandEnum
        {
            get
            {
                return (Command)CommandGetter(CommandIndex.Command, false);
            }
        }

        /// <summary>
        /// The Seldenor Bus data code that was received. Specifies the data being affected
        /// </summary>
        public byte RXDataCode
        {
            get
            {
                return CommandGetter(CommandIndex.DataCode, false);
            }


        }

        /// <summary>
        /// The upper byte of a 16bit datavalue that was received on the Seldenor Bus
        /// </summary>
        public byte RXDataHigh
        {
            get
            {
                return CommandGetter(CommandIndex.DataHigh, false);
            }
        }

        /// <summary>
        /// The lower byte of a 16bit datavalue that was received on the Seldenor Bus
        /// </summary>
        public byte RXDataLow
        {
            get
            {
                return CommandGetter(CommandIndex.DataLow, false);

            }



        }

        /// <summary>
        /// 16 bit data value received on the Seldenor Bus
        /// </summary>
        public UInt16 RXData
        {
            get
            {
                return (UInt16)((RXDataHigh << 8) | (RXDataLow));

            }
        }
        #endregion
        #region ISyncComms Properties


        /// <summary>
        /// gets the entire binary command currently held in memory as a string
        /// </summary>
        public string TXMessage
        {
            get
            {
                StringBuilder msg = new StringBuilder();
                foreach (byte b in _TXbinaryCommand)
                {
                    msg.Append(b.ToString("x2"));
                }

                // Appends a freshly computed checksum after whatever bytes are currently stored.
                // The stored list is not changed here.
                msg.Append(CalculateChecksum(_TXbinaryCommand).ToString("x2"));
                return msg.ToString();
            }

        }

        public List<byte> TXMessageBin
        {
            get
            {
                // Pads a partly built frame with zeros so that index 4 exists before the checksum
                // is written there.
                while (_TXbinaryCommand.Count < 5)
                {
                    _TXbinaryCommand.Add(0x00);
                }
                byte chksum = CalculateChecksum(_TXbinaryCommand);
                // Writes into the stored list itself. The returned reference is that same list, so
                // later setter calls change what the caller holds.
                _TXbinaryCommand[4] = chksum;
                return _TXbinaryCommand;
            }
            set
            {
                // Only lists of up to four bytes replace the frame. Longer lists are ignored and
                // the previous frame stays in place.
                if (value.Count <= 4)
                {
                    _TXbinaryCommand = value;
                }
            }
        }

        public Boolean ExpectsResponse { get; set; }

        /// <summary>
        /// gets the entire binary response currently held in memory as a string
        /// </summary>
        public string RXMessage
        {
            get
            {
                StringBuilder msg = new StringBuilder();
                foreach (byte b in _RXbinaryCommand)
                {
                    msg.Append(b.ToString("x2"));
                }
                return msg.ToString();
            }
            set
            {
                // Takes a received frame written as hex text, two characters a byte.
                _RXbinaryCommand = Enumerable.Range(0, value.Length / 2).Select(i => Convert.ToByte(value.Substring(i * 2, 2), 16)).ToList();
            }
        }

        public List<byte> RXMessageBin
        {
            get => _RXbinaryCommand;
            set => _RXbinaryCommand = value;
        }

        public Comms.Errors TXStatus { get; set; }
        public Comms.Errors RXStatus { get; set; }

        public PacketFormat MessageFormat { get; set; }
        #endregion


        #region Commands

        /// <summary>
        /// Compares the current request with the current response. The result depends on both lists
        /// holding exactly five bytes.
        /// </summary>
        public ConnectionAction ProcessRX()
        {
           return ValidateRX(_TXbinaryCommand, _RXbinaryCommand);

        }

        /// <summary>
        /// Sets the value of a selected command in the tx command string
        /// </summary>
        /// <param name="cid">Command id</param>
        /// <param name="val">Value to set</param>
        private void CommandSetter(CommandIndex cid, byte val)
        {
            // Add empty values to the list until the list has the value its required to have for 
            // the desired command
            while (_TXbinaryCommand.Count < Convert.ToInt32(cid) + 1)
            {
                // Zero padding lets the fields be set in any order. For example, setting DataLow
                // first leaves command, data code and high byte as 0.
                _TXbinaryCommand.Add(0x00);
            }
            // set the required value to the list
            _TXbinaryCommand[Convert.ToInt32(cid)] = val;
        }

        /// <summary>
        /// gets the value of the desired command in the command string
        /// </summary>
        /// <param name="cid">Command id</param>
        /// <param name="UseTX">Flag to say if we are referencing a Transmit or received command</param>
        /// <returns>Command as a byte</returns>
        private byte CommandGetter(CommandIndex cid, Boolean UseTX = true)
        {
            // if the list so far does not contain a value as high as the desired message we don't have something.
            // default to  0.
            byte val = 0;
            // point to the correct list
            List<byte> readfrom = (UseTX == true) ? _TXbinaryCommand : _RXbinaryCommand;
            // A position beyond the current list length reads as 0 instead of throwing.
            if (readfrom.Count >= Convert.ToInt32(cid) + 1)
            {
                val = readfrom[Convert.ToInt32(cid)];
            }
            //return the byte we asked for
            return val;
        }
        #endregion
        #region Command Enums


        /// <summary>
        /// Commands understood by the sensor on the Seldenor Bus
        /// </summary>
        public enum Command : byte
        {
            /// <summary>
            /// Send a data code. an 8bit value to find in the 32 bit Io data list on the sensor
            /// </summary>
            WriteIO = 0x01, //data code, low data, high data
            /// <summary>
            ///  Send a data code. an 8bit value to find in the 32 bit Io data list on the sensor
            /// </summary>
            ReadIO = 0x02, //data code not transmitted

            /// <summary>
            /// Send a data code. an 8bit value to find in the 32 bit Io data list on the sensor and a 16 bit value to set it to
            /// </summary>
            WriteConfig = 0x03,
            /// <summary>
            /// Send a data code. an 8bit value to find in the 32 bit Io data list on the sensor
            /// </summary>
            ReadConfig = 0x04,

            /// <summary>
            /// Changes the value of the Input units property of a SL1D11 and DX80 sensor
            /// </summary>
            DX80InputUnits = 0x0B,

            /// <summary>
            /// After a successful handshake changes the value of the Output units property of a SL1D11 and DX80 sensor
            /// </summary>
            DX80OutputUnits = 0x0C,

            /// <summary>
            /// This command allows the set up tool to write a "manufacture byte" to any data code. 
            /// Binary  0D 14 00 00 00 20 
            /// </summary>
            WriteCalByte = 0x0D,

            /// <summary>
            /// This commands allows the set up tool to read a data byte from any data code.
            /// Binary  0E 14 00 00 00 20 
            /// </summary>
            ReadCalByte = 0x0E,

            /// <summary>
            /// This command allows the set up tool to write a set up part number to any data code between 19-23. 
            /// Binary  0B 19 00 00 00 20
            /// 
            /// </summary>
            WriteManufactureByte = 0x17,

            /// <summary>
            /// This command reads the entire 32 bit read only value in the IO table plus 64 bits and 8 unknown bits from the asic key in the sensor.
            /// passed 2a 00 00 00 00 2a
            /// </summary>
            TestInfo = 0x1e,

            /// <summary>
            /// This command seems to read the 4 bytes of data received above in a single statement
            /// </summary>
            Read32bitIO = 0x2a


        }

        /// <summary>
        /// Byte positions within a frame. CommandSetter and CommandGetter convert these values
        /// directly to list indexes.
        /// </summary>
        private enum CommandIndex
        {
            Command = 0,
            DataCode = 1,
            DataHigh = 2,
            DataLow = 3,
            Checksum = 4
        }
        #endregion

        public enum SeldenorBusBaudRate : byte { a9600 = 0x00, a19200 = 0x01, a38400 = 0x02 };

        public enum SeldenorBusParity : byte { None = 0x00, Odd = 0x01, Even = 0x02 };




        /// <summary>
        /// Calculates the Seldenor bus checksum for a passed list of bytes
        /// </summary>
        /// <param name="message"></param>
        /// <returns></returns>
        private static byte CalculateChecksum(List<byte> message)
        {
            // The seed 0x5A is XORed with bytes 0 to 3. For 03 A0 00 01 the steps are 5A^03=59,
            // then 59^A0=F9, then F9^00=F9, then F9^01=F8. A list shorter than four bytes returns
            // 0x5A unchanged.
            byte chksum = 0x5A;
            if (message.Count >= 4)
            {

                // Only the first four bytes are used, so a checksum already stored at index 4 does
                // not affect the result.
                foreach (byte b in message.Take<byte>(4))
                {
                    chksum ^= b;
                }
            }
            return chksum;
        }


        /// <summary>
        /// Checks a response to see if the correct response to the desired command has been received.
        /// </summary>
        /// <param name="tx">transmission message</param>
        /// <param name="rx">received message</param>
        /// <returns>ConnectionAction</returns>
        private static ConnectionAction ValidateRX(List<byte> tx, List<byte> rx)
        {
            // no action by default
            ConnectionAction ca = ConnectionAction.None;

            //tx and rx must actually exist
            // no type of commands must be shorter than the 5 word protocol
            // Type of command must match
            // the received checksum must match our calculation of the received message.
            if (tx != null && rx != null && tx.Count == 5 && rx.Count == 5 && tx[0] == rx[0] && rx[4] == CalculateChecksum(rx))
            {
                // This point is reached only when both frames have five bytes, both commands match
                // and the received checksum is correct. Any failure of those checks falls through
                // to Repeat.
                switch (tx[0])
                {
                    case (byte)Command.WriteConfig: //write

                        bool success = true;
                        // Data code 255 is the reset code. A reset reply is judged by its data
                        // bytes rather than by echoing the request.
                        if (tx[1] == GBReset)  // if the direct command is to reset (255)
                        {
                            // the desired response is "the command received" (2) 
                            // Or "complete" + "successful" (1 + 1)
                            if ((rx[2] == 1 || rx[2] == 2) && rx[3] == 1)
                            {
                                // Clearing the flag skips the exact-echo check below, because an
                                // accepted reset reply need not match the request bytes.
                                ca = ConnectionAction.Proceed;
                                success = false;
                            }
                        }
                        //if the response was not an acknowledged reset
                        if (success)
                        {
                            //then we require an exact hit, everything matches
                            if (tx[1] == rx[1] && tx[2] == rx[2] && tx[3] == rx[3])
                            {
                                ca = ConnectionAction.Proceed;
                            }
                            else
                            {  // anything else means we need to try again
                                ca = ConnectionAction.Repeat;
                            }
                        }
                        break;

                    // A read reply carries new data, so it cannot be compared with the request.
                    // Any well-formed read reply is accepted.
                    case (byte)Command.ReadConfig:// read
                        // a read returns data, so proceed with what we were planning to do anyway
                        ca = ConnectionAction.Proceed;
                        break;
                    // A well-formed reply to any command other than 3 or 4 gives Stop, not Repeat.
                    default:
                        // in all other cases let's stop and rethink the issue
                        ca = ConnectionAction.Stop;
                        break;
                }

            }
            else
            {  // anything else means we need to try again
                // Null lists, wrong lengths, mismatched commands or a bad checksum all ask for the
                // same frame to be sent again.
                ca = ConnectionAction.Repeat;
            }
            return ca;
        }

    }
}
