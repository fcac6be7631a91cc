/*
 * Shared static state and logic for the WPF view models of a sensor configuration tool. It holds
 * one device object for all serial and Modbus traffic, plus the UI-bound flags for tabs, the
 * progress bar and status text, and one sensor view model per selectable sensor type. The static
 * constructor builds all of this once, restores the saved port settings and fills the model-number
 * lookup. Every device operation follows one pattern: LockComms, then the blocking device call on
 * a worker thread through Task.Run, then UnlockComms with a status message. That last step updates
 * the status text, the progress indicators and the shared transaction log. Static setters raise
 * StaticPropertyChanged so that WPF bindings to static properties refresh.
 */
using Banner.Comm;
using SharpRaven;
using SharpRaven.Data;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.IO.Ports;
using System.Media;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using System.Xml.Serialization;
using Properties = SensorConfigurationTool.Properties;

namespace SensorConfigurationTool.ViewModels
{
    /// <summary>
    /// All state that matters is static, so every derived view model sees the same device, locks
    /// and UI flags. Only PropertyChanged is per instance.
    /// </summary>
    public class BaseVM : INotifyPropertyChanged
    {
        #region Enums
        /// <summary>
        /// Only Success and Error change ProgIndicatorLight's idle color; Info and Warning both
        /// fall through to silver. Error also plays the asterisk sound wherever a status is shown
        /// on the main window.
        /// </summary>
        public enum DisplayStatus
        {
            Success,
            Info,
            Warning,
            Error
        }

        /// <summary>
        /// The Description text is the display label for each member. SensorModel writes the
        /// namespace-level SensorConfigurationTool.DeviceType, not this nested enum, so the two
        /// must be told apart when reading type checks.
        /// </summary>
        public enum DeviceType
        {
            [Description("Temp & Humidity")]
            TempHumidity,
            [Description("Vibration")]
            Vibration,
            [Description("GPS")]
            GPS,
            [Description("Ultrasonic")]
            Ultrasonic,
            [Description("T-GAGE")]
            TGAGE,
            [Description("None")]
            None
        }

        /// <summary>
        /// Every member has an explicit value and the values are not contiguous (0x0007 is followed
        /// by 0x0018). Convert between a register value and this enum by value, never by position
        /// in the list.
        /// </summary>
        public enum VibInputSelection
        {
            [Description("Z RMS Velocity in Inches")]
            VIB_Z_RMS_VEL_INCH = 0x0000,

            [Description("Z Peak Velocity in Inches")]
            VIB_Z_PEAK_VEL_INCH = 0x0001,

            [Description("Z Peak Frequency")]
            VIB_Z_PEAK_FREQ = 0x0002,

            [Description("Z RMS Acceleration")]
            VIB_Z_RMS_ACC = 0x0003,

            [Description("Z Peak Acceleration")]
            VIB_Z_PEAK_ACC = 0x0004,

            [Description("Z Crest Acceleration")]
            VIB_Z_CREST_ACC = 0x0005,

            [Description("Z RMS Velocity in MM")]
            VIB_Z_RMS_VEL_MM = 0x0006,

            [Description("Z Peak Velocity in MM")]
            VIB_Z_PEAK_VEL_MM = 0x0007,

            [Description("Z Kurtosis Acceleration")]
            VIB_Z_KURT_ACC = 0x0018,

            [Description("Z High Frequency RMS")]
            VIB_Z_HI_FREQ_RMS = 0x0019,

            [Description("X RMS Velocity in Inches")]
            VIB_X_RMS_VEL_INCH = 0x0040,

            [Description("X Peak Velocity in Inches")]
            VIB_X_PEAK_VEL_INCH = 0x0041,

            [Description("X Peak Frequency")]
            VIB_X_PEAK_FREQ = 0x0042,

            [Description("X RMS Acceleration")]
            VIB_X_RMS_ACC = 0x0043,

            [Description("X Peak Acceleration")]
            VIB_X_PEAK_ACC = 0x0044,

            [Description("X Crest Acceleration")]
            VIB_X_CREST_ACC = 0x0045,

            [Description("X RMS Velocity in MM")]
            VIB_X_RMS_VEL_MM = 0x0046,

            [Description("X Peak Velocity in MM")]
            VIB_X_PEAK_VEL_MM = 0x0047,

            [Description("X Kurtosis Acceleration")]
            VIB_X_KURT_ACC = 0x0048,

            [Description("X High Frequency RMS")]
            VIB_X_HI_FREQ_RMS = 0x0049,

            [Description("Temperature in Celsius")]
            VIB_THERM_C = 0x00C0,

            [Description("Temperature in Fahrenheit")]
            VIB_THERM_F = 0x00C1
        }
        #endregion

        #region Properties
        /// <summary>
        /// A single device instance is shared by every view model and every comms method here. The
        /// static constructor creates it, and the getter below hands out the same reference.
        /// </summary>
        public static BannerWirelessDevice _mainDevice;
        public static BannerWirelessDevice MainDevice { get { return _mainDevice; } }

        /// <summary>
        /// This is written only through UsingComms, which LockComms and UnlockComms set while
        /// holding _commsLock.
        /// </summary>
        private static bool _usingComms;
        /// <summary>
        /// This property is used so that when the app is talking to the device via wireless comms,
        /// the user cant do anything else to use the comms.
        /// </summary>
        public static bool UsingComms
        {
            get
            {
                return _usingComms;
            }
            set
            {
                _usingComms = value;
                // The bar spins only while no fixed count is running and some lock is held. For
                // example, _progBarValue = -1 with comms locked gives true, while _progBarValue =
                // 0 (a counted operation) gives false.
                ProgBarIndeterminate = _progBarValue == -1 && (_usingComms || _usingAppGeneric);
            }
        }

        /// <summary>
        /// The comms lock and the app-generic lock are separate objects and flags, so an
        /// app-generic operation can hold its lock while comms are locked, and the reverse.
        /// </summary>
        private static object _commsLock = new object();
        private static object _appGenericLock = new object();
        private static bool _usingAppGeneric = false;
        /// <summary>
        /// This property is used so that when the app is interacting with itself, there is also visual
        /// notification on the status within the app.  This is intended for use without wireless comms.
        /// </summary>
        public static bool UsingAppGeneric
        {
            get
            {
                return _usingAppGeneric;
            }
            set
            {
                _usingAppGeneric = value;
                ProgBarIndeterminate = _progBarValue == -1 && (_usingComms || _usingAppGeneric);
            }
        }

        /// <summary>
        /// Defaults to 1 and is reset to 1 in the static constructor. It is the address used by
        /// every Modbus read below, so Connect and the scans overwrite it before model reads.
        /// </summary>
        private static int _slaveID = 1;
        public static int SlaveID
        {
            get { return _slaveID; }
            set { _slaveID = value; NotifyStaticPropertyChanged(nameof(SlaveID)); }
        }

        /// <summary>
        /// Polls the progress value while a counted operation runs. MaxProgBarValue turns it on and
        /// off.
        /// </summary>
        private static DispatcherTimer _progBarUpdateTimer;
        protected static TransactionWatcher _appWatcher;
        public static TransactionWatcher AppWatcher { get { return _appWatcher; } }

        private static int _maxProgBarValue;
        public static int MaxProgBarValue
        {
            get { return _maxProgBarValue; }
            private set
            {
                // Zero means "no counted operation". The stored maximum becomes 10 so the bar
                // keeps a nonzero range, and the 50 ms poll stops. For example, LockComms(..., 25)
                // stores 25 and starts the poll; UnlockComms later passes 0, which stores 10 and
                // stops it.
                _maxProgBarValue = (value == 0) ? 10 : value;
                _progBarUpdateTimer.IsEnabled = value != 0;
                NotifyStaticPropertyChanged(nameof(MaxProgBarValue));
            }
        }

        /// <summary>
        /// -1 marks "no counted operation running". Any other value only flags that one is running,
        /// because the getter reports the device's own operation count instead of this field.
        /// </summary>
        private static int _progBarValue = -1; //5, 10, 25, 35, 50, 55, 60, 65, 80, 90, 100
        public static int ProgBarValue
        {
            get
            {
                // While idle the bar shows 0. Otherwise it shows _mainDevice.NumberOfOperations,
                // so progress is whatever the device object has counted, re-read on each timer
                // tick.
                if (_progBarValue == -1)
                    return 0;
                else
                    return _mainDevice.NumberOfOperations;
            }
            private set
            {
                _progBarValue = value;
                NotifyStaticPropertyChanged(nameof(ProgBarValue));
            }
        }

        /// <summary>
        /// The getter reads straight from the device's current bootloader. The setter ignores the
        /// value and only raises the change notification, so assigning anything makes bindings
        /// re-read the size.
        /// </summary>
        public static int FirmwareSize
        {
            get { return _mainDevice.CurrentBootloader.FirmwareSize; }
            set { NotifyStaticPropertyChanged(nameof(FirmwareSize)); }
        }

        /// <summary>
        /// The backing field is nullable, but the getter folds null to false, so bindings only ever
        /// see true or false.
        /// </summary>
        private static bool? _progBarIndeterminate = false;
        public static bool ProgBarIndeterminate
        {
            get
            {
                return (((_progBarIndeterminate) ?? false));
            }
            set
            {
                _progBarIndeterminate = value;
                NotifyStaticPropertyChanged(nameof(ProgBarIndeterminate));
                NotifyStaticPropertyChanged(nameof(ProgIndicatorLight));
            }
        }

        /// <summary>
        /// Colors are chosen in priority order: a spinning bar, then a counted operation in
        /// progress (both give the same highlight brush), then the last result status (Success is
        /// green, Error is red, anything else silver). Only the ProgBarIndeterminate setter raises
        /// the change for this property, which is why UnlockComms records the status before it
        /// touches ProgBarIndeterminate.
        /// </summary>
        public static Brush ProgIndicatorLight
        {
            get
            {
                if (_progBarIndeterminate != null && _progBarIndeterminate == true)
                {
                    var converter = new BrushConverter();
                    return (Brush)converter.ConvertFrom("#ffe17f");
                }
                else if (_progBarIndeterminate != null && _progBarIndeterminate == false && _progBarValue != -1)
                {
                    var converter = new BrushConverter();
                    return (Brush)converter.ConvertFrom("#ffe17f");
                }
                else if (_lastAppResultStatus == DisplayStatus.Success)
                    return new SolidColorBrush(Colors.ForestGreen);
                else if (_lastAppResultStatus == DisplayStatus.Error)
                    return new SolidColorBrush(Colors.Red);
                else
                    return new SolidColorBrush(Colors.Silver);
            }
        }

        /// <summary>
        /// Every assignment also starts the one-second fade indication, even when the text is
        /// unchanged or empty.
        /// </summary>
        private static string _lastAppResultString = "";
        public static String LastAppResultString
        {
            get
            {
                return _lastAppResultString;
            }
            set
            {
                _lastAppResultString = value;
                StatusTextFadeOutIndicator = true;
                NotifyStaticPropertyChanged(nameof(LastAppResultString));
            }
        }
        /// <summary>
        /// This field raises no change of its own. Writers set it next to LastAppResultString, and
        /// it reaches the UI only through ProgIndicatorLight's next notification.
        /// </summary>
        protected static DisplayStatus _lastAppResultStatus = DisplayStatus.Info;

        /// <summary>
        /// True from the moment a status text is set until the next one-second tick of
        /// _statusTextUpdateTimer, which sets it back to false.
        /// </summary>
        private static bool _statusTextFadeOutIndicator = false;
        private static DispatcherTimer _statusTextUpdateTimer;
        public static bool StatusTextFadeOutIndicator
        {
            get
            {
                return _statusTextFadeOutIndicator;
            }
            set
            {
                // Starting dereferences the timer, so this must not run before the static
                // constructor has created it. No status text is set before that point in the
                // constructor.
                if (value == true)
                    _statusTextUpdateTimer.Start();
                _statusTextFadeOutIndicator = value;
                NotifyStaticPropertyChanged(nameof(StatusTextFadeOutIndicator));
            }
        }


        /// <summary>
        /// Keys are part numbers the device object reports through its callback; values are minimum
        /// timeouts in milliseconds. The constructor's callback only ever raises CommsTimeout to
        /// these values, never lowers it.
        /// </summary>
        private static Dictionary<int, int> _nonStandardCommsTimeouts = new Dictionary<int, int>
        {
            { 230093, 1500 } // creates a minimum comms timeout when these models are connected.
        };
        /// <summary>
        /// This is the user-chosen timeout in milliseconds. Connect and the scans copy it into the
        /// device; ConnectBypass temporarily replaces the device's timeout with its own value.
        /// </summary>
        private static int _commsTimeout = 500;
        public static int CommsTimeout
        {
            get
            {
                return _commsTimeout;
            }
            set
            {
                _commsTimeout = value;
                // The device may not exist yet when this setter first runs, so the push to the
                // device is skipped until it does.
                if (_mainDevice != null)
                    _mainDevice.TimeOut = value;
                NotifyStaticPropertyChanged(nameof(CommsTimeout));
            }
        }
        /// <summary>
        /// Default retry count, mirrored into the device on every set. The scans and ConnectBypass
        /// use 1 retry on the device for their probes instead.
        /// </summary>
        private static int _commsRetry = 15;
        public static int CommsRetry
        {
            get
            {
                return _commsRetry;
            }
            set
            {
                _commsRetry = value;
                if (_mainDevice != null)
                    _mainDevice.Retries = value;
                NotifyStaticPropertyChanged(nameof(CommsRetry));
            }
        }
        private static bool _advancedOptions = false;
        /// <summary>
        /// ShowTabs runs on every change, so the reprogram tab appears or disappears immediately
        /// for the sensor types that allow it.
        /// </summary>
        public static bool AdvancedOptions
        {
            get { return _advancedOptions; }
            set
            {
                _advancedOptions = value;
                ShowTabs();
                NotifyStaticPropertyChanged(nameof(AdvancedOptions));
            }
        }

        /// <summary>
        /// Written by ShowTabs: true only when a sensor type other than None and the one at index 4
        /// is selected.
        /// </summary>
        private static bool _showAdvancedOptionsBox = false;
        public static bool ShowAdvancedOptionsBox
        {
            get { return _showAdvancedOptionsBox; }
            set { _showAdvancedOptionsBox = value; NotifyStaticPropertyChanged(nameof(ShowAdvancedOptionsBox)); }
        }

        private static string _mainApplicationVersion;
        public static string MainApplicationVersion
        {
            get { return _mainApplicationVersion; }
            set { _mainApplicationVersion = value; NotifyStaticPropertyChanged(nameof(MainApplicationVersion)); }
        }

        /// <summary>
        /// Filled in the static constructor with the three supported rates. The scan in
        /// FindAllSensorsWrapper keeps its own copy of the list.
        /// </summary>
        private static List<int> _baudRateOptions;
        public static List<int> BaudRateOptions
        {
            get { return _baudRateOptions; }
            set { _baudRateOptions = value; NotifyStaticPropertyChanged(nameof(BaudRateOptions)); }
        }
        private static List<Parity> _parityOptions;
        public static List<Parity> ParityOptions
        {
            get { return _parityOptions; }
            set { _parityOptions = value; NotifyStaticPropertyChanged(nameof(ParityOptions)); }
        }

        private static SensorVM _currentSensorVM;
        public static SensorVM CurrentSensorVM
        {
            get { return _currentSensorVM; }
            set { _currentSensorVM = value; NotifyStaticPropertyChanged(nameof(CurrentSensorVM)); }
        }

        private static SettingsVM _currentSettingsVM;
        public static SettingsVM CurrentSettingsVM
        {
            get { return _currentSettingsVM; }
            set { _currentSettingsVM = value; NotifyStaticPropertyChanged(nameof(CurrentSettingsVM)); }
        }

        /// <summary>
        /// Per-user application-data folder built from the resource names. The static constructor
        /// creates this folder and its parent before anything else runs.
        /// </summary>
        private static string _userResourcePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\" + Properties.Resources.CompanyName + @"\" + Properties.Resources.ProductName;
        public static string AppUpdatePath = "http://www.vendor.example/software";
        #endregion Properties

        #region TabVisibilityProperties

        // visibility for the differnt page based on what type of device is connected
        private static Visibility _tabSensorVisibile = Visibility.Collapsed;
        /// <summary>
        /// Every tab starts collapsed. ShowTabs sets them from the selected device type after each
        /// selection or AdvancedOptions change.
        /// </summary>
        public static Visibility TabSensorVisible
        {
            get { return _tabSensorVisibile; }
            set { _tabSensorVisibile = value; NotifyStaticPropertyChanged(nameof(TabSensorVisible)); }
        }

        private static Visibility _tabReprogramVisible = Visibility.Collapsed;
        public static Visibility TabReprogramVisible
        {
            get { return _tabReprogramVisible; }
            set { _tabReprogramVisible = value; NotifyStaticPropertyChanged(nameof(TabReprogramVisible)); }
        }

        private static Visibility _tabSettingsVisible = Visibility.Collapsed;
        public static Visibility TabSettingsVisible
        {
            get { return _tabSettingsVisible; }
            set { _tabSettingsVisible = value; NotifyStaticPropertyChanged(nameof(TabSettingsVisible)); }
        }

        private static Visibility _bannerBusSettingsVisible = Visibility.Collapsed;
        public static Visibility BannerBusSettingsVisible
        {
            get { return _bannerBusSettingsVisible; }
            set { _bannerBusSettingsVisible = value; NotifyStaticPropertyChanged(nameof(BannerBusSettingsVisible)); }
        }

        private static Visibility _modbusSettingsVisible = Visibility.Collapsed;
        public static Visibility ModbusSettingsVisible
        {
            get { return _modbusSettingsVisible; }
            set { _modbusSettingsVisible = value; NotifyStaticPropertyChanged(nameof(ModbusSettingsVisible)); }
        }

        private static Visibility _tabRegViewVisible = Visibility.Collapsed;
        public static Visibility TabRegViewVisible
        {
            get { return _tabRegViewVisible; }
            set { _tabRegViewVisible = value; NotifyStaticPropertyChanged(nameof(TabRegViewVisible)); }
        }

        /// <summary>
        /// ShowTabs sets this to true when no sensor type is selected, so the view can move to the
        /// selection tab.
        /// </summary>
        private static bool _tabSelectSensorSelected = false;
        public static bool TabSelectSensorSelected
        {
            get { return _tabSelectSensorSelected; }
            set { _tabSelectSensorSelected = value; NotifyStaticPropertyChanged(nameof(TabSelectSensorSelected)); }
        }
        #endregion childVisibility

        #region
        //connected menu items

        private static bool _connectMenuEnabled = true;
        /// <summary>
        /// ConnectBypass turns this off while its bridge connection runs and turns it back on at
        /// the end.
        /// </summary>
        public static bool ConnectMenuEnabled
        {
            get
            {
                return _connectMenuEnabled;
            }
            set
            {
                _connectMenuEnabled = value;
                NotifyStaticPropertyChanged(nameof(ConnectMenuEnabled));
            }
        }

        /// <summary>
        /// Label shown for a connection made through ConnectBypass.
        /// </summary>
        private static string _otherConnectionText = "";
        public static string OtherConnectionText
        {
            get
            {
                return _otherConnectionText;
            }
            set
            {
                _otherConnectionText = value;
                NotifyStaticPropertyChanged(nameof(OtherConnectionText));
            }
        }
        #endregion


        #region Sensor Model Selection

        /// <summary>
        /// The first list adds a placeholder at index 0; the second is the same names without it.
        /// Positions in the second list are used as keys in ModelToSensorVM and as values in
        /// _deviceNamesByModelNum, and the same strings are matched in SensorModel's switch, so
        /// renaming or reordering one needs all of these updated together.
        /// </summary>
        public static readonly string[] _sensorModelOptionsInit = { "Please Select", "Temp & Humidity Sensor", "Vibration Sensor", "GPS Sensor", "Ultrasonic Sensor", "T-GAGE Sensor" };
        public static readonly string[] _sensorModelOptionsSelected = { "Temp & Humidity Sensor", "Vibration Sensor", "GPS Sensor", "Ultrasonic Sensor", "T-GAGE Sensor" };
        /// <summary>
        /// Starts with the placeholder list. SensorModel swaps in the list without the placeholder
        /// once a real model is chosen, so the placeholder cannot be picked again.
        /// </summary>
        public static string[] _sensorModelOptions = _sensorModelOptionsInit;
        public static string[] SensorModelOptions
        {
            get
            {
                return _sensorModelOptions;
            }
            set
            {
                _sensorModelOptions = value;
                NotifyStaticPropertyChanged(nameof(SensorModelOptions));
            }
        }
        /// <summary>
        /// Keyed by the display strings in _sensorModelOptionsSelected, one view model instance per
        /// sensor type, built once in the static constructor.
        /// </summary>
        private static Dictionary<String, SensorVM> _modelToSensorVM;
        public static Dictionary<String, SensorVM> ModelToSensorVM
        {
            get
            {
                return _modelToSensorVM;
            }
            set
            {
                _modelToSensorVM = value;
                NotifyStaticPropertyChanged(nameof(ModelToSensorVM));
            }
        }
        private static string _sensorModel;
        public static string SensorModel
        {
            get { return _sensorModel; }
            set
            {
                // Any value other than the placeholder swaps the option list, including a string
                // that matches no sensor. Nothing in this setter ever brings the placeholder list
                // back.
                if (value != "Please Select")
                {
                    SensorModelOptions = _sensorModelOptionsSelected;
                }
                // A selection event goes to Sentry only when an earlier non-empty choice is
                // replaced by a different one. The first assignment in the static constructor
                // (earlier value null) and reselecting the same model send nothing.
                if (!String.IsNullOrEmpty(_sensorModel) && _sensorModel != value)
                {
                    SendSentryEvent("Sensor Type selection changed",
                                    new Dictionary<string, string>
                                    {
                                        { "SensorType_Old", _sensorModel },
                                        { "SensorType_New", value}
                                    },
                                    ErrorLevel.Info);
                }
                _sensorModel = value;

                // The placeholder and unknown strings leave CurrentSensorVM as it was, while the
                // switch below still sets the device type to None.
                if (ModelToSensorVM.ContainsKey(value))
                    CurrentSensorVM = ModelToSensorVM[value];

                // Each case must match an entry of _sensorModelOptionsSelected exactly. Any other
                // string becomes DeviceType.None, which ShowTabs treats as "no sensor".
                switch (value)
                {
                    case "Temp & Humidity Sensor":
                        _mainDevice.DeviceType = SensorConfigurationTool.DeviceType.TempHumidity;
                        break;
                    case "Vibration Sensor":
                        _mainDevice.DeviceType = SensorConfigurationTool.DeviceType.Vibration;
                        break;
                    case "GPS Sensor":
                        _mainDevice.DeviceType = SensorConfigurationTool.DeviceType.GPS;
                        break;
                    case "Ultrasonic Sensor":
                        _mainDevice.DeviceType = SensorConfigurationTool.DeviceType.Ultrasonic;
                        break;
                    case "T-GAGE Sensor":
                        _mainDevice.DeviceType = SensorConfigurationTool.DeviceType.TGAGE;
                        break;
                    default:
                        _mainDevice.DeviceType = SensorConfigurationTool.DeviceType.None;
                        break;
                }
                // This runs after DeviceType is written because ShowTabs reads the device type to
                // decide which tabs to show.
                ShowTabs();

                NotifyStaticPropertyChanged(nameof(SensorModel));
            }
        }
        #endregion Sensor Model Selection

        /// <summary>
        /// Maps a model number read from the device to a display name from
        /// _sensorModelOptionsSelected. Connect, ConnectBypass and both scans look names up here,
        /// and an unknown number keeps the current selection.
        /// </summary>
        public static Dictionary<int, string> _deviceNamesByModelNum = new Dictionary<int, string>();

        #region Classes

        /// <summary>
        /// One client is shared by both Sentry helpers. Tags live on the client, not the event,
        /// which is why each helper clears them before adding its own.
        /// </summary>
        protected static SharpRaven.RavenClient ravenClient = new SharpRaven.RavenClient("https://PUBLIC_KEY@sentry.io/PROJECT_ID");
        #endregion

        #region Functions
        /// <summary>
        /// The order matters here. The device and ModelToSensorVM must exist before SensorModel is
        /// assigned, because its setter reads both. _progBarUpdateTimer must exist before
        /// MaxProgBarValue is set, because that setter dereferences the timer. The watcher must
        /// exist before AddToAppWatcher and before its buffer is handed to the device.
        /// </summary>
        static BaseVM()//Called once when the baseVM is first accessed.
        {
            // CreateDirectory does nothing when a folder already exists, so this is harmless on
            // every start.
            Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\" + Properties.Resources.CompanyName);

            Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\" + Properties.Resources.CompanyName + @"\" + Properties.Resources.ProductName);

            // The device starts with slave ID 40 and is given a callback that receives the part
            // number. For a part in _nonStandardCommsTimeouts, the callback raises CommsTimeout to
            // at least the listed value: with the default 500 and part 230093, the timeout becomes
            // max(500, 1500) = 1500, while a user value of 2000 stays 2000.
            _mainDevice = new BannerWirelessDevice(40, (partNumber) => //create the device with a default slave ID.
            {
                if (_nonStandardCommsTimeouts.ContainsKey(partNumber))
                {
                    CommsTimeout = Math.Max(_commsTimeout, _nonStandardCommsTimeouts[partNumber]);
                }
            });

            // Built before SensorModel is assigned below, because the setter calls
            // ModelToSensorVM.ContainsKey.
            ModelToSensorVM = new Dictionary<string, SensorVM>
            {
                { _sensorModelOptionsSelected[0],  new TempHumidityVM() },
                { _sensorModelOptionsSelected[1],  new VibrationVM()    },
                { _sensorModelOptionsSelected[2],  new GPSVM()          },
                { _sensorModelOptionsSelected[3],  new UltrasonicVM()   },
                { _sensorModelOptionsSelected[4],  new T_GAGEVM()       }
            };


            // Selecting the placeholder sets the device type to None and runs ShowTabs. Because
            // the earlier value is still null, no Sentry event is sent.
            SensorModelOptions = _sensorModelOptionsInit;
            //make sure the value started in the UI box is one of the above option available to it
            SensorModel = SensorModelOptions[0];
            // Builds the ICommand properties so bindings find them on first access.
            SettingsPageInit();


            CurrentSettingsVM = new SettingsVM();
            TabSensorVisible = Visibility.Collapsed;
            TabSettingsVisible = Visibility.Collapsed;
            TabRegViewVisible = Visibility.Collapsed;
            UsingComms = false;
            SlaveID = 1;
            // Indexes of the device's baud rate and parity settings.
            BaudRateOptions = new List<int> { 9600, 19200, 38400 };
            ParityOptions = new List<Parity> { Parity.None, Parity.Odd, Parity.Even };
            // One-shot timer for the status fade: LastAppResultString starts it, and its tick
            // clears the flag and stops it.
            _statusTextUpdateTimer = new DispatcherTimer();
            _statusTextUpdateTimer.IsEnabled = false;
            _statusTextUpdateTimer.Interval = new TimeSpan(0, 0, 1);
            _statusTextUpdateTimer.Tick += _statusTextUpdateTimer_Tick;
            // DataBind priority with a 50 ms interval. The timer only re-raises ProgBarValue so
            // the getter re-reads the device's operation count, and it stays off until
            // MaxProgBarValue enables it.
            _progBarUpdateTimer = new DispatcherTimer(DispatcherPriority.DataBind) { Interval = new TimeSpan(0, 0, 0, 0, 50), IsEnabled = false };
            _progBarUpdateTimer.Tick += ProgressBarUpdateTimer_Tick;
            _appWatcher = new TransactionWatcher();
            AddToAppWatcher("Application Watcher Initialized", DisplayStatus.Info, false);
            // The device writes its comms traffic into the same buffer as the app messages, so the
            // transaction log shows both in order.
            _mainDevice.CommsBuffer = _appWatcher.TransactionBuffer;
            // Zero stores 10 as the maximum and disables the progress poll until a counted
            // operation starts.
            MaxProgBarValue = 0;

            // Saved settings are applied only when present; an empty port, a zero baud rate or an
            // empty parity leaves the device's own default in place.
            if (!String.IsNullOrWhiteSpace(Properties.Settings.Default.CommPort))
                _mainDevice.CommPort = Properties.Settings.Default.CommPort;
            if (Properties.Settings.Default.BaudRate != 0)
                _mainDevice.BaudRate = Properties.Settings.Default.BaudRate;
            if (!String.IsNullOrWhiteSpace(Properties.Settings.Default.Parity))
                _mainDevice.Parity = (Parity)Enum.Parse(typeof(Parity), Properties.Settings.Default.Parity, true);
            // Single-wire mode is a plain bool setting, so it is always applied, even when false.
            _mainDevice.SingleWire = Properties.Settings.Default.SingleWire;
            Version ver = Assembly.GetExecutingAssembly().GetName().Version;
            MainApplicationVersion = ver.Major.ToString() + "." + ver.Minor.ToString() + "." + ver.Build.ToString();

            // The lookup is filled with Dictionary.Add, which throws on a repeated key, so it must
            // run only once. Running it here in the static constructor guarantees that.
            LoadModelNumberDeviceTypeDic();

        }

        public BaseVM()
        {
        }

        /// <summary>
        /// Connects to the device through a DXM bridge using the given Slave ID, reads its model number
        /// and selects the matching sensor type.
        /// It updates the main UI device connection label.
        /// </summary>
        /// <param name="owner">The main UI window: passed so the progress bar, within the connecting window has a refrence to the point that it should cover</param>
        /// <param name="slaveID">The Slave ID of the device behind the bridge</param>
        public async static void ConnectBypass(Window owner, int slaveID)
        {
            // The connection type is switched to the bridge before any read. The timeout of 120000
            // ms (two minutes) with one retry stays on the device until something else sets it;
            // Connect, for example, copies CommsTimeout back.
            _mainDevice.Connection = Comms.ConnectionType.FromDXM;
            bool done = false;//Holder for status.
            string connectMessage = "Failed to Connect";//Holder for status
            _mainDevice.TimeOut = 120000;//A ridiculously long timeout encase of a bridge conncetion that requires RSSI preparation.
            _mainDevice.Retries = 1;
            SlaveID = slaveID;
            ConnectMenuEnabled = false;
            // Connected is set to true first because LockComms with connecting = false refuses
            // when the device is not connected. The real result is written back from done
            // afterwards.
            _mainDevice.Connected = true;
            if (LockComms("Connect - Connect via DXM Tool", false, 0))
            {
                // The probe reads one register at address 1 of the given slave only to see whether
                // anything answers; any returned word counts as reachable.
                var readSlaveID = await Task.Run(() =>
                {
                    return _mainDevice.Modbus_ReadRegisters(SlaveID, 1, 1);
                });
                if (readSlaveID.Count > 0)
                {
                    // The lock is released and taken again so the transaction log shows the probe
                    // and the model read as separate steps.
                    UnlockComms("", DisplayStatus.Info, true);
                    // If this second lock is refused, done still becomes true, so the device
                    // counts as connected without a model being selected.
                    if (LockComms("Connect - Read device model number.", false, 0))
                    {
                        var readModel = await Task.Run(() =>
                        {
                            return _mainDevice.Modbus_ReadRegisters(SlaveID, 4103, 2);
                        });
                        //get model number from the device and look it up in the dictionary
                        connectMessage = "Connected: " + _mainDevice.CommPort;
                        _mainDevice.CommsBuffer.Add(connectMessage);
                        Int32 modelNum = 0;
                        // The two 16-bit words form one 32-bit number, high word first. For
                        // example, words 3 and 0x1234 give (3 << 16) | 0x1234 = 201268. A short
                        // reply leaves 0.
                        if (readModel.Count > 1)
                            modelNum = Convert.ToInt32((readModel[0] << 16) | readModel[1]);
                        //paints to the main window
                        if (modelNum != 0 && _deviceNamesByModelNum.ContainsKey(modelNum))
                        {
                            SensorModel = _deviceNamesByModelNum[modelNum];
                        }
                        ShowTabs();
                    }
                    done = true;
                }
                // The lock is still held at this point in both branches; UnlockComms below
                // releases it with the final status.
                _mainDevice.Connected = done;
                if (done)
                {
                    OtherConnectionText = "via DXM Tool";
                    ConnectMenuEnabled = false;
                    UnlockComms("Connected to device.", DisplayStatus.Success, true);
                }
                else
                {
                    UnlockComms("Unable to connect to device", DisplayStatus.Error, true);
                }
            }
            // This also covers the case where the first LockComms was refused: done is still
            // false, so the device is marked as not connected.
            _mainDevice.Connected = done;
            // Runs on every path, so the menu ends up enabled even after the success branch
            // disabled it. Because the method is async void, callers cannot await this point.
            ConnectMenuEnabled = true;
        }


        /// <summary>
        /// Connects to the device at the given serial settings: the device takes them and counts as
        /// connected, its slave ID is read when it answers one, and its model number selects the
        /// sensor type.
        /// </summary>
        public static async Task Connect(string port, int baudRate, Parity parity, bool singleWire)
        {
            // Connected must be true before SetCommsManual, whose LockComms refuses a device that
            // is not connected.
            _mainDevice.Connected = true;
            // The tuple order (port, baud, parity as int, single wire) matches the Item1 to Item4
            // reads in SetCommsManual.
            await SetCommsManual(new Tuple<string, int, int, bool>(port, baudRate, (int)parity, singleWire));
            // Restores the user's timeout and retries, replacing values such as ConnectBypass's
            // two-minute timeout.
            _mainDevice.TimeOut = CommsTimeout;
            _mainDevice.Retries = CommsRetry;
            // GetSlaveID returns -1 when the lock is refused, and otherwise whatever the device
            // returns. Only a positive result replaces SlaveID, so a failed read keeps the earlier
            // address (1 by default).
            int slaveID = await GetSlaveID();
            if (slaveID > 0)
                SlaveID = slaveID;
            // GetModel returns 0 on any failure, and 0 is not a key in _deviceNamesByModelNum, so
            // the selection stays unchanged. Connected stays true even when nothing answered.
            int modelNum = await GetModel();
            if (_deviceNamesByModelNum.ContainsKey(modelNum))
                SensorModel = _deviceNamesByModelNum[modelNum];
        }

        /// <summary>
        /// Scans every com port for connected devices and returns the settings each device was found at,
        /// together with the device name looked up from its model number.
        /// A quick scan only tries 19200 baud with no parity; otherwise all baud, parity and single wire combinations are tried.
        /// </summary>
        /// <param name="quickScan">Only try the most common settings</param>
        public static List<CommItem> FindAllSensorsWrapper(bool quickScan)
        {
            // Each entry records one port and settings combination at which something answered,
            // with a name from the model lookup or "Unknown".
            List<CommItem> commList = new List<CommItem>();
            if (quickScan) //only the most common settings
            {
                foreach (string port in SerialPort.GetPortNames())
                {
                    // The quick scan keeps baud and parity fixed and tries single wire on, then
                    // off. Both passes can answer, which adds two entries for the same port.
                    int tryBaud = 19200;
                    Parity tryParity = Parity.None;
                    List<bool> trySw = new List<bool>() { true, false };
                    foreach (bool trySwConst in trySw)
                    {
                        // Connected is forced to true so that LockComms, called without the
                        // connecting flag, does not refuse for "not connected".
                        _mainDevice.Connected = true;//Assume true.
                        // The loop repeats only while LockComms is refused because comms are busy
                        // elsewhere. Once the lock is acquired, the break below ends the loop
                        // after a single probe, whether or not a device answered. That gives at
                        // most five lock attempts per combination.
                        for (int j = 0; j < 5; j++) // try multiple times
                        {
                            if (LockComms("Connect - Connect to " + MainDevice.CommPort))
                            {
                                _mainDevice.CommPort = port;
                                _mainDevice.BaudRate = tryBaud;
                                _mainDevice.Parity = tryParity;
                                _mainDevice.SingleWire = trySwConst;
                                _mainDevice.TimeOut = CommsTimeout;
                                _mainDevice.Retries = 1;
                                Int32 ID = _mainDevice.SeldenorBus_GetSlaveID();//-1 = Error, 0 = All will respond.
                                bool tgage = false;
                                // The Modbus fallback runs only on the pass with single wire off,
                                // and only when the bus query found no ID. It addresses the
                                // current SlaveID because the device's own address is still
                                // unknown, and the first word of register 6103 becomes the ID (-1
                                // on no reply).
                                if (!trySwConst && ID <= 0)
                                {
                                    //T-GAGE devices do not use the SeldenorBus protocol, so read the slave ID register in a modbus manner
                                    var tGageAdrReadResp = _mainDevice.Modbus_ReadRegisters(SlaveID, 6103, 1);
                                    ID = tGageAdrReadResp.Count > 0 ? tGageAdrReadResp[0] : -1;
                                    tgage = true;
                                }
                                if (ID > 0)
                                {
                                    UnlockComms("", DisplayStatus.Info, true);
                                    if (LockComms("Connect - Read device model number."))
                                    {
                                        // Devices found through the fallback are listed under the
                                        // name of the sensor type at index 4 of the list, without
                                        // a model read.
                                        if (tgage)
                                            commList.Add(new CommItem(port, tryBaud, tryParity, trySwConst, "T-GAGE"));
                                        else
                                        {
                                            var readModel = _mainDevice.Modbus_ReadRegisters(ID, 4103, 2); //read the model number

                                            if (readModel.Count > 0) //if read was successful
                                            {
                                                // Same high-word-first combination as in
                                                // ConnectBypass, using the ID just found as the
                                                // address.
                                                Int32 modelNum = Convert.ToInt32((readModel[0] << 16) | readModel[1]); //combine the 32 bit portion into a 32 bit.

                                                if (modelNum != 0 && _deviceNamesByModelNum.ContainsKey(modelNum)) //if the name is in the dictionary
                                                {
                                                    commList.Add(new CommItem(port, tryBaud, tryParity, trySwConst, _deviceNamesByModelNum[modelNum])); //add it with the device name
                                                }
                                                else
                                                {
                                                    commList.Add(new CommItem(port, tryBaud, tryParity, trySwConst, "Unknown")); //add it with the unknown name
                                                }
                                            }
                                            else //if the read was unsucessfull
                                            {
                                                commList.Add(new CommItem(port, tryBaud, tryParity, trySwConst, "Unknown")); //add it with the unknown name
                                            }
                                        }
                                    }
                                }
                                // Runs after every acquired probe, found or not. On the success
                                // path the lock was released and re-acquired above, so this call
                                // releases the model-read lock.
                                UnlockComms("", DisplayStatus.Info, true);
                                break;
                            }
                        }
                    }
                }
            }
            else //We will check all possible combinations of these settings to find a device. Unlike FindValidConnection(), this doesnt stop after finding the first device.
            {
                // The full scan tries 3 baud rates × 3 parities × 2 single-wire modes = 18
                // combinations per port. It stops at the first answering combination on each port
                // and then moves to the next port.
                foreach (string port in SerialPort.GetPortNames())
                {
                    bool findOK = false;
                    List<int> bRates = new List<int>() { 9600, 19200, 38400 };
                    foreach (int tryBaud in bRates)
                    {
                        List<Parity> parities = new List<Parity>() { Parity.None, Parity.Even, Parity.Odd };
                        foreach (Parity tryParity in parities)
                        {
                            List<bool> trySw = new List<bool>() { true, false };
                            foreach (bool trySwConst in trySw)
                            {
                                _mainDevice.Connected = true;//Assume true.
                                for (int j = 0; j < 5; j++) // try multiple times
                                {
                                    if (LockComms("Connect - Connect to " + MainDevice.CommPort))
                                    {
                                        _mainDevice.CommPort = port;
                                        _mainDevice.BaudRate = tryBaud;
                                        _mainDevice.Parity = tryParity;
                                        _mainDevice.SingleWire = trySwConst;
                                        _mainDevice.TimeOut = CommsTimeout;
                                        _mainDevice.Retries = 1;
                                        // The static SlaveID property is overwritten on every
                                        // probe, so after a scan it holds the last probe's result,
                                        // which may be 0 or -1. There is no Modbus fallback in
                                        // this branch.
                                        SlaveID = _mainDevice.SeldenorBus_GetSlaveID();
                                        if (SlaveID > 0)
                                        {
                                            UnlockComms("", DisplayStatus.Info, true);
                                            if (LockComms("Connect - Read device model number."))
                                            {
                                                var readModel = _mainDevice.Modbus_ReadRegisters(SlaveID, 4103, 2); //read the model number

                                                if (readModel.Count > 0) //if read was successful
                                                {
                                                    Int32 modelNum = Convert.ToInt32((readModel[0] << 16) | readModel[1]); //combine the 32 bit portion into a 32 bit.

                                                    if (modelNum != 0 && _deviceNamesByModelNum.ContainsKey(modelNum)) //if the name is in the dictionary
                                                    {
                                                        commList.Add(new CommItem(port, tryBaud, tryParity, trySwConst, _deviceNamesByModelNum[modelNum])); //add it with the device name
                                                    }
                                                    else
                                                    {
                                                        commList.Add(new CommItem(port, tryBaud, tryParity, trySwConst, "Unknown")); //add it with the unknown name
                                                    }
                                                }
                                                else //if the read was unsucessfull
                                                {
                                                    commList.Add(new CommItem(port, tryBaud, tryParity, trySwConst, "Unknown")); //add it with the unknown name
                                                }

                                                // findOK is set only after the model-read lock was
                                                // acquired. The three checks below then break out of
                                                // the single-wire, parity and baud loops in turn.
                                                findOK = true;
                                                UnlockComms("", DisplayStatus.Info, true);
                                            }
                                        }
                                        UnlockComms("", DisplayStatus.Info, true);
                                        break;
                                    }
                                }
                                if (findOK) //if a device has been found...
                                    break;
                            }
                            if (findOK) //if a device has been found...
                                break;
                        }
                        if (findOK) //if a device has been found...
                            break;
                    }
                    // Cleared for each new port, so every port can add its own first match.
                    findOK = false;
                }
            }

            return commList;
        }

        protected static void ShowTabs()
        {
            // Every call starts from the same defaults: reprogram tab hidden, bus settings shown,
            // Modbus settings hidden. Each branch then sets the rest, so the result depends only
            // on the device type and AdvancedOptions.
            HideDeviceTabs();
            TabReprogramVisible = Visibility.Collapsed;
            BannerBusSettingsVisible = Visibility.Visible;
            ModbusSettingsVisible = Visibility.Collapsed;
            // With no sensor selected, only the selection tab stays usable and the advanced
            // options box is hidden.
            if (_mainDevice.DeviceType == SensorConfigurationTool.DeviceType.None)
            {
                TabSelectSensorSelected = true;
                TabSensorVisible = Visibility.Collapsed;
                TabSettingsVisible = Visibility.Collapsed;
                TabRegViewVisible = Visibility.Collapsed;
                ShowAdvancedOptionsBox = false;
            }
            else if (_mainDevice.DeviceType == SensorConfigurationTool.DeviceType.TGAGE)
            {
                TabSensorVisible = Visibility.Visible;
                TabSettingsVisible = Visibility.Visible;
                BannerBusSettingsVisible = Visibility.Collapsed;
                ModbusSettingsVisible = Visibility.Visible;
                TabRegViewVisible = Visibility.Collapsed;
                TabReprogramVisible = Visibility.Collapsed;
                ShowAdvancedOptionsBox = false;
            }
            else
            {
                // Every other type gets the sensor, settings and register-view tabs; the reprogram
                // tab also needs AdvancedOptions.
                TabSensorVisible = Visibility.Visible;
                TabSettingsVisible = Visibility.Visible;

                TabRegViewVisible = Visibility.Visible;
                if (AdvancedOptions)
                    TabReprogramVisible = Visibility.Visible;
                ShowAdvancedOptionsBox = true;

            }

        }
        /// <summary>
        /// Collapses only the sensor tab. ShowTabs always sets it again in whichever branch runs.
        /// </summary>
        private static void HideDeviceTabs()
        {
            TabSensorVisible = Visibility.Collapsed;
        }

        /// <summary>
        /// 21 model numbers map to display names by position in _sensorModelOptionsSelected: index
        /// 0 has six entries, index 1 nine, index 2 one and index 3 five. No model number maps to
        /// index 4, so those devices are named through the scan's fallback path instead.
        /// </summary>
        private static void LoadModelNumberDeviceTypeDic()
        {
            _deviceNamesByModelNum.Add(25898, _sensorModelOptionsSelected[0]);
            _deviceNamesByModelNum.Add(25895, _sensorModelOptionsSelected[0]);
            _deviceNamesByModelNum.Add(85306, _sensorModelOptionsSelected[0]);
            _deviceNamesByModelNum.Add(85309, _sensorModelOptionsSelected[0]);
            _deviceNamesByModelNum.Add(807395, _sensorModelOptionsSelected[0]);
            _deviceNamesByModelNum.Add(807396, _sensorModelOptionsSelected[0]);
            _deviceNamesByModelNum.Add(172806, _sensorModelOptionsSelected[2]);
            _deviceNamesByModelNum.Add(183149, _sensorModelOptionsSelected[1]);
            _deviceNamesByModelNum.Add(187666, _sensorModelOptionsSelected[1]);
            _deviceNamesByModelNum.Add(208614, _sensorModelOptionsSelected[1]);
            _deviceNamesByModelNum.Add(208613, _sensorModelOptionsSelected[1]);
            _deviceNamesByModelNum.Add(207902, _sensorModelOptionsSelected[1]);
            _deviceNamesByModelNum.Add(207905, _sensorModelOptionsSelected[1]);
            _deviceNamesByModelNum.Add(211608, _sensorModelOptionsSelected[1]);
            _deviceNamesByModelNum.Add(216307, _sensorModelOptionsSelected[1]);
            _deviceNamesByModelNum.Add(216308, _sensorModelOptionsSelected[1]);
            _deviceNamesByModelNum.Add(187684, _sensorModelOptionsSelected[3]);
            _deviceNamesByModelNum.Add(183684, _sensorModelOptionsSelected[3]);
            _deviceNamesByModelNum.Add(193858, _sensorModelOptionsSelected[3]);
            _deviceNamesByModelNum.Add(201693, _sensorModelOptionsSelected[3]);
            _deviceNamesByModelNum.Add(204691, _sensorModelOptionsSelected[3]);
        }

        /// <summary>
        /// Called one second after a status text was shown to end its fade out indication.
        /// </summary>
        private static void _statusTextUpdateTimer_Tick(object sender, EventArgs e)
        {
            // Clearing the flag lets the view end its fade indication, and the stop makes this
            // timer fire only once per status text.
            StatusTextFadeOutIndicator = false;
            _statusTextUpdateTimer.Stop();
        }

        private static void ProgressBarUpdateTimer_Tick(object sender, EventArgs e)
        {
            // Re-raising the notification makes bindings call the ProgBarValue getter, which reads
            // the device's current operation count every 50 ms while a counted operation runs.
            NotifyStaticPropertyChanged(nameof(ProgBarValue));
        }

        /// <summary>
        /// Used for for status updates and showing the user non(comm)specific program update steps
        /// </summary>
        /// <param name="resultString">What you want to display to the user</param>
        /// <param name="displayStatus">For change color (success, error) etc..</param>
        /// <param name="showOnMain">disply on main or just in comm menu</param>
        public static void AddToAppWatcher(string resultString, DisplayStatus displayStatus, bool showOnMain = true)
        {
            // With showOnMain false the message goes only to the transaction log; the status text,
            // status color and sound stay unchanged.
            if (showOnMain)
            {
                // Only Error plays a sound. ProgIndicatorLight does not refresh here; it picks up
                // the new status at the next ProgBarIndeterminate change.
                if (displayStatus == DisplayStatus.Error)
                    System.Media.SystemSounds.Asterisk.Play();
                LastAppResultString = resultString;
                _lastAppResultStatus = displayStatus;
            }
            // Every message is logged, whether or not it is shown on the main window.
            _appWatcher.TransactionBuffer.Add(resultString);
        }

        /// <summary>
        /// Given the commands need to talk to the device and Windows doesn't allow concurrent porting on multithreaded programs I've set up a basic comms locking class.
        /// It allows one thread to use the comms while the rest wait. If the comms are already in use the calling thread gets false until it is used.
        /// </summary>
        /// <param name="UpdateText">Describes to the transaction log why the device is being called (for de-bugging)</param>
        /// <param name="connecting">Allow a locked state when comms are not established (first try of the connect baud rate combinations</param>
        public static bool LockComms(string UpdateText = "", bool connecting = false, int progBarTicks = 0)
        {
            // Callers are never made to wait. A refused lock returns false at once, and callers
            // such as the scan loops retry it themselves.
            bool lockAquired = false;
            lock (_commsLock)
            {
                // The check and the set of UsingComms happen under one lock, so two threads cannot
                // both acquire. A lock is refused when one is already held, or when the device is
                // not connected and the caller did not pass connecting = true.
                if (UsingComms || (!_mainDevice.Connected && !connecting))
                {
                    // A refusal while the device is connected means another operation holds comms;
                    // otherwise the device is not connected. Both show as an Error status with a
                    // sound.
                    if (_mainDevice.Connected)
                        LastAppResultString = "Failure: Comms in use.";
                    else
                        LastAppResultString = "Failure: Not connected.";
                    _appWatcher.TransactionBuffer.Add(LastAppResultString);
                    _lastAppResultStatus = DisplayStatus.Error;
                    SystemSounds.Asterisk.Play();
                }
                else
                {
                    _appWatcher.TransactionBuffer.Add("");
                    _appWatcher.TransactionBuffer.Add("** Locking Comms **");
                    lockAquired = true;
                    // progBarTicks 0 gives a spinning bar with value -1. A positive count gives a
                    // counted bar: for example, 25 sets the maximum to 25, starts the 50 ms poll
                    // and sets the value to 0.
                    if (progBarTicks == 0)
                    {
                        ProgBarIndeterminate = true;
                        ProgBarValue = -1;
                    }
                    else
                    {
                        ProgBarIndeterminate = false;
                        MaxProgBarValue = progBarTicks;
                        ProgBarValue = 0;
                    }
                    // UsingComms is set last because its setter recomputes ProgBarIndeterminate
                    // from _progBarValue. For -1 that gives true; for 0 (a counted operation) it
                    // gives false.
                    UsingComms = true;
                }
            }
            return lockAquired;
        }


        /// <summary>
        /// This unlocks the above comms lock allowing other threads to start using it.
        /// It prints a status string to the main window for subsequent calls to alert the users
        /// any questionable calls. It can be changed to an Error windows to force the user to aknowledge
        /// that something went wrong.
        /// </summary>
        public static void UnlockComms(string resultString, DisplayStatus displayStatus, bool showOnMain)
        {
            // The release does not check who took the lock, so it always clears UsingComms. The
            // status is recorded before ProgBarIndeterminate changes so that ProgIndicatorLight
            // refreshes with the new color.
            lock (_commsLock)
            {
                if (showOnMain)
                {
                    if (displayStatus == DisplayStatus.Error)
                        System.Media.SystemSounds.Asterisk.Play();
                    LastAppResultString = resultString;
                    _lastAppResultStatus = displayStatus;
                }
                _appWatcher.TransactionBuffer.Add(resultString);
                _appWatcher.TransactionBuffer.Add("** Unlocking Comms **");
                // A spinning bar is just stopped, because its value is already -1. A counted bar
                // is reset: a maximum of 0 stores 10 and stops the poll, and the value returns to
                // -1.
                if (ProgBarIndeterminate)
                    ProgBarIndeterminate = false;
                else
                {
                    ProgBarIndeterminate = false;
                    MaxProgBarValue = 0;
                    ProgBarValue = -1;
                }
                // Clearing this last recomputes ProgBarIndeterminate from the now-idle state,
                // which gives false.
                UsingComms = false;
            }
        }

        /// <summary>
        /// Lock for program operations that do not require comms
        /// </summary>
        public static bool LockAppGeneric()
        {
            // A refusal here is silent: no status text, no sound, and no log entry, only a false
            // return.
            bool lockAquired = false;
            lock (_appGenericLock)
            {
                if (!UsingAppGeneric)
                {
                    lockAquired = true;
                    // The setter also recomputes ProgBarIndeterminate, so the bar spins while no
                    // counted comms operation is running.
                    UsingAppGeneric = true;
                    _appWatcher.TransactionBuffer.Add("");
                    _appWatcher.TransactionBuffer.Add("** Locking App **");
                }
            }
            return lockAquired;
        }

        /// <summary>
        /// Unlock for use with app generic lock
        /// </summary>
        public static void UnlockAppGeneric()
        {
            lock (_appGenericLock)
            {
                _appWatcher.TransactionBuffer.Add("** Unlocking App **");
                // This overload releases the lock without changing the status text, the status
                // color or the counted progress.
                UsingAppGeneric = false;
            }
        }


        public static void UnlockAppGeneric(string resultString, DisplayStatus displayStatus, bool showOnMain)
        {
            // Shows an optional status like UnlockComms does, but leaves the progress counters
            // alone; only UsingAppGeneric's setter recomputes the spinning state.
            lock (_appGenericLock)
            {
                if (showOnMain)
                {
                    if (displayStatus == DisplayStatus.Error)
                        System.Media.SystemSounds.Asterisk.Play();
                    LastAppResultString = resultString;
                    _lastAppResultStatus = displayStatus;
                }
                _appWatcher.TransactionBuffer.Add(resultString);
                _appWatcher.TransactionBuffer.Add("** Unlocking Comms **");

                UsingAppGeneric = false;
            }
        }


        #region INotifyPropertyChanged members
        //Updated properties notifier
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// CallerMemberName fills in the calling property's name, so derived view models can call
        /// this without an argument.
        /// </summary>
        public void NotifyPropertyChanged([CallerMemberName] string propertyName = "")
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }
        /// <summary>
        /// WPF listens for a static event with this name and signature to refresh bindings to
        /// static properties. Every static setter here raises it with a null sender.
        /// </summary>
        public static event EventHandler<PropertyChangedEventArgs> StaticPropertyChanged;

        public static void NotifyStaticPropertyChanged(string propertyName)
        {
            StaticPropertyChanged?.Invoke(null, new PropertyChangedEventArgs(propertyName));
        }
        #endregion

        #endregion functions

        #region Commands

        #region Settings

        /// <summary>
        /// Each command wraps one of the methods below. The Func&lt;int, Task&gt; and
        /// Func&lt;Tuple&lt;...&gt;, Task&gt; forms take the command parameter from the binding.
        /// The static constructor calls this, so the commands exist before any view binds to them.
        /// </summary>
        public static void SettingsPageInit()
        {
            GetSlaveIDCommand = new AsyncCommand(new Func<Task>(GetSlaveID));
            SetSlaveIDCommand = new AsyncCommand(new Func<int, Task>(SetSlaveID));
            GetBaudRateCommand = new AsyncCommand(new Func<Task>(GetBaudRate));
            SetBaudRateCommand = new AsyncCommand(new Func<int, Task>(SetBaudRate));
            GetParityCommand = new AsyncCommand(new Func<Task>(GetParity));
            SetParityCommand = new AsyncCommand(new Func<int, Task>(SetParity));
            GetModelCommand = new AsyncCommand(new Func<Task>(GetModel));
            GetSerialCommand = new AsyncCommand(new Func<Task>(GetSerial));
            GetFirmwareVersionCommand = new AsyncCommand(new Func<Task>(GetFirmwareVersion));
            GetEEPVersionCommand = new AsyncCommand(new Func<Task>(GetEEPVersion));
            FactoryResetCommand = new AsyncCommand(new Func<Task>(FactoryReset));
            SetCommsManualCommand = new AsyncCommand(new Func<Tuple<String, Int32, Int32, bool>, Task>(SetCommsManual));
        }

        public static ICommand GetSlaveIDCommand { get; private set; }
        /// <summary>
        /// Returns -1 when the lock is refused; otherwise returns the device's result, which counts
        /// as success only when positive.
        /// </summary>
        protected static async Task<int> GetSlaveID()
        {
            if (LockComms("Read Slave ID."))
            {
                int result = await Task.Run(() =>
                {
                    return _mainDevice.SeldenorBus_GetSlaveID();
                });
                if (result > 0)
                {
                    UnlockComms("Read Slave ID success.", DisplayStatus.Success, true);
                }
                else
                {
                    UnlockComms("Read Slave ID failure.", DisplayStatus.Error, true);
                }
                return result;
            }
            return -1;
        }
        public static ICommand SetSlaveIDCommand { get; private set; }
        /// <summary>
        /// The parameter shadows the static SlaveID property inside this method.
        /// </summary>
        protected static async Task<bool> SetSlaveID(int SlaveID)
        {
            if (LockComms("Write Slave ID."))
            {
                bool result = await Task.Run(() =>
                {
                    // Convert.ToByte accepts 0 to 255: 247 passes, while 300 throws
                    // OverflowException, which surfaces at the await.
                    return _mainDevice.SeldenorBus_SetSlaveID(Convert.ToByte(SlaveID));
                });
                if (result)
                {
                    UnlockComms("Write Slave ID success.", DisplayStatus.Success, true);
                }
                else
                {
                    UnlockComms("Write Slave ID failure.", DisplayStatus.Error, true);
                }
                return result;
            }
            return false;
        }
        public static ICommand GetBaudRateCommand { get; private set; }
        /// <summary>
        /// Unlike GetSlaveID, a result of 0 counts as success here; only negative values are
        /// failures.
        /// </summary>
        protected async static Task<int> GetBaudRate()
        {
            if (LockComms("Read Baud Rate."))
            {
                var result = await Task.Run(() =>
                {
                    return _mainDevice.SeldenorBus_GetBaudRate();
                });
                if (result >= 0)
                    UnlockComms("Read baud rate success.", DisplayStatus.Success, true);
                else
                    UnlockComms("Read baud rate failure.", DisplayStatus.Error, true);
                return result;
            }
            return -1;
        }
        public static ICommand SetBaudRateCommand { get; private set; }
        protected static async Task<bool> SetBaudRate(int Baud)
        {
            if (LockComms("Write Baud Rate."))
            {
                bool result = await Task.Run(() =>
                {
                    return _mainDevice.SeldenorBus_SetBaudRate(Baud);
                });
                if (result)
                    UnlockComms("Write baud rate success.", DisplayStatus.Success, true);
                else
                    UnlockComms("Write baud rate failure.", DisplayStatus.Error, true);
                return result;
            }
            return false;
        }
        public static ICommand GetParityCommand { get; private set; }
        /// <summary>
        /// Same rule as GetBaudRate: 0 or more is success, and -1 also means the lock was refused.
        /// </summary>
        protected static async Task<int> GetParity()
        {
            if (LockComms("Read Parity."))
            {
                int result = await Task.Run(() =>
                {
                    return _mainDevice.SeldenorBus_GetParity();
                });
                if (result >= 0)
                    UnlockComms("Read parity success.", DisplayStatus.Success, true);
                else
                    UnlockComms("Read parity failure.", DisplayStatus.Error, true);
                return result;
            }
            return -1;
        }
        public static ICommand SetParityCommand { get; private set; }
        /// <summary>
        /// The int parameter named Parity hides the System.IO.Ports.Parity type inside this method,
        /// so the value is passed to the device as a plain number.
        /// </summary>
        protected static async Task<bool> SetParity(int Parity)
        {
            if (LockComms("Write Parity."))
            {
                bool result = await Task.Run(() =>
                {
                    return _mainDevice.SeldenorBus_SetParity(Parity);
                });
                if (result)
                {
                    UnlockComms("Write parity success.", DisplayStatus.Success, true);
                }
                else
                {
                    UnlockComms("Write parity failure.", DisplayStatus.Error, true);
                }
                return result;
            }
            return false;
        }
        public static ICommand GetModelCommand { get; private set; }
        /// <summary>
        /// Returns 0 both when the lock is refused and when the reply has fewer than two words, so
        /// callers cannot tell the two apart.
        /// </summary>
        protected static async Task<Int32> GetModel()
        {
            Int32 modelNum = 0;
            if (LockComms("Read Model."))
            {
                //SlaveID already set from earlier in the connect fn
                var readModel = await Task.Run(() =>
                {
                    return _mainDevice.Modbus_ReadRegisters(SlaveID, 4103, 2);
                });
                if (readModel.Count > 1)
                {
                    // High word first: words 0x0003 and 0x1234 give 201268, the key looked up in
                    // _deviceNamesByModelNum.
                    modelNum = Convert.ToInt32((readModel[0] << 16) | readModel[1]);
                    UnlockComms("Read Model success.", DisplayStatus.Success, true);
                }
                else
                {
                    UnlockComms("Read Model failure.", DisplayStatus.Error, true);
                }
                return modelNum;
            }
            return modelNum;
        }
        public static ICommand GetSerialCommand { get; private set; }
        /// <summary>
        /// Reads two words at register 4101 from the current SlaveID and combines them the same way
        /// as GetModel. Returns 0 on any failure.
        /// </summary>
        protected static async Task<Int32> GetSerial()
        {
            Int32 serialNum = 0;
            if (LockComms("Read Serial."))
            {
                var readSerial = await Task.Run(() =>
                {
                    return _mainDevice.Modbus_ReadRegisters(SlaveID, 4101, 2);
                });
                if (readSerial.Count > 1)
                {
                    serialNum = Convert.ToInt32((readSerial[0] << 16) | readSerial[1]);
                    UnlockComms("Read Serial success.", DisplayStatus.Success, true);
                }
                else
                {
                    UnlockComms("Read Serial failure.", DisplayStatus.Error, true);
                }
                return serialNum;
            }
            return serialNum;
        }
        public static ICommand GetFirmwareVersionCommand { get; private set; }
        //these two get (firmware/eeprom) version numbers in the form "73332 v2.10.0"
        protected async static Task<string> GetFirmwareVersion() //comms
        {
            string retVal = "";
            if (LockComms("Read FW version number."))
            {
                var firmwareVersionResponse = await Task.Run(() =>
                {
                    return _mainDevice.Modbus_ReadRegisters(SlaveID, 4301, 5);
                });
                // The five words form the string: words 0 and 1 become one number, and words 2 to
                // 4 are joined with dots. For example, [1, 2, 2, 10, 0] gives (1 << 16) | 2 =
                // 65538, so "65538 v2.10.0".
                if (firmwareVersionResponse != null && firmwareVersionResponse.Count >= 5)
                {
                    retVal += Convert.ToInt32((firmwareVersionResponse[0] << 16) | firmwareVersionResponse[1]).ToString() + " v";
                    retVal += firmwareVersionResponse[2].ToString() + "." + firmwareVersionResponse[3].ToString() + "." + firmwareVersionResponse[4].ToString();
                }
                // Success is judged only by whether a string was built, so any reply of five or
                // more words counts as success.
                if (retVal != "")
                {
                    UnlockComms("Read Firmware version number success.", DisplayStatus.Success, true);
                }
                else
                {
                    UnlockComms("Read Firmware version number failure.", DisplayStatus.Error, true);
                }
            }
            // Returns an empty string both when the lock is refused and when the read fails.
            return retVal;
        }
        public static ICommand GetEEPVersionCommand { get; private set; }
        /// <summary>
        /// Same five-word layout and string format as GetFirmwareVersion, read from register 4306.
        /// </summary>
        protected async static Task<string> GetEEPVersion()
        {
            string retVal = "";
            if (LockComms("Read EEPROM version number."))
            {
                var eepromVersionResponse = await Task.Run(() =>
                {
                    return _mainDevice.Modbus_ReadRegisters(SlaveID, 4306, 5);
                });
                if (eepromVersionResponse != null && eepromVersionResponse.Count >= 5)
                {
                    retVal += Convert.ToInt32((eepromVersionResponse[0] << 16) | eepromVersionResponse[1]).ToString() + " v";
                    retVal += eepromVersionResponse[2].ToString() + "." + eepromVersionResponse[3].ToString() + "." + eepromVersionResponse[4].ToString();
                }
                if (retVal != "")
                {
                    UnlockComms("Read EEPROM version number success.", DisplayStatus.Success, true);
                }
                else
                {
                    UnlockComms("Read EEPROM version number failure.", DisplayStatus.Error, true);
                }
            }
            return retVal;
        }

        public static ICommand SetCommsManualCommand { get; private set; }
        /// <summary>
        /// Sends no traffic to the device; it only copies the tuple into the device settings. The
        /// lock is taken so the change cannot happen during another comms operation, and it records
        /// the change in the log.
        /// </summary>
        protected static async Task<bool> SetCommsManual(Tuple<String, Int32, Int32, bool> commsParams)
        {
            if (LockComms("Set comms manually."))
            {
                MainDevice.BaudRate = commsParams.Item2;
                MainDevice.Parity = (Parity)commsParams.Item3;
                MainDevice.CommPort = commsParams.Item1;
                MainDevice.SingleWire = commsParams.Item4;
                UnlockComms("Comms set manually.", DisplayStatus.Success, true);
                return true;
            }
            return false;
        }
        public static ICommand FactoryResetCommand { get; private set; }
        protected static async Task<bool> FactoryReset()//Made to be called from wherever the command is called to suppress output
        {
            bool result = false;
            // The confirmation is shown before any lock is taken, so answering No returns false
            // with comms untouched. MessageBox needs the UI thread, so this command must start
            // there.
            if (MessageBox.Show("Are you sure you would like to factory reset this device?",
                                "Factory Reset Check",
                                MessageBoxButton.YesNo) == MessageBoxResult.Yes)
            {
                if (LockComms("Read EEPROM version number."))
                {
                    //note: Will change the device's serial number. You should get the new serial num using GetSerial()
                    result = await Task.Run(() => 
                    {
                        return _mainDevice.SeldenorBus_ResetDefault();
                    });                    
                    // The reported status comes only from the device call's bool result.
                    if (result)
                    {
                        UnlockComms("Write factory reset success.", DisplayStatus.Success, true);
                    }
                    else
                    {
                        UnlockComms("Write factory reset failure.", DisplayStatus.Error, true);
                    }
                }
            }
            return result;
        }
        #endregion
        #endregion
        #region Sentry/Raven

        public static void SendSentryEvent(string eventName,
                                    Dictionary<string, string> details = null,
                                    ErrorLevel errorLevel = ErrorLevel.Info)
        {
            try
            {
                // Tags from an earlier event are cleared first because they sit on the shared
                // client. Each call then carries only its own details, with later duplicate keys
                // overwriting earlier ones.
                ravenClient.Tags.Clear();
                if (details != null)
                {
                    foreach (string detailKey in details.Keys)
                    {
                        ravenClient.Tags[detailKey] = details[detailKey];
                    }
                }
                var sentryEvent = new SentryEvent(eventName);
                sentryEvent.Level = errorLevel;
                // Any failure while capturing is swallowed by the empty catch, so reporting can
                // never break the setter that calls it, such as SensorModel.
                ravenClient.Capture(sentryEvent);
            }
            catch { }
        }

        public static void SendSentryException(Exception exception, Dictionary<string, string> details = null)
        {
            try
            {
                // Same tag handling as SendSentryEvent, but the event wraps the exception and is
                // always sent at Error level.
                ravenClient.Tags.Clear();
                if (details != null)
                {
                    foreach (string detailKey in details.Keys)
                    {
                        ravenClient.Tags[detailKey] = details[detailKey];
                    }
                }
                var sentryEvent = new SentryEvent(exception);
                sentryEvent.Level = ErrorLevel.Error;
                ravenClient.Capture(sentryEvent);
            }
            catch { }
        }
        #endregion
    }
}
