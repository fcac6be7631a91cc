using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Shapes;
using System.Windows.Threading;
using System.IO.Ports;
using System.Security.Cryptography;
using System.Windows.Media.TextFormatting;
using System.Globalization;
using System.Windows.Controls.Primitives;
using System.Windows.Markup;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.Reflection.Emit;
using Microsoft.Win32;
using System.IO;
using IntelHex;
using System.Net.NetworkInformation;
using SensorConfigurationTool.ViewModels;
using System.Configuration;

namespace SensorConfigurationTool
{
    /// <summary>
    /// The Main Sensor Configuration Tool user interface created on startup.
    /// 
    /// The main window consists of the title bar, menu bar, page(s) for device selection,
    /// device configuration and register viewing, a comms status bar, and a version / update
    /// footer.
    /// </summary>
    public partial class MainWindow : Window
    {
        /// <summary>
        /// String representing the state when no EEPROM/hex file has been selected
        /// </summary>
        private const string Uninitialized = "No file has been selected.";

        /// <summary>
        /// Initializes the register viewer by setting callback functions
        /// </summary>
        private void RegisterViewPageInit()
        {
            // The control binds to this window, so its bindings resolve against MainWindow.
            ucMainRegViewer.DataContext = this; 

            ucMainRegViewer.RemoteReadFunction = ReadRemoteRegisterWrapper;
            ucMainRegViewer.RemoteWriteFunction = WriteRemoteRegisterWrapper;
        }

        /// <summary>
        /// Reads remote slave register value 
        /// </summary>
        /// <param name="start">Start register address</param>
        /// <param name="qty">Quantity of registers to read</param>
        /// <returns>List of register values, empty if fail</returns>
        private List<UInt16> ReadRemoteRegisterWrapper(UInt16 start, UInt16 qty)
        {
            // The lock is requested with a progress count of zero, so a register access shows no
            // progress steps. If the lock is refused, the caller gets an empty list rather than
            // null.
            if (BaseVM.LockComms("Read remote register begin.", false, 0))
            {
                List<UInt16> readList = BaseVM._mainDevice.Modbus_ReadRegisters(BaseVM.SlaveID, start, qty);

                // A reply shorter or longer than qty is treated as a failure, but readList is
                // still returned as it is. Callers must check the count themselves, and the value
                // can be null.
                if ((readList is null) || readList.Count != qty)
                {
                    BaseVM.UnlockComms("Read remote register failure.", BaseVM.DisplayStatus.Error, true);
                }
                else
                {
                    BaseVM.UnlockComms("Read remote register success.", BaseVM.DisplayStatus.Success, true);
                }

                return readList;
            }
            else
            {
                // An empty list here means the bus was busy, not that the read failed on the
                // device.
                return new List<UInt16>();
            }
        }

        /// <summary>
        /// Write remote slave register value 
        /// </summary>
        /// <param name="start">Start register address</param>
        /// <param name="values">Values to write</param>
        /// <returns>True if success</returns>
        private bool WriteRemoteRegisterWrapper(UInt16 start, List<UInt16> values)
        {
            if (BaseVM.LockComms("Write remote register begin.", false, 0))
            {
                bool success = BaseVM._mainDevice.Modbus_WriteRegisters(BaseVM.SlaveID, start, values);

                if(success)
                {
                    BaseVM.UnlockComms("Write remote register success.", BaseVM.DisplayStatus.Success, true);
                }
                else
                {
                    BaseVM.UnlockComms("Write remote register failure.", BaseVM.DisplayStatus.Error, true);
                }

                return success;
            }
            else
            {
                // A false here means the lock was refused and nothing was sent, which is the same
                // result as a write the device rejected.
                return false;
            }
        }

        /// <summary>
        /// Initializes the reprogram form
        /// </summary>
        public void ReprogramPageInit()
        {
            // This reads CurrentBootloader during construction, so _mainDevice and its bootloader
            // must already exist before the window is created.
            ucReprogramControl.BootloaderPartNumber = BaseVM._mainDevice.CurrentBootloader.PartNumber;
            // These callbacks are handed to the control so that every device and file operation
            // goes through the lock and unlock pattern used here.
            ucReprogramControl.ReadSignature = WrapperReadSignature;
            ucReprogramControl.GetEEPROMNumberAndVersion = WrapperGetEEPROMNumberAndVersion;
            ucReprogramControl.ReadEntireEEPROM = WrapperReadEntireEEPROM;
            ucReprogramControl.GetEEPROMNumberAndVersionFromFile = WrapperGetEEPROMNumberAndVersionFromFile;
            ucReprogramControl.WriteEEPROM = WrapperWriteEEPROM;
            ucReprogramControl.GetHexFileNumberAndVersion = WrapperGetHexFileNumberAndVersion;
            ucReprogramControl.ReadEntireHex = WrapperReadEntireHex;
            ucReprogramControl.GetHexNumberAndVersionFromFile = WrapperGetHexNumberAndVersionFromFile;
            ucReprogramControl.WriteHex = WrapperWriteHex;
        }

        /// <summary>
        /// Wraps read signature for the user control to call
        /// 
        /// Will lock / unlock the comms status bar
        /// </summary>
        /// <param name="Autoboot">True if currently running in autoboot mode</param>
        /// <returns>Bootloader part number read from the device</returns>
        private async Task<int> WrapperReadSignature(bool Autoboot)
        {
            int partNum = 0;
            const int Packets = 3; // used for progress bar

            // Three packets set the progress bar scale for the signature exchange. partNum stays 0
            // when the lock is refused or the read fails, so 0 also stands for "not read".
            if (BaseVM.LockComms("Read Signature.", progBarTicks: Packets)) 
            {
                bool success = await Task.Run(() =>
                {
                    // The serial exchange runs on a worker thread so the UI thread stays free
                    // while waiting. The await brings execution back to the UI context before
                    // UnlockComms is called.
                    return BaseVM._mainDevice.BannerBus_ReadSignatureWithRestart(out partNum, Autoboot);
                });

                if (success)
                {
                    BaseVM.UnlockComms("Read signature success.", BaseVM.DisplayStatus.Success, true);
                }
                else
                {
                    BaseVM.UnlockComms("Read signature failure.", BaseVM.DisplayStatus.Error, true);
                }
            }

            return partNum;
        }

        /// <summary>
        /// Wraps read EEPROM number and version from device for the user control to call
        /// 
        /// Will lock / unlock the comms status bar
        /// </summary>
        /// <param name="Autoboot">True if currently running in autoboot mode</param>
        /// <returns>The EEPROM number and version on the device, empty if not read</returns>
        private async Task<string> WrapperGetEEPROMNumberAndVersion(bool Autoboot)
        {
            string EEPROMNumberAndVersionOnDevice = "";
            const int Packets = 3; // used for progress bar

            // When the lock is refused, the method returns the empty string that also signals a
            // failed read.
            if (BaseVM.LockComms("Read EEPROM file and version number.", progBarTicks: Packets))
            {
                bool success = await Task.Run(() =>
                {
                    return BaseVM._mainDevice.BannerBus_GetEEPROMNumberAndVersion(out EEPROMNumberAndVersionOnDevice, Autoboot);
                });

                if (success)
                {
                    BaseVM.UnlockComms("Read EEPROM file and version number success.", BaseVM.DisplayStatus.Success, true);
                }
                else
                {
                    BaseVM.UnlockComms("Read EEPROM file and version number failure.", BaseVM.DisplayStatus.Error, true);
                }
            }

            return EEPROMNumberAndVersionOnDevice;
        }

        /// <summary>
        /// Wraps read entire eeprom file for the user control to call
        /// Will lock / unlock the comms status bar
        /// </summary>
        /// <param name="Autoboot">True if currently running in autoboot mode</param>
        /// <param name="EEPROMFileFromDeviceName">EEPROM file name to save the EEPROM to</param>
        /// <returns>True if read entire EEPROM file from device is successful</returns>
        private async Task<bool> WrapperReadEntireEEPROM(bool Autoboot, string EEPROMFileFromDeviceName)
        {
            bool retVal = false;

            // The packet count is taken from the device before locking so that the progress bar
            // can be sized in the LockComms call.
            int numPackets = BaseVM._mainDevice.GetNumPacketsReadEEPROM();

            if (BaseVM.LockComms("Read EEPROM file from device.", progBarTicks: numPackets))
            {
                // The lock is taken before the file name is checked. When the name still equals
                // the Uninitialized placeholder, the comms are unlocked with a failure and false is
                // returned.
                if (EEPROMFileFromDeviceName != Uninitialized)
                {
                    try
                    {
                        List<byte> hexfile = new List<byte>();

                        bool success = await Task.Run(() =>
                        {
                            return BaseVM._mainDevice.BannerBus_ReadEntireEEPROM(out hexfile, Autoboot);
                        });

                        if (success)
                        {
                            IntelHex16 savefile = new IntelHex16();
                            savefile.ByteArray = hexfile.ToArray();
                            // EepromSize tells IntelHex16 how large the image is. Here it is set
                            // to the bootloader's EEPROM size, and the address range on the next
                            // call is bounded by the EEPROM minimum and maximum addresses.
                            savefile.EepromSize = BaseVM._mainDevice.CurrentBootloader.EEPSize;

                            string filePath = EEPROMFileFromDeviceName;

                            // filePath is passed by ref, so BuildIntelHexStream may change it. The
                            // local copy keeps the caller's argument unchanged.
                            if (savefile.BuildIntelHexStream(ref filePath, Convert.ToUInt32(BaseVM._mainDevice.CurrentBootloader.MinEEPAddress), Convert.ToUInt32(BaseVM._mainDevice.CurrentBootloader.MaxEEPAddress)))
                            {
                                retVal = true;
                                BaseVM.UnlockComms("Read EEPROM file from device success.", BaseVM.DisplayStatus.Success, true);
                            }
                            else
                            {
                                BaseVM.UnlockComms("Read EEPROM file from device failure.", BaseVM.DisplayStatus.Error, true);
                            }
                        }
                        else
                        {
                            BaseVM.UnlockComms("Read EEPROM file from device failure.", BaseVM.DisplayStatus.Error, true);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Exception text goes into CommsBuffer, which holds the log that the "See
                        // Logs" status message points to.
                        BaseVM._mainDevice.CommsBuffer.Add("Reprogram - Read EEPROM file excetion: " + ex.Message);
                        BaseVM.UnlockComms("Read EEPROM file from device failure. See Logs.", BaseVM.DisplayStatus.Error, true);
                    }
                }
                else
                {
                    BaseVM.UnlockComms("Read EEPROM file from device failure.", BaseVM.DisplayStatus.Error, true);
                }
            }
            return retVal;
        }

        /// <summary>
        /// Wraps read EEPROM number and version from file for the user control to call
        /// Will lock / unlock the comms status bar
        /// </summary>
        /// <param name="filePath">Path to EEPROM file</param>
        /// <returns>The string representing the number and version from the file or an empty_string if fail</returns>
        private async Task<string> WrapperGetEEPROMNumberAndVersionFromFile(string filePath)
        {
            string EEPROMNumberAndVersionOnDevice = "";

            if (BaseVM.LockComms("Read EEPROM file and version number."))
            {
                try
                {
                    IntelHex16 savefile = new IntelHex16();

                    // When parsing returns false, the comms are unlocked with a failure, as on
                    // the hex-from-file path.
                    if (savefile.ParseIntelHexStream(ref filePath, BaseVM._mainDevice.CurrentBootloader.Blocksize, Convert.ToUInt32(BaseVM._mainDevice.CurrentBootloader.MinEEPAddress), Convert.ToUInt32(BaseVM._mainDevice.CurrentBootloader.MaxEEPAddress)))
                    {
                        bool success = await Task.Run(() =>
                        {
                            // The parsed bytes are copied into a new list, so the device call
                            // works on its own buffer rather than on savefile.ByteArray.
                            return BaseVM._mainDevice.GetEEPROMNumberAndVersionFromFile(out EEPROMNumberAndVersionOnDevice, new List<byte>(savefile.ByteArray));
                        });

                        if(success)
                        {
                            BaseVM.UnlockComms("Read EEPROM file and version number success.", BaseVM.DisplayStatus.Success, true);
                        }
                        else
                        {
                            BaseVM.UnlockComms("Read EEPROM file and version number failure.", BaseVM.DisplayStatus.Error, true);
                        }
                    }
                    else
                    {
                        BaseVM.UnlockComms("Read EEPROM file and version number failure.", BaseVM.DisplayStatus.Error, true);
                    }
                }
                catch (Exception ex)
                {
                    BaseVM._mainDevice.CommsBuffer.Add("Reprogram - Read EEPROM Version from file exception: " + ex.Message);
                    BaseVM.UnlockComms("Read EEPROM file and version number failure. See Logs.", BaseVM.DisplayStatus.Error, true);
                }
            }
            return EEPROMNumberAndVersionOnDevice;
        }

        /// <summary>
        /// Wraps write EEPROM for the user control to call
        /// Will lock / unlock the comms status bar
        /// </summary>
        /// <param name="filePath">Path to EEPROM file</param>
        /// <param name="Autoboot">True if currently running in autoboot mode</param>
        /// <returns>True if write EEPROM file to device is successful</returns>
        private async Task<bool> WrapperWriteEEPROM(string filePath, bool Autoboot)
        {
            bool status = false;
            
            try
            {
                IntelHex16 savefile = new IntelHex16();

                // The file is parsed before LockComms is called, so a file that fails to parse
                // returns false without ever locking or unlocking the status bar. An exception
                // from parsing is caught by the outer handler, which still calls UnlockComms even
                // though no lock was taken.
                if (savefile.ParseIntelHexStream(ref filePath, BaseVM._mainDevice.CurrentBootloader.Blocksize, Convert.ToUInt32(BaseVM._mainDevice.CurrentBootloader.MinEEPAddress), Convert.ToUInt32(BaseVM._mainDevice.CurrentBootloader.MaxEEPAddress)) == true)
                {
                    List<byte> sendList = new List<byte>(savefile.ByteArray);
                    // The packet count for the file size is divided by Blocksize and then doubled,
                    // in that order, using integer division. For example, 40 packets with a
                    // Blocksize of 16 gives 40/16 = 2, then 2 * 2 = 4 progress steps. A result of
                    // zero is passed to LockComms unchanged, and a Blocksize of zero throws
                    // DivideByZeroException, which the outer catch logs.
                    int progressScale = BaseVM._mainDevice.GetNumPacketsWriteEEPROMFileSize(sendList.Count)/BaseVM._mainDevice.CurrentBootloader.Blocksize * 2;

                    if (BaseVM.LockComms("Write EEPROM file to device.", progBarTicks: progressScale))
                    {
                        try
                        {
                            status = await Task.Run(() =>
                            {
                                return BaseVM._mainDevice.BannerBus_WriteEEPROM(sendList, Autoboot);
                            });

                            if (status)
                            {
                                BaseVM.UnlockComms("Write EEPROM file to device success.", BaseVM.DisplayStatus.Success, true);
                            }
                            else
                            {
                                BaseVM.UnlockComms("Write EEPROM file to device failure.", BaseVM.DisplayStatus.Error, true);
                            }
                        }
                        catch (Exception ex)
                        {
                            BaseVM._mainDevice.CommsBuffer.Add("Reprogram - Write EEPROM file to device exception: " + ex.Message);
                            BaseVM.UnlockComms("Write EEPROM file to device failure. See Logs.", BaseVM.DisplayStatus.Error, true);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                BaseVM._mainDevice.CommsBuffer.Add("Reprogram - Write EEPROM file to device exception: " + ex.Message);
                BaseVM.UnlockComms("Write EEPROM file to device failure. See Logs.", BaseVM.DisplayStatus.Error, true);
            }

            return status;
        }

        /// <summary>
        /// Wraps get hex version and number from device for the user control to call
        /// Will lock / unlock the comms status bar
        /// </summary>
        /// <param name="Autoboot">True if currently running in autoboot mode</param>
        /// <returns>The Hex version and number in string format on the device</returns>
        private async Task<string> WrapperGetHexFileNumberAndVersion(bool Autoboot)
        {
            string HexNumberAndVersionOnDevice = "";
            // The hex version exchange is counted as two packets for the progress bar, against
            // three for the signature and EEPROM version reads.
            const int Packets = 2; // used for progress bar

            if (BaseVM.LockComms("Read Hex version number.", progBarTicks: Packets))
            {
                bool success = await Task.Run(() =>
                {
                    return BaseVM._mainDevice.BannerBus_GetHexFileNumberAndVersion(out HexNumberAndVersionOnDevice, Autoboot);
                });

                if (success)
                {
                    BaseVM.UnlockComms("Read Hex version from device success.", BaseVM.DisplayStatus.Success, true);
                }
                else
                {
                    BaseVM.UnlockComms("Read Hex version from device failure.", BaseVM.DisplayStatus.Error, true);
                }
            }

            return HexNumberAndVersionOnDevice;
        }

        /// <summary>
        /// Wraps read entire hex file for the user control to call
        /// Will lock / unlock the comms status bar
        /// </summary>
        /// <param name="Autoboot">True if currently running in autoboot mode</param>
        /// <param name="HexFileFromDeviceName">The hex file on the desktop to write to</param>
        /// <returns>True if read entire Hex file from device is successful</returns>
        private async Task<bool> WrapperReadEntireHex(bool Autoboot, string HexFileFromDeviceName)
        {
            bool retVal = false;

            int numPackets = BaseVM._mainDevice.GetNumPacketsReadHex();

            if (BaseVM.LockComms("Read Hex file from device.", progBarTicks: numPackets))
            {
                // As in the EEPROM read, the lock is already held when the placeholder name is
                // rejected, so that path unlocks it with a failure.
                if (HexFileFromDeviceName != Uninitialized)
                {
                    try
                    {
                        // This path has no success flag. The returned list is used directly, so a
                        // null result throws at ToArray, and the catch below reports that as a
                        // failure.
                        List<byte> hexfile = await Task.Run(() =>
                        {
                            return BaseVM._mainDevice.BannerBus_ReadEntireHex(Autoboot);
                        }); 
                        
                        IntelHex16 savefile = new IntelHex16();
                        savefile.ByteArray = hexfile.ToArray();
                        // The firmware size goes into EepromSize because IntelHex16 uses that one
                        // field as the image size for both firmware and EEPROM saves.
                        savefile.EepromSize = BaseVM._mainDevice.CurrentBootloader.FirmwareSize;

                        string filePath = HexFileFromDeviceName;

                        if (savefile.BuildIntelHexStream(ref filePath, Convert.ToUInt32(BaseVM._mainDevice.CurrentBootloader.MinFWAddress), Convert.ToUInt32(BaseVM._mainDevice.CurrentBootloader.MaxFWAddress)))
                        {
                            retVal = true;

                            BaseVM.UnlockComms("Read Hex file from device success.", BaseVM.DisplayStatus.Success, true);
                        }
                        else
                        {
                            BaseVM.UnlockComms("Read Hex file from device failure.", BaseVM.DisplayStatus.Error, true);
                        }
                    }
                    catch (Exception ex)
                    {
                        BaseVM._mainDevice.CommsBuffer.Add("Reprogram - Read Hex file from device exception: " + ex.Message);
                        BaseVM.UnlockComms("Read Hex file from device failure. See Logs.", BaseVM.DisplayStatus.Error, true);
                    }
                }
                else
                {
                    BaseVM.UnlockComms("Read Hex file from device failure.", BaseVM.DisplayStatus.Error, true);
                }
            }
            return retVal;
        }

        /// <summary>
        /// Wraps read Hex number and version from file for the user control to call
        /// Will lock / unlock the comms status bar
        /// </summary>
        /// <param name="filePath">Path to Hex file</param>
        /// <returns>The string representing the number and version from the file or an empty_string if fail</returns>
        private async Task<string> WrapperGetHexNumberAndVersionFromFile(string filePath)
        {
            string HexNumberAndVersionOnDisk = "";

            if (BaseVM.LockComms("Read Hex version number from file."))
            {
                try
                {
                    IntelHex16 savefile = new IntelHex16();

                    if (savefile.ParseIntelHexStream(ref filePath, BaseVM._mainDevice.CurrentBootloader.Blocksize, Convert.ToUInt32(BaseVM._mainDevice.CurrentBootloader.MinFWAddress), Convert.ToUInt32(BaseVM._mainDevice.CurrentBootloader.MaxFWAddress)))
                    {
                        HexNumberAndVersionOnDisk = await Task.Run(() =>
                        {
                            // This is a parse of bytes only, with no success flag. Any string it
                            // returns, including an empty one, is reported as success.
                            return BaseVM._mainDevice.GetHexNumberAndVersionFromFile(new List<byte>(savefile.ByteArray));
                        });

                        BaseVM.UnlockComms("Read Hex version number from file success.", BaseVM.DisplayStatus.Success, true);
                    }
                    else
                    {
                        BaseVM.UnlockComms("Read Hex version number from file failure.", BaseVM.DisplayStatus.Error, true);
                    }
                }
                catch (Exception ex)
                {
                    BaseVM._mainDevice.CommsBuffer.Add("Reprogram - Read Hex version number from file excetion: " + ex.Message);
                    BaseVM.UnlockComms("Read Hex version number from file failure. See Logs.", BaseVM.DisplayStatus.Error, true);
                }
            }
            return HexNumberAndVersionOnDisk;
        }

        /// <summary>
        /// Wraps write hex for the user control to call
        /// Will lock / unlock the comms status bar
        /// </summary>
        /// <param name="filePath">Path to Hex file</param>
        /// <param name="Autoboot">True if currently running in autoboot mode</param>
        /// <returns>True if write Hex file to device is successful</returns>
        private async Task<bool> WrapperWriteHex(string filePath, bool Autoboot)
        {
            bool status = false;

            try
            {
                IntelHex16 savefile = new IntelHex16();

                // The file is parsed before the comms lock is taken. If parsing fails, the method
                // returns false with the bar untouched. An exception here reaches the outer catch,
                // which only logs it.
                if (savefile.ParseIntelHexStream(ref filePath, BaseVM._mainDevice.CurrentBootloader.Blocksize, Convert.ToUInt32(BaseVM._mainDevice.CurrentBootloader.MinFWAddress), Convert.ToUInt32(BaseVM._mainDevice.CurrentBootloader.MaxFWAddress)) == true)
                {
                    List<byte> sendList = new List<byte>(savefile.ByteArray);
                    // This is the same integer scaling as the EEPROM write: packets / Blocksize *
                    // 2. For example, 100 packets with a Blocksize of 32 gives 3 * 2 = 6. Dividing
                    // first truncates the quotient before it is doubled.
                    int progressScale = BaseVM._mainDevice.GetNumPacketsWriteHexFileSize(sendList.Count)/BaseVM._mainDevice.CurrentBootloader.Blocksize * 2;

                    if (BaseVM.LockComms("Write Hex file to device.", progBarTicks: progressScale))
                    {
                        try
                        {
                            status = await Task.Run(() =>
                            {
                                return BaseVM._mainDevice.BannerBus_WriteHex(sendList, Autoboot);
                            });

                            if (status)
                            {
                                BaseVM.UnlockComms("Write Hex file to device success.", BaseVM.DisplayStatus.Success, true);
                            }
                            else
                            {
                                BaseVM.UnlockComms("Write Hex file to device failure.", BaseVM.DisplayStatus.Error, true);
                            }
                        }
                        catch (Exception ex)
                        {
                            BaseVM._mainDevice.CommsBuffer.Add("Reprogram - Write EEPROM file to device exception: " + ex.Message);
                            BaseVM.UnlockComms("Write Hex file to device failure. See Logs.", BaseVM.DisplayStatus.Error, true);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Unlike the EEPROM write, this outer handler only logs the exception and does not
                // update the status bar.
                BaseVM._mainDevice.CommsBuffer.Add("Reprogram - Write EEPROM file to device exception: " + ex.Message);
            }

            return status;
        }

        /// <summary>
        /// Converts a byte array to a hexadecimal string.
        /// </summary>
        /// <param name="ba">byte array to be converted</param>
        /// <returns>Byte array in string format</returns>
        public static string ByteArrayToString(byte[] ba)
        {
            // Each byte becomes two lowercase hex digits, so the output length is exactly twice
            // the input length. For example, {0x0A, 0xFF} gives "0aff". An empty array gives an
            // empty string, and a null array throws.
            StringBuilder hex = new StringBuilder(ba.Length * 2);
            foreach (byte b in ba)
                hex.AppendFormat("{0:x2}", b);
            return hex.ToString();
        }

        /// <summary>
        /// Runs once on startup, initializes the window fields and additional pages.
        /// </summary>
        public MainWindow()
        {
            // Required for numeral entries to display correctly
            Language = XmlLanguage.GetLanguage(System.Globalization.CultureInfo.GetCultureInfo("en-us").IetfLanguageTag);

            // Auto generated Visual Studio code, initializes the root and sub elements
            InitializeComponent();

            // Initializes the underlying data and event callbacks for the Reprogram tab.
            ReprogramPageInit();

            // Initializes the underlying data and event callbacks for the register viewer.
            RegisterViewPageInit();
        }

        /// <summary>
        /// Opens the comms window; after Connect or Force the device takes the settings chosen and
        /// the connected sensor's type is selected.
        /// </summary>
        private async void btnConnect_Click(object sender, RoutedEventArgs e)
        {
            ConfigureCommsWindow commsWindow = new ConfigureCommsWindow { Owner = this, FindAllSensors = BaseVM.FindAllSensorsWrapper };
            if (commsWindow.ShowDialog() == true)
            {
                await BaseVM.Connect(commsWindow.CommPort, commsWindow.BaudRate, commsWindow.Parity, commsWindow.SingleWire);
            }
            tbConnStatusText.Text = BaseVM.MainDevice.Connected ? "Connected" : "Not connected";
            tbConnPort.Text = BaseVM.MainDevice.Connected ? BaseVM.MainDevice.CommPort : "";
        }

        private void mnuTrafficWatcher_Click(object sender, RoutedEventArgs e)
        {
            BaseVM.AppWatcher.Show();
            BaseVM.AppWatcher.Activate();
        }

        private void mnuExit_Click(object sender, RoutedEventArgs e)
        {
            Application.Current.Shutdown();
        }

        private void UpdateVerButton_Click(object sender, RoutedEventArgs e)
        {
            System.Diagnostics.Process.Start(BaseVM.AppUpdatePath);
        }
    }
}
