/*
 * Backs a WPF settings screen for a sensor: each bound ICommand runs one device operation and
 * writes the results into notifying properties that the view binds to. The settings commands show
 * a spinner, run helpers such as GetSlaveID on a pool thread through Task.Run, then post results
 * and hide the spinner once the await resumes. The Modbus commands run on the calling thread
 * instead, bracket their register reads and writes with LockComms and UnlockComms, check lengths
 * and ranges, and log each invalid value to the watcher's transaction buffer. Registers 6101 to
 * 6103 hold the connection settings; the blocks at 3000 and 1000 hold model and firmware info.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;

namespace SensorConfigurationTool.ViewModels
{
    public class SettingsVM : BaseVM
    {
        #region UI Variables

        private Visibility _slaveIDSpinnerVisibility;
        /// <summary>
        /// Shared by the get and set slave ID commands, so the spinner covers whichever of them is
        /// running.
        /// </summary>
        public Visibility SlaveIDSpinnerVisibility
        {
            get { return _slaveIDSpinnerVisibility; }
            set { _slaveIDSpinnerVisibility = value; NotifyPropertyChanged("SlaveIDSpinnerVisibility"); }
        }


        private Visibility _modelSpinnerVisibility;
        public Visibility ModelSpinnerVisibility
        {
            get { return _modelSpinnerVisibility; }
            set { _modelSpinnerVisibility = value; NotifyPropertyChanged("ModelSpinnerVisibility"); }
        }


        private Visibility _baudParitySpinnerVisibility;
        /// <summary>
        /// Shared by the baud and parity read command and both write commands.
        /// </summary>
        public Visibility BaudParitySpinnerVisibility
        {
            get { return _baudParitySpinnerVisibility; }
            set { _baudParitySpinnerVisibility = value; NotifyPropertyChanged("BaudParitySpinnerVisibility"); }
        }


        private Visibility _factoryResetSpinnerVisibility;
        public Visibility FactoryResetSpinnerVisibility
        {
            get { return _factoryResetSpinnerVisibility; }
            set { _factoryResetSpinnerVisibility = value; NotifyPropertyChanged("FactoryResetSpinnerVisibility"); }
        }

        private Visibility _modbusSpinnerVisibility;
        public Visibility ModbusSpinnerVisibility
        {
            get { return _modbusSpinnerVisibility; }
            set { _modbusSpinnerVisibility = value; NotifyPropertyChanged("ModbusSpinnerVisibility"); }
        }


        private Visibility _modbusDeviceInfoSpinnerVisibility;
        public Visibility ModbusDeviceInfoSpinnerVisibility
        {
            get { return _modbusDeviceInfoSpinnerVisibility; }
            set { _modbusDeviceInfoSpinnerVisibility = value; NotifyPropertyChanged("ModbusDeviceInfoSpinnerVisibility"); }
        }

        /// <summary>
        /// Positions in the baud and parity lists; the read command stores the device's returned
        /// values here directly, so those values act as list indices.
        /// </summary>
        private int _baudSelectedIndex;
        public int BaudSelectedIndex
        {
            get { return _baudSelectedIndex; }
            set { _baudSelectedIndex = value; NotifyPropertyChanged("BaudSelectedIndex"); }
        }

        private int _paritySelectedIndex;
        public int ParitySelectedIndex
        {
            get { return _paritySelectedIndex; }
            set { _paritySelectedIndex = value; NotifyPropertyChanged("ParitySelectedIndex"); }
        }

        private string _modelText;
        public string ModelText
        {
            get { return _modelText; }
            set { _modelText = value; NotifyPropertyChanged("ModelText"); }
        }

        private string _serialText;
        public string SerialText
        {
            get { return _serialText; }
            set { _serialText = value; NotifyPropertyChanged("SerialText"); }
        }

        private string _firmwareText;
        public string FirmwareText
        {
            get { return _firmwareText; }
            set { _firmwareText = value; NotifyPropertyChanged("FirmwareText"); }
        }

        private string _eepromText;
        public string EepromText
        {
            get { return _eepromText; }
            set { _eepromText = value; NotifyPropertyChanged("EepromText"); }
        }

        private ushort _modbusBaudRateIndex;
        /// <summary>
        /// An index, not a rate: it is written to register 6101 as stored, and a value read back is
        /// accepted only if it is below BaudRateOptions.Count.
        /// </summary>
        public ushort ModbusBaudRateIndex
        {
            get { return _modbusBaudRateIndex; }
            set { _modbusBaudRateIndex = value; NotifyPropertyChanged("ModbusBaudRateIndex"); }
        }

        private ushort _modbusParityIndex;
        public ushort ModbusParityIndex
        {
            get { return _modbusParityIndex; }
            set { _modbusParityIndex = value; NotifyPropertyChanged("ModbusParityIndex"); }
        }

        private ushort _modbusSlaveID;
        /// <summary>
        /// Slave ID held in register 6103; a read accepts 0 through 247 and rejects anything
        /// higher.
        /// </summary>
        public ushort ModbusSlaveID
        {
            get { return _modbusSlaveID; }
            set { _modbusSlaveID = value; NotifyPropertyChanged("ModbusSlaveID"); }
        }

        private int _modbusModelPartNumber;
        /// <summary>
        /// The setter raises both notifications because the Text property has no field of its own
        /// and refreshes only through this one.
        /// </summary>
        public int ModbusModelPartNumber
        {
            get { return _modbusModelPartNumber; }
            set
            {
                _modbusModelPartNumber = value;
                NotifyPropertyChanged("ModbusModelPartNumber");
                NotifyPropertyChanged("ModbusModelPartNumberText");
            }
        }
        /// <summary>
        /// Shows zero as an empty string, so the field stays blank before a read or when the device
        /// reports 0; any other value is its decimal text.
        /// </summary>
        public string ModbusModelPartNumberText
        {
            get
            {
                if (_modbusModelPartNumber != 0)
                    return _modbusModelPartNumber.ToString();
                else
                    return "";
            }
        }

        private Version _modbusModelVersion;
        /// <summary>
        /// Built from one register, with the high byte as major and the low byte as minor.
        /// </summary>
        public Version ModbusModelVersion
        {
            get { return _modbusModelVersion; }
            set { _modbusModelVersion = value; NotifyPropertyChanged("ModbusModelVersion"); }
        }

        private string _modbusModelName;
        public string ModbusModelName
        {
            get { return _modbusModelName; }
            set { _modbusModelName = value; NotifyPropertyChanged("ModbusModelName"); }
        }

        private int _modbusFirmwarePartNumber;
        public int ModbusFirmwarePartNumber
        {
            get { return _modbusFirmwarePartNumber; }
            set
            {
                _modbusFirmwarePartNumber = value;
                NotifyPropertyChanged("ModbusFirmwarePartNumber");
                NotifyPropertyChanged("ModbusFirmwarePartNumberText");
            }
        }
        public string ModbusFirmwarePartNumberText
        {
            get
            {
                if (_modbusFirmwarePartNumber != 0)
                    return _modbusFirmwarePartNumber.ToString();
                else
                    return "";
            }
        }

        private Version _modbusFirmwareVersion;
        public Version ModbusFirmwareVersion
        {
            get { return _modbusFirmwareVersion; }
            set { _modbusFirmwareVersion = value; NotifyPropertyChanged("ModbusFirmwareVersion"); }
        }

        private ushort _modbusFirmwareBuildNumber;
        /// <summary>
        /// Read from the fourth firmware register; its Text form follows the same zero-is-blank
        /// rule as the part numbers.
        /// </summary>
        public ushort ModbusFirmwareBuildNumber
        {
            get { return _modbusFirmwareBuildNumber; }
            set
            {
                _modbusFirmwareBuildNumber = value;
                NotifyPropertyChanged("ModbusFirmwareBuildNumber");
                NotifyPropertyChanged("ModbusFirmwareBuildNumberText");
            }
        }
        public string ModbusFirmwareBuildNumberText
        {
            get
            {
                if (_modbusFirmwareBuildNumber != 0)
                    return _modbusFirmwareBuildNumber.ToString();
                else
                    return "";
            }
        }
        #endregion

        #region Settings Page properties

        private int _settingsUpdateSlaveID;
        /// <summary>
        /// Slave ID edited on the settings page; starts at 1 and is replaced only by positive
        /// values read back from the device.
        /// </summary>
        public int SettingsUpdateSlaveID
        {
            get { return _settingsUpdateSlaveID; }
            set { _settingsUpdateSlaveID = value; NotifyPropertyChanged("SettingsUpdateSlaveID"); }
        }
        #endregion

        /// <summary>
        /// Sets starting values, binds each command to its handler, then hides every spinner.
        /// </summary>
        public SettingsVM()
        {
            SettingsUpdateSlaveID = 1;
            ModbusBaudRateIndex = 0;
            ModbusParityIndex = 0;
            ModbusSlaveID = 1;

            GetSettingsSlaveIDCommand = new ActionCommand(GetSettingsSlaveID);
            SetSettingsSlaveIDCommand = new ActionCommand(SetSettingsSlaveID);

            GetSettingsBaudParityCommand = new ActionCommand(GetSettingsBaudParity);
            SetSettingsBaudCommand = new ActionCommand(SetSettingsBaud);
            SetSettingsParityCommand = new ActionCommand(SetSettingsParity);


            GetSettingsModelCommand = new ActionCommand(GetSettingsModel);

            SettingsFactoryResetCommand = new ActionCommand(SettingsFactoryReset);

            GetModbusConnectionCommand = new ActionCommand(GetModbusConnection);
            SetModbusConnectionCommand = new ActionCommand(SetModbusConnection);

            GetModbusDeviceInfoCommand = new ActionCommand(GetModbusDeviceInfo);

            // Visibility's zero value is Visible, so without these lines every spinner would show
            // when the page opens.
            SlaveIDSpinnerVisibility = Visibility.Hidden;
            ModelSpinnerVisibility = Visibility.Hidden;
            BaudParitySpinnerVisibility = Visibility.Hidden;
            FactoryResetSpinnerVisibility = Visibility.Hidden;
            ModbusSpinnerVisibility = Visibility.Hidden;
            ModbusDeviceInfoSpinnerVisibility = Visibility.Hidden;
        }


        #region Settings Commands
        public ICommand GetSettingsSlaveIDCommand { get; private set; }

        /// <summary>
        /// A returned ID of zero or less leaves the field as it was, e.g. a result of 0 keeps the
        /// user's last entry on screen.
        /// </summary>
        private async void GetSettingsSlaveID()
        {
            SlaveIDSpinnerVisibility = Visibility.Visible;
            int slaveID = await Task.Run(() => GetSlaveID());
            if (slaveID > 0)
            {
                SettingsUpdateSlaveID = slaveID;
            }
            SlaveIDSpinnerVisibility = Visibility.Hidden;
        }

        public ICommand SetSettingsSlaveIDCommand { get; private set; }

        private async void SetSettingsSlaveID()
        {
            SlaveIDSpinnerVisibility = Visibility.Visible;
            // Read on the calling thread before Task.Run so the worker writes the value as it
            // stood when the command ran, even if the bound field changes during the await.
            int newSlaveID = SettingsUpdateSlaveID;
            await Task.Run(() => SetSlaveID(newSlaveID));
            // Reads back after writing so the field shows what the device now reports rather than
            // what was requested.
            int slaveID = await Task.Run(() => GetSlaveID());
            if (slaveID > 0)
            {
                SettingsUpdateSlaveID = slaveID;
            }
            SlaveIDSpinnerVisibility = Visibility.Hidden;
        }

        public ICommand GetSettingsBaudParityCommand { get; private set; }
        private async void GetSettingsBaudParity()
        {
            BaudParitySpinnerVisibility = Visibility.Visible;
            // The two reads run one after another; the baud index is posted before the parity read
            // starts.
            BaudSelectedIndex = await Task.Run(() => GetBaudRate());
            ParitySelectedIndex = await Task.Run(() => GetParity());

            BaudParitySpinnerVisibility = Visibility.Hidden;
        }

        public ICommand SetSettingsBaudCommand { get; private set; }
        private async void SetSettingsBaud()
        {
            BaudParitySpinnerVisibility = Visibility.Visible;
            // Copies the value before the worker starts, for the same reason as newSlaveID.
            int baud = BaudSelectedIndex;
            await Task.Run(() => SetBaudRate(baud));
            BaudParitySpinnerVisibility = Visibility.Hidden;
        }

        public ICommand SetSettingsParityCommand { get; private set; }
        private async void SetSettingsParity()
        {
            BaudParitySpinnerVisibility = Visibility.Visible;
            int parity = ParitySelectedIndex;
            await Task.Run(() => SetParity(parity));
            BaudParitySpinnerVisibility = Visibility.Hidden;
        }
        public ICommand GetSettingsModelCommand { get; private set; }

        private async void GetSettingsModel()
        {
            ModelSpinnerVisibility = Visibility.Visible;
            // Four reads run in sequence, each shown as soon as it returns; model and serial
            // appear as decimal text, and unlike the Modbus part numbers a zero shows as "0", not
            // blank.
            int model = await Task.Run(() => GetModel());
            ModelText = model.ToString();

            int serial = await Task.Run(() => GetSerial());
            SerialText = serial.ToString();

            FirmwareText = await Task.Run(() => GetFirmwareVersion());

            EepromText = await Task.Run(() => GetEEPVersion());


            ModelSpinnerVisibility = Visibility.Hidden;

        }

        public ICommand SettingsFactoryResetCommand { get; private set; }

        private async void SettingsFactoryReset()
        {
            FactoryResetSpinnerVisibility = Visibility.Visible;
            // No read-back follows the reset, so fields on the page keep whatever they last
            // showed.
            await Task.Run(() => FactoryReset());
            FactoryResetSpinnerVisibility = Visibility.Hidden;
        }
        #endregion

        #region Modbus

        public ICommand GetModbusConnectionCommand { get; private set; }
        /// <summary>
        /// Runs without Task.Run, so the caller waits for the device; if LockComms returns false
        /// nothing is read or unlocked and only the spinner is reset.
        /// </summary>
        public void GetModbusConnection()
        {
            ModbusSpinnerVisibility = Visibility.Visible;
            if (LockComms("Read Connection Settings.", false, 0))
            {
                // Three registers from 6101, addressed to SlaveID: baud index, parity index, slave
                // ID.
                var buffer = _mainDevice.Modbus_ReadRegisters(SlaveID, 6101, 3, false, 0, false);

                // A shorter reply ends in a single failure status and leaves all three properties
                // unchanged.
                if (buffer.Count >= 3)
                {
                    // Each value is checked on its own, so a bad one is logged and skipped while
                    // valid ones are still stored; e.g. {1, 9, 5} with three parity options stores
                    // baud 1 and slave 5 and ends in the error status.
                    bool isError = false;
                    
                    
                    // A null option list rejects the value just as an out-of-range one would.
                    if (BaudRateOptions != null && buffer[0] < BaudRateOptions.Count)
                    {
                        ModbusBaudRateIndex = buffer[0];
                       
                    }
                    else
                    {
                        _appWatcher.TransactionBuffer.Add("Connection Settings read: Invalid Baud Rate.");
                        isError = true;
                    }

                    if (ParityOptions != null && buffer[1] < ParityOptions.Count)
                    {
                        ModbusParityIndex = buffer[1];
                    }
                    else
                    {
                        _appWatcher.TransactionBuffer.Add("Connection Settings read: Invalid Parity.");
                        isError = true;
                    }

                    // 248 and above are rejected, so 0 through 247 pass, including 0.
                    if (buffer[2] < 248)
                    {
                        ModbusSlaveID = buffer[2];
                    }
                    else
                    {
                        _appWatcher.TransactionBuffer.Add("Connection Settings read: Invalid Modbus Slave ID.");
                        isError = true;
                    }


                    // On this path UnlockComms runs once, after all three checks, with a status
                    // that reflects whether any of them failed.
                    if (isError)
                    {
                        UnlockComms("Connection Settings read returned invalid value(s).", DisplayStatus.Error, true);
                    }
                    else
                    {
                        UnlockComms("Connection Settings read succeeded.", DisplayStatus.Success, true);
                    }
                }
                else
                {
                    UnlockComms("Connection Settings read failed.", DisplayStatus.Error, true);
                }

            }
            ModbusSpinnerVisibility = Visibility.Hidden;
        }

        public ICommand SetModbusConnectionCommand { get; private set; }
        /// <summary>
        /// Writes the same three-register layout GetModbusConnection reads, in the same order; the
        /// request goes to SlaveID while the third register carries ModbusSlaveID, so the two can
        /// differ.
        /// </summary>
        private void SetModbusConnection()
        {
            ModbusSpinnerVisibility = Visibility.Visible;
            if (LockComms("Write Connection Settings.", false, 0))
            {
                var buffer = new List<ushort>();
                buffer.Add(ModbusBaudRateIndex);
                buffer.Add(ModbusParityIndex);
                buffer.Add(ModbusSlaveID);

                // The status shown depends only on the bool returned by the write.
                if (_mainDevice.Modbus_WriteRegisters(SlaveID, 6101, buffer))
                {
                    UnlockComms("Connection Settings write succeeded.", DisplayStatus.Success, true);
                }
                else
                {
                    UnlockComms("Connection Settings write failed.", DisplayStatus.Error, true);
                }
            }
            ModbusSpinnerVisibility = Visibility.Hidden;
        }

        public ICommand GetModbusDeviceInfoCommand { get; private set; }
        private void GetModbusDeviceInfo()
        {
            ModbusDeviceInfoSpinnerVisibility = Visibility.Visible;
            if (LockComms("Read Device Info.", false, 0))
            {
                bool isError = false;
                // Nineteen registers from 3000: two for the part number, one for the version,
                // sixteen for the name.
                var buffer = _mainDevice.Modbus_ReadRegisters(SlaveID, 3000, 19, false, 0, false);

                if (buffer.Count >= 19)
                {
                    // The first register fills the upper 16 bits: {0x0001, 0x2345} gives
                    // 0x00012345, or 74565.
                    ModbusModelPartNumber = Convert.ToInt32((buffer[0] << 16) | buffer[1]);
                    // High byte is major and low byte minor: 0x0203 gives version 2.3.
                    ModbusModelVersion = new Version(buffer[2] >> 8, buffer[2] & 0xff);
                    // Each of the 16 name registers yields two ASCII bytes, high byte first, so
                    // 0x4142 becomes "AB".
                    var model = new byte[32];
                    for (var i = 0; i < 16; i++)
                    {
                        model[i * 2] = Convert.ToByte((buffer[i + 3] >> 8) & 0xff);
                        model[i * 2 + 1] = Convert.ToByte((buffer[i + 3]) & 0xff);
                    }

                    // All 32 bytes are decoded, so any padding bytes the device sends stay in the
                    // string.
                    ModbusModelName = Encoding.ASCII.GetString(model, 0, model.Length);
                }
                else
                {
                    _appWatcher.TransactionBuffer.Add("Device Info read: Failed to read Model Info.");
                    isError = true;
                    UnlockComms("Device Info read failed.", DisplayStatus.Error, true);
                }

                // The firmware read runs whether or not the model read succeeded, so a failure in
                // one block does not stop the other.
                buffer = _mainDevice.Modbus_ReadRegisters(SlaveID, 1000, 4, false, 0, true);

                if (buffer.Count >= 4)
                {
                    // Same packing as the model part number: first register high, second low, with
                    // the version split into major and minor bytes.
                    ModbusFirmwarePartNumber = Convert.ToInt32((buffer[0] << 16) | buffer[1]);
                    ModbusFirmwareVersion = new Version(buffer[2] >> 8, buffer[2] & 0xff);
                    ModbusFirmwareBuildNumber = buffer[3];

                }
                else
                {
                    _appWatcher.TransactionBuffer.Add("Device Info read: Failed to read Firmware Info.");
                    isError = true;
                }

                // Reports one overall status after both blocks, treating a failure in either block
                // as an error.
                if (isError)
                {
                    UnlockComms("Device Info read returned invalid value(s).", DisplayStatus.Error, true);
                }
                else
                {
                    UnlockComms("Device Info read succeeded.", DisplayStatus.Success, true);
                }
            }
            // Reset even when LockComms returned false, so the spinner never stays visible after
            // this method returns.
            ModbusDeviceInfoSpinnerVisibility = Visibility.Hidden;
        }
        #endregion
    }
}
