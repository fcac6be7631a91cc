/*
 * A view model for a vibration sensor. It reads the temperature, spectral-velocity and
 * overall-acceleration register blocks from the device, scales them into display properties, and
 * appends the values the selected graph type calls for to two chart series. ReadVib either runs
 * one ReadLogic pass or arms _pollingTimer with a Tick handler; the polling option and the
 * _isPolling flag decide which, and pressing ReadVib again while polling stops it.
 * GraphTypeSelectedIndex is shared state: GraphTypeChanged relabels the chart and clears every
 * series and the axis extremes, and ReadLogic uses the same index to pick what it charts. Separate
 * async commands get and set two sample-rate registers and the six-output configuration block,
 * each showing its own spinner while a background register call runs.
 */
using DevExpress.Xpf.Charts;
using SharpRaven.Data;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;

namespace SensorConfigurationTool.ViewModels
{
    /// <summary>
    /// Relies on SensorVM members such as ReadRemoteRegisters, WriteRemoteRegisters, DataPoints1,
    /// DataPoints2, PollingRate and ReadButtonText, and overrides its ClearData, GraphTypeChanged
    /// and ReadLogic hooks.
    /// </summary>
    public class VibrationVM : SensorVM
    {
        /// <summary>
        /// Holds six flags, one per sensor output. Index i maps to bit i of register 6201, which
        /// VibSetConfig writes and VibGetConfig reads.
        /// </summary>
        private bool[] _configOutputsChecked;
        /// <summary>
        /// Holds six input selections. Index i comes from register 6202+i in the block VibGetConfig
        /// reads, and VibSetConfig writes it back to the same register.
        /// </summary>
        private VibInputSelection[] _selectedInputTypes;
        private string _dataOneLabel;
        private string _dataTwoLabel;
        /// <summary>
        /// GraphTypeChanged sets this to Collapsed in the single-series modes and to Visible in the
        /// two-series modes.
        /// </summary>
        private Visibility _dataTwoPanelVisibility;
        private Visibility _readTempDataSpinnerVisibility;
        private Visibility _readVibDataSpinnerVisibility;
        private Visibility _getConfigSpinnerVisibility;
        private Visibility _setConfigSpinnerVisibility;
        private bool _readVibEnablePolling;
        private int _axisTypeSelectedIndex;
        private bool _dataOneChecked;
        private bool _dataTwoChecked;
        /// <summary>
        /// These are the running axis extremes for each series, in whole units. ClearData and
        /// GraphTypeChanged reset them to 0, and they only move outward from there, so a min stays
        /// at or below 0 and a max at or above 0.
        /// </summary>
        private int dataOneMin, dataOneMax, dataTwoMin, dataTwoMax;
        private string _chartLabelY;
        private double _temperatureC;
        private double _temperatureF;
        private double _rmsVelocity;
        private double _peakVelocity;
        private double _rmsVelocityMM;
        private double _peakVelocityMM;
        private double _peakFrequency;
        private double _rmsAcceleration;
        private double _peakAcceleration;
        private double _crestAcceleration;
        private double _kurtosis;
        private double _hiFreqRMS;
        /// <summary>
        /// Null means no rate has been read or entered yet; both set commands return early on null.
        /// </summary>
        private double? _SampleRateTemp;
        private double? _SampleRateVib;

        /// <summary>
        /// Assigning a new array raises a notification, but changing one element does not, which is
        /// why VibGetConfig raises the notification itself after filling the array.
        /// </summary>
        public bool[] ConfigOutputsChecked
        {
            get { return _configOutputsChecked; }
            set { _configOutputsChecked = value; NotifyPropertyChanged("ConfigOutputsChecked"); }
        }

        public VibInputSelection[] SelectedInputTypes
        {
            get { return _selectedInputTypes; }
            set { _selectedInputTypes = value; NotifyPropertyChanged("SelectedInputTypes"); }
        }

        public string DataOneLabel
        {
            get { return _dataOneLabel; }
            set { _dataOneLabel = value; NotifyPropertyChanged("DataOneLabel"); }
        }

        public string DataTwoLabel
        {
            get { return _dataTwoLabel; }
            set { _dataTwoLabel = value; NotifyPropertyChanged("DataTwoLabel"); }
        }

        public Visibility DataTwoPanelVisibility
        {
            get { return _dataTwoPanelVisibility; }
            set { _dataTwoPanelVisibility = value; NotifyPropertyChanged("DataTwoPanelVisibility"); }
        }

        public Visibility ReadTempDataSpinnerVisibility
        {
            get { return _readTempDataSpinnerVisibility; }
            set
            {
                _readTempDataSpinnerVisibility = value;
                NotifyPropertyChanged("ReadTempDataSpinnerVisibility");
            }
        }

        public Visibility ReadVibDataSpinnerVisibility
        {
            get { return _readVibDataSpinnerVisibility; }
            set
            {
                _readVibDataSpinnerVisibility = value;
                NotifyPropertyChanged("ReadVibDataSpinnerVisibility");
            }
        }

        public Visibility GetConfigSpinnerVisibility
        {
            get { return _getConfigSpinnerVisibility; }
            set
            {
                _getConfigSpinnerVisibility = value;
                NotifyPropertyChanged("GetConfigSpinnerVisibility");
            }
        }

        public Visibility SetConfigSpinnerVisibility
        {
            get { return _setConfigSpinnerVisibility; }
            set
            {
                _setConfigSpinnerVisibility = value;
                NotifyPropertyChanged("SetConfigSpinnerVisibility");
            }
        }

        /// <summary>
        /// Bound to the polling option. ReadVib reads it to choose between polling and a single
        /// read.
        /// </summary>
        public bool ReadVibEnablePolling
        {
            get { return _readVibEnablePolling; }
            set
            {
                _readVibEnablePolling = value;
                NotifyPropertyChanged("ReadVibEnablePolling");
            }
        }

        public int AxisTypeSelectedIndex
        {
            get { return _axisTypeSelectedIndex; }
            set { _axisTypeSelectedIndex = value; NotifyPropertyChanged("AxisTypeSelectedIndex"); }
        }

        /// <summary>
        /// Assigned once in the constructor and afterwards only cleared or appended to, so a chart
        /// bound to it keeps the same instance.
        /// </summary>
        public ObservableCollection<SeriesPoint> ChartDataOne { get; set; }

        public ObservableCollection<SeriesPoint> ChartDataTwo { get; set; }

        /// <summary>
        /// Controls whether series one gets a point in the velocity, acceleration and
        /// high-frequency modes. The temperature modes chart series one whatever its value.
        /// </summary>
        public bool DataOneChecked
        {
            get { return _dataOneChecked; }
            set { _dataOneChecked = value; NotifyPropertyChanged("DataOneChecked"); }
        }

        /// <summary>
        /// Does the same for series two, which only the velocity and acceleration modes use.
        /// </summary>
        public bool DataTwoChecked
        {
            get { return _dataTwoChecked; }
            set { _dataTwoChecked = value; NotifyPropertyChanged("DataTwoChecked"); }
        }

        public string ChartLabelY
        {
            get { return _chartLabelY; }
            set { _chartLabelY = value; NotifyPropertyChanged("ChartLabelY"); }
        }

        public VibrationVM()
        {
            SensorDescription = "Vibration";
            ReadButtonText = "Read";
            // Six slots each, matching the six output bits and the six input registers that the
            // config commands handle.
            ConfigOutputsChecked = new bool[6];
            SelectedInputTypes = new VibInputSelection[6];

            ReadVibEnabledChangedCommand = new ActionCommand(ReadVibEnabledChanged);
            ReadVibCommand = new ActionCommand(ReadVib);

            VibGetTempSampleRateCommand = new ActionCommand(VibGetTempSampleRate);
            VibSetTempSampleRateCommand = new ActionCommand(VibSetTempSampleRate);

            VibGetVibSampleRateCommand = new ActionCommand(VibGetVibSampleRate);
            VibSetVibSampleRateCommand = new ActionCommand(VibSetVibSampleRate);

            ClearDataCommand = new ActionCommand(ClearData);

            VibGetConfigCommand = new ActionCommand(VibGetConfig);
            VibSetConfigCommand = new ActionCommand(VibSetConfig);

            // Every spinner starts hidden. Each command shows its own spinner only while its
            // register call runs.
            ReadSpinnerVisibility = Visibility.Hidden;
            ReadTempDataSpinnerVisibility = Visibility.Hidden;
            ReadVibDataSpinnerVisibility = Visibility.Hidden;

            ChartDataOne = new ObservableCollection<SeriesPoint>();
            ChartDataTwo = new ObservableCollection<SeriesPoint>();

            ChartMinValueY = 0;
            ChartMaxValueY = 0;

            AxisTypeSelectedIndex = 0;
            // Applies the labels for the initial graph type and resets all series. ChartDataOne
            // and ChartDataTwo must already exist at this point, because their Clear calls would
            // throw on null.
            GraphTypeChanged();

            // Polling starts off. The timer is created disabled, and only BeginPolling arms it.
            _isPolling = false;
            _pollingTimer = new DispatcherTimer();
            _pollingTimer.IsEnabled = false;

            GetConfigSpinnerVisibility = Visibility.Hidden;
            SetConfigSpinnerVisibility = Visibility.Hidden;
        }

        public double TemperatureC
        {
            get { return _temperatureC; }
            set { _temperatureC = value; NotifyPropertyChanged("TemperatureC"); }
        }

        /// <summary>
        /// ReadLogic sets this from TemperatureC as C × 1.8 + 32.
        /// </summary>
        public double TemperatureF
        {
            get { return _temperatureF; }
            set { _temperatureF = value; NotifyPropertyChanged("TemperatureF"); }
        }

        public double RmsVelocity
        {
            get { return _rmsVelocity; }
            set { _rmsVelocity = value; NotifyPropertyChanged("RmsVelocity"); }
        }

        public double PeakVelocity
        {
            get { return _peakVelocity; }
            set { _peakVelocity = value; NotifyPropertyChanged("PeakVelocity"); }
        }

        /// <summary>
        /// ReadLogic derives this as RmsVelocity × 25.4, rounded to three decimals; for example,
        /// 1.23 in/s gives 31.242.
        /// </summary>
        public double RmsVelocityMM
        {
            get { return _rmsVelocityMM; }
            set { _rmsVelocityMM = value; NotifyPropertyChanged("RmsVelocityMM"); }
        }

        public double PeakVelocityMM
        {
            get { return _peakVelocityMM; }
            set { _peakVelocityMM = value; NotifyPropertyChanged("PeakVelocityMM"); }
        }

        public double PeakFrequency
        {
            get { return _peakFrequency; }
            set { _peakFrequency = value; NotifyPropertyChanged("PeakFrequency"); }
        }

        public double RmsAcceleration
        {
            get { return _rmsAcceleration; }
            set { _rmsAcceleration = value; NotifyPropertyChanged("RmsAcceleration"); }
        }

        public double PeakAcceleration
        {
            get { return _peakAcceleration; }
            set { _peakAcceleration = value; NotifyPropertyChanged("PeakAcceleration"); }
        }

        /// <summary>
        /// ReadLogic sets this as peak over RMS acceleration. An RMS of 0 makes it Infinity, or NaN
        /// when the peak is 0 as well.
        /// </summary>
        public double CrestAcceleration
        {
            get { return _crestAcceleration; }
            set { _crestAcceleration = value; NotifyPropertyChanged("CrestAcceleration"); }
        }

        /// <summary>
        /// Taken from register 3 of the overall block and stored as read, with no divider.
        /// </summary>
        public double Kurtosis
        {
            get { return _kurtosis; }
            set { _kurtosis = value; NotifyPropertyChanged("Kurtosis"); }
        }

        public double HiFreqRMS
        {
            get { return _hiFreqRMS; }
            set { _hiFreqRMS = value; NotifyPropertyChanged("HiFreqRMS"); }
        }

        public double? SampleRateTemp
        {
            get { return _SampleRateTemp; }
            set { _SampleRateTemp = value; NotifyPropertyChanged("SampleRateTemp"); }
        }

        public double? SampleRateVib
        {
            get { return _SampleRateVib; }
            set { _SampleRateVib = value; NotifyPropertyChanged("SampleRateVib"); }
        }


        #region Base Funtions

        public ICommand ReadVibCommand { get; private set; }
        /// <summary>
        /// Works as a toggle: while polling, the same button stops it. Otherwise
        /// ReadVibEnablePolling picks between polling and one read, and a Sentry event at Info
        /// level records which through its Read_Type tag.
        /// </summary>
        private void ReadVib()
        {
            if (_isPolling)
            {
                StopPolling();
                return;
            }
            if (ReadVibEnablePolling)
            {
                BeginPolling();
                SendSentryEvent("Read Vibration Sensor",
                    new Dictionary<string, string> { { "Read_Type", "Polling" } }, ErrorLevel.Info);
            }
            else
            {
                ReadLogic();
                SendSentryEvent("Read Vibration Sensor",
                    new Dictionary<string, string> { { "Read_Type", "SingleRead" } }, ErrorLevel.Info);
            }
        }

        public ICommand ReadVibEnabledChangedCommand { get; private set; }
        /// <summary>
        /// Runs when the polling option changes. Turning the option off stops any polling in
        /// progress. Both branches relabel the read button and enable or disable the polling-rate
        /// input.
        /// </summary>
        private void ReadVibEnabledChanged()
        {
            //Fix for when enabled polling checkbox changes
            //   while still polling

            if (ReadVibEnablePolling)
            {
                ReadButtonText = "Start Polling";
                PollingRateEnabled = true;
            }
            else
            {
                StopPolling();
                ReadButtonText = "Read";
                PollingRateEnabled = false;
            }
        }

        /// <summary>
        /// Empties both raw point lists and both chart series and resets the axis to 0..0, so the
        /// next read rebuilds the range starting from 0.
        /// </summary>
        protected override void ClearData()
        {
            DataPoints1.Clear();
            DataPoints2.Clear();
            ChartDataOne.Clear();
            ChartDataTwo.Clear();
            ChartMinValueY = 0;
            ChartMaxValueY = 0;
            dataOneMin = dataOneMax = dataTwoMin = dataTwoMax = 0;
        }

        /// <summary>
        /// Does the same reset as ClearData, so a series never holds points from two graph types.
        /// It then sets the axis title and the series names for the selected type.
        /// </summary>
        protected override void GraphTypeChanged()
        {
            DataPoints1.Clear();
            DataPoints2.Clear();
            ChartDataOne.Clear();
            ChartDataTwo.Clear();
            ChartMinValueY = 0;
            ChartMaxValueY = 0;
            dataOneMin = dataOneMax = dataTwoMin = dataTwoMax = 0;

            // The index is cast straight to the enum, so the graph type list must follow the
            // VibGraphTypesEnum order. An index outside the enum falls to default and keeps the
            // previous labels.
            var dataType = (VibGraphTypesEnum)GraphTypeSelectedIndex;
            switch (dataType)
            {
                case VibGraphTypesEnum.VelInInches:
                    ChartLabelY = @"Velocity (in/s)";
                    DataNameOne = @"RMS Velocity (in/s)";
                    DataNameTwo = @"Peak Velocity (in/s)";
                    DataTwoPanelVisibility = Visibility.Visible;
                    break;
                case VibGraphTypesEnum.VelInMm:
                    ChartLabelY = @"Velocity (mm/s)";
                    DataNameOne = @"RMS Velocity (mm/s)";
                    DataNameTwo = @"Peak Velocity (mm/s)";
                    DataTwoPanelVisibility = Visibility.Visible;
                    break;
                case VibGraphTypesEnum.Acceleration:
                    ChartLabelY = @"Acceleration (G)";
                    DataNameOne = @"RMS Acceleration (G)";
                    DataNameTwo = @"Peak Acceleration (G)";
                    DataTwoPanelVisibility = Visibility.Visible;
                    break;
                // The single-series modes blank the second series name and collapse its panel.
                case VibGraphTypesEnum.HiFrqRMS:
                    ChartLabelY = @"High-Frequency RMS (G)";
                    DataNameOne = @"High-Frequency RMS (G)";
                    DataNameTwo = @"";
                    DataTwoPanelVisibility = Visibility.Collapsed;
                    break;
                case VibGraphTypesEnum.TempF:
                    ChartLabelY = @"Temperature (F)";
                    DataNameOne = @"Temperature (F)";
                    DataNameTwo = @"";
                    DataTwoPanelVisibility = Visibility.Collapsed;
                    break;
                case VibGraphTypesEnum.TempC:
                    ChartLabelY = @"Temperature (C)";
                    DataNameOne = @"Temperature (C)";
                    DataNameTwo = @"";
                    DataTwoPanelVisibility = Visibility.Collapsed;
                    break;
                default:
                    break;
            }
        }

        #endregion

        #region AdvancedSetting Functions

        public ICommand VibGetVibSampleRateCommand { get; private set; }

        /// <summary>
        /// Reads one register at 1041 off the UI thread and scales it as raw × 62.5 / 1000; for
        /// example, raw 160 gives 10. If the reply is null or empty, SampleRateVib keeps its old
        /// value, and the spinner still hides.
        /// </summary>
        private async void VibGetVibSampleRate()
        {
            ReadVibDataSpinnerVisibility = Visibility.Visible;
            const int SampleRate = 1041;
            //Async thread to obtain lock
            List<ushort> response = await Task.Run(() => ReadRemoteRegisters(SampleRate, 1));
            if (response != null)
            {
                if (response.Count >= 1)
                    SampleRateVib = (response[0] * 62.5 )/1000;
            }
            ReadVibDataSpinnerVisibility = Visibility.Hidden;
        }

        public ICommand VibSetVibSampleRateCommand { get; private set; }

        /// <summary>
        /// Applies the inverse of the get scaling, so 10 becomes 10 / 62.5 × 1000 = 160. The ushort
        /// cast drops any fraction, so 10.01 is also written as 160. The read-back then replaces
        /// the entered value with what the device holds, 10 here, and it runs whether or not the
        /// write reported success.
        /// </summary>
        private async void VibSetVibSampleRate()
        {
            if (SampleRateVib == null) return;
            ReadVibDataSpinnerVisibility = Visibility.Visible;
            const int SampleRate = 1041;
            List<ushort> sampleRate = new List<ushort>();
            sampleRate.Add(((ushort)((SampleRateVib / 62.5) * 1000))); // devide the sample rat by 62.5 then multiple it 1000
            await Task.Run(() => WriteRemoteRegisters(SampleRate, sampleRate));
            // Reads back the same register, so the field shows the stored value rather than the
            // typed one.
            List<ushort> response = await Task.Run(() => ReadRemoteRegisters(SampleRate, 1));
            if (response != null)
            {
                if (response.Count >= 1)
                    SampleRateVib = (response[0] * 62.5) / 1000;
            }
            ReadVibDataSpinnerVisibility = Visibility.Hidden;
        }

        public ICommand VibGetTempSampleRateCommand { get; private set; }

        /// <summary>
        /// Same flow as VibGetVibSampleRate, but on register 1081, with its own spinner and
        /// SampleRateTemp.
        /// </summary>
        private async void VibGetTempSampleRate()
        {
            ReadTempDataSpinnerVisibility = Visibility.Visible;
            const int SampleRate = 1081;
            //Async thread to obtain lock
            List<ushort> response = await Task.Run(() => ReadRemoteRegisters(SampleRate, 1));
            if (response != null)
            {
                if (response.Count >= 1)
                    SampleRateTemp = (response[0] * 62.5) / 1000;
            }
            ReadTempDataSpinnerVisibility = Visibility.Hidden;
        }

        public ICommand VibSetTempSampleRateCommand { get; private set; }

        /// <summary>
        /// Same write-then-read-back flow as VibSetVibSampleRate, on register 1081, with the same
        /// scaling and truncation.
        /// </summary>
        private async void VibSetTempSampleRate()
        {
            if (SampleRateTemp == null) return;
            ReadTempDataSpinnerVisibility = Visibility.Visible;
            const int SampleRate = 1081;
            List<ushort> sampleRate = new List<ushort>();
            sampleRate.Add(((ushort)((SampleRateTemp / 62.5) * 1000))); // devide the sample rat by 62.5 then multiple it 1000
            await Task.Run(() => WriteRemoteRegisters(SampleRate, sampleRate));
            List<ushort> response = await Task.Run(() => ReadRemoteRegisters(SampleRate, 1));
            if (response != null)
            {
                if (response.Count >= 1)
                    SampleRateTemp = (response[0] * 62.5) / 1000;
            }
            ReadTempDataSpinnerVisibility = Visibility.Hidden;
        }

        public ICommand VibGetConfigCommand { get; private set; }

        /// <summary>
        /// Reads seven registers from 6201. The first holds the output flags, and the other six
        /// hold the input types, from registers 6202 to 6207. A reply shorter than seven registers
        /// leaves both arrays unchanged.
        /// </summary>
        private async void VibGetConfig()
        {
            GetConfigSpinnerVisibility = Visibility.Visible;
            const int SensorConfig = 6201;
            List<ushort> receiveConfigList = await Task.Run(() => ReadRemoteRegisters(SensorConfig, 7));
            if (receiveConfigList != null)
            {
                if (receiveConfigList.Count >= 7)
                {
                    // Bits 0 to 5 of the first register become the six flags; for example, 5
                    // (binary 101) checks outputs 0 and 2. Higher bits are ignored.
                    BitArray vibOutputsArray = new BitArray(BitConverter.GetBytes(receiveConfigList[0]));
                    ConfigOutputsChecked[0] = vibOutputsArray[0];
                    ConfigOutputsChecked[1] = vibOutputsArray[1];
                    ConfigOutputsChecked[2] = vibOutputsArray[2];
                    ConfigOutputsChecked[3] = vibOutputsArray[3];
                    ConfigOutputsChecked[4] = vibOutputsArray[4];
                    ConfigOutputsChecked[5] = vibOutputsArray[5];
                    // This notification is needed because the element writes above do not go
                    // through the property setter.
                    NotifyPropertyChanged("ConfigOutputsChecked");
                    // Raw register values are cast straight to VibInputSelection, so a value with
                    // no named member is kept as a plain number.
                    SelectedInputTypes[0] = (VibInputSelection)receiveConfigList[1];
                    SelectedInputTypes[1] = (VibInputSelection)receiveConfigList[2];
                    SelectedInputTypes[2] = (VibInputSelection)receiveConfigList[3];
                    SelectedInputTypes[3] = (VibInputSelection)receiveConfigList[4];
                    SelectedInputTypes[4] = (VibInputSelection)receiveConfigList[5];
                    SelectedInputTypes[5] = (VibInputSelection)receiveConfigList[6];
                    NotifyPropertyChanged("SelectedInputTypes");
                }
            }
            GetConfigSpinnerVisibility = Visibility.Hidden;
        }

        public ICommand VibSetConfigCommand { get; private set; }

        /// <summary>
        /// Packs the six flags into one register value and writes it to 6201. The six input types
        /// are written only if that write returns true, one register per call, to registers 6202
        /// through 6207, the same layout VibGetConfig reads.
        /// </summary>
        private async void VibSetConfig()
        {
            SetConfigSpinnerVisibility = Visibility.Visible;

            // Move the enabled/disables to one 16 bit int as they will all be sent to one
            //      register
            List<ushort> enabledList = new List<ushort>();
            // For example, flags true, false, true, false, false, false give 1 | 4 = 5.
            int enabledBits = 0;
            enabledBits = enabledBits | (ConfigOutputsChecked[0] ? 1 : 0);
            enabledBits = enabledBits | ((ConfigOutputsChecked[1] ? 1 : 0) << 1);
            enabledBits = enabledBits | ((ConfigOutputsChecked[2] ? 1 : 0) << 2);
            enabledBits = enabledBits | ((ConfigOutputsChecked[3] ? 1 : 0) << 3);
            enabledBits = enabledBits | ((ConfigOutputsChecked[4] ? 1 : 0) << 4);
            enabledBits = enabledBits | ((ConfigOutputsChecked[5] ? 1 : 0) << 5);
            enabledList.Add((ushort)enabledBits);

            const int SensorConfig = 6201;
            // Runs off the UI thread. The bool is the success the write reports, and it gates all
            // of the input-type writes below.
            bool result = await Task.Run(() => WriteRemoteRegisters(SensorConfig, enabledList));

            if (result)
            {
                const int AxialConfig = 6202;
                if (!String.IsNullOrEmpty(SelectedInputTypes[0].ToString()))
                {
                    List<ushort> configList = new List<ushort>();
                    configList.Add((ushort)SelectedInputTypes[0]);
                    result = await Task.Run(() => WriteRemoteRegisters(AxialConfig, configList));
                }
                if (!String.IsNullOrEmpty(SelectedInputTypes[1].ToString()))
                {
                    List<ushort> configList = new List<ushort>();
                    configList.Add((ushort)SelectedInputTypes[1]);
                    result = await Task.Run(() => WriteRemoteRegisters(AxialConfig + 1, configList));
                }
                if (!String.IsNullOrEmpty(SelectedInputTypes[2].ToString()))
                {
                    List<ushort> configList = new List<ushort>();
                    configList.Add((ushort)SelectedInputTypes[2]);
                    result = await Task.Run(() => WriteRemoteRegisters(AxialConfig + 2, configList));
                }
                if (!String.IsNullOrEmpty(SelectedInputTypes[3].ToString()))
                {
                    List<ushort> configList = new List<ushort>();
                    configList.Add((ushort)SelectedInputTypes[3]);
                    result = await Task.Run(() => WriteRemoteRegisters(AxialConfig + 3, configList));
                }
                if (!String.IsNullOrEmpty(SelectedInputTypes[4].ToString()))
                {
                    List<ushort> configList = new List<ushort>();
                    configList.Add((ushort)SelectedInputTypes[4]);
                    result = await Task.Run(() => WriteRemoteRegisters(AxialConfig + 4, configList));
                }
                if (!String.IsNullOrEmpty(SelectedInputTypes[5].ToString()))
                {
                    List<ushort> configList = new List<ushort>();
                    configList.Add((ushort)SelectedInputTypes[5]);
                    result = await Task.Run(() => WriteRemoteRegisters(AxialConfig + 5, configList));
                }
            }
            // The spinner hides whatever the writes returned, and no result is shown to the user.
            SetConfigSpinnerVisibility = Visibility.Hidden;
        }

        #endregion

        /// <summary>
        /// Starts one read right away, then arms the timer. ReadLogic is async void, so that first
        /// read is started but not awaited before the timer is set up.
        /// </summary>
        private void BeginPolling()
        {
            //Do one read before polling.
            ReadLogic();
            // The interval is PollingRate in whole seconds; for example, 5 gives a 5 s tick.
            _pollingTimer.Interval = new TimeSpan(0, 0, PollingRate);
            _pollingTimer.Tick += _pollingTimer_Tick;
            ReadButtonText = "Stop Polling";
            _pollingTimer.IsEnabled = true;
            // Set last, so the next ReadVib stops polling instead of starting it again.
            _isPolling = true;
        }

        /// <summary>
        /// One read of three register blocks, issued one after another (each takes the comms lock)
        /// and awaited together, so all updates wait until every block has returned. clickTime is
        /// taken before the reads so every point from this read shares one timestamp.
        /// </summary>
        protected override async void ReadLogic()
        {
            //Temperature is stored as signed int
            //
            //Velocity RMS is an INT
            //  Is in/sec multiplied by 100
            //  Convert it to float (DivBy100)
            //
            //Acceleration is an INT
            //  Is value in G multiplied by 100
            //  Convert it to float (DivBy100)
            //
            //Allign graph points to clicktime
            var clickTime = DateTime.Now;
            // Both raw values are in hundredths, so raw 123 becomes 1.23.
            const double VelocityDivider = 100;
            const double AccelDivider = 100;

            var temperatureTask = Task.Run(() => ReadSerialRevAndTemp());
            // ContinueWith starts its read whenever the earlier task completes, whether it ran to
            // completion or faulted.
            var spectralTask = temperatureTask.ContinueWith(task => ReadSpectralData());
            var overallTask = spectralTask.ContinueWith(task => ReadOverallData());

            // The blocks below must stay in this order. The mm/s values are computed from
            // RmsVelocity and PeakVelocity, which the spectral block sets first. The overall block
            // then overwrites the labels that the spectral block set for the inch view.
            await Task.WhenAll(spectralTask, temperatureTask, overallTask);

            List<ushort> receiveSerialRevAndTemp = temperatureTask.Result;

            if (receiveSerialRevAndTemp != null && receiveSerialRevAndTemp.Count >= 2)
            {
                // The ushort's bytes are reinterpreted as a signed 16-bit value, so raw 65036
                // becomes -500, which is -5.00 C and 23 F.
                byte[] tempBytes = BitConverter.GetBytes(receiveSerialRevAndTemp[0]);
                short tempShortValue = BitConverter.ToInt16(tempBytes, 0);

                TemperatureC = (tempShortValue / 100d);
                TemperatureF = ((TemperatureC * 1.8) + 32);

                // Charted only in the temperature modes, in the unit of the mode.
                if ((VibGraphTypesEnum)GraphTypeSelectedIndex == VibGraphTypesEnum.TempC)
                    UpdateChartData(TemperatureC, clickTime);
                else if ((VibGraphTypesEnum)GraphTypeSelectedIndex == VibGraphTypesEnum.TempF)
                    UpdateChartData(TemperatureF, clickTime);
            }

            // Only registers 0 to 2 of this block are used; the rest are read but ignored.
            // PeakFrequency also uses the velocity divider.
            List<ushort> receiveSpectralData = spectralTask.Result;

            if (receiveSpectralData != null && receiveSpectralData.Count >= 10)
            {
                PeakFrequency = receiveSpectralData[0] / VelocityDivider;
                RmsVelocity = receiveSpectralData[1] / VelocityDivider;
                PeakVelocity = receiveSpectralData[2] / VelocityDivider;
                DataOneLabel = RmsVelocity.ToString("F2");
                DataTwoLabel = PeakVelocity.ToString("F2");
                // Charted here only in the inches per second mode.
                if ((VibGraphTypesEnum)GraphTypeSelectedIndex == VibGraphTypesEnum.VelInInches)
                    UpdateChartData(RmsVelocity, PeakVelocity, clickTime);
            }

            List<ushort> receiveLoResData = overallTask.Result;
            if (receiveLoResData != null && receiveLoResData.Count >= 10)
            {
                // Uses registers 0, 1, 3 and 7 of the overall block. The acceleration values are
                // in hundredths of G.
                PeakAcceleration = receiveLoResData[1] / AccelDivider;
                RmsAcceleration = receiveLoResData[0] / AccelDivider;
                HiFreqRMS = receiveLoResData[7] / AccelDivider;
                CrestAcceleration = PeakAcceleration / RmsAcceleration;
                Kurtosis = receiveLoResData[3];
                // Uses RmsVelocity and PeakVelocity as they stand now. If the spectral block
                // returned nothing this time, the previous read's values are converted.
                RmsVelocityMM = (Math.Round(RmsVelocity*25.4,3));
                PeakVelocityMM = (Math.Round(PeakVelocity*25.4,3));

                // Only the modes that chart overall values appear in this switch. The inch and
                // temperature modes were charted with their own blocks above.
                switch ((VibGraphTypesEnum)GraphTypeSelectedIndex)
                {
                    case VibGraphTypesEnum.Acceleration:
                        DataOneLabel = RmsAcceleration.ToString("F2");
                        DataTwoLabel = PeakAcceleration.ToString("F2");
                        UpdateChartData(RmsAcceleration, PeakAcceleration, clickTime);
                        break;
                    case VibGraphTypesEnum.HiFrqRMS:
                        DataOneLabel = HiFreqRMS.ToString("F2");
                        DataTwoLabel = "";
                        UpdateChartData(HiFreqRMS, clickTime);
                        break;
                    case VibGraphTypesEnum.VelInMm:
                        DataOneLabel = RmsVelocityMM.ToString("F2");
                        DataTwoLabel = PeakVelocityMM.ToString("F2");
                        UpdateChartData(RmsVelocityMM, PeakVelocityMM, clickTime);
                        break;
                    default:
                        break;
                }
            }

            // Nothing to chart when every block failed.
            if (DataPoints1.Count == 0)
                return;

            //Update Charts
            switch ((VibGraphTypesEnum)GraphTypeSelectedIndex)
            {
                // Each case appends the latest raw point to its series, then rescans the whole
                // series to widen the running extremes. The int cast truncates values, so 2.7
                // raises the max only to 2. Because the extremes start at 0, the axis always spans
                // 0.
                case VibGraphTypesEnum.VelInInches:
                    if (DataOneChecked)
                    {
                        ChartDataOne.Add(new SeriesPoint(DataPoints1.Last().DateTime, DataPoints1.Last().Value));
                        foreach (var item in ChartDataOne)
                        {
                            var value = item.Value;
                            if (value < dataOneMin)
                                dataOneMin = (int)value;
                            else if (value > dataOneMax)
                                dataOneMax = (int)value;
                        }
                    }
                    if (DataTwoChecked)
                    {
                        ChartDataTwo.Add(new SeriesPoint(DataPoints2.Last().DateTime, DataPoints2.Last().Value));
                        foreach (var item in ChartDataTwo)
                        {
                            var value = item.Value;
                            if (value < dataTwoMin)
                                dataTwoMin = (int)value;
                            else if (value > dataTwoMax)
                                dataTwoMax = (int)value;
                        }
                    }
                    if (DataOneChecked || DataTwoChecked)
                    {
                        // The shared axis covers both series. An unchecked series keeps its last
                        // extremes, which stay 0 if it has had no point since the last reset.
                        ChartMinValueY = Math.Min(dataOneMin, dataTwoMin);
                        ChartMaxValueY = Math.Max(dataOneMax, dataTwoMax);
                    }
                    break;
                // Same steps as the inch case, applied to the mm/s series.
                case VibGraphTypesEnum.VelInMm:
                    if (DataOneChecked)
                    {
                        ChartDataOne.Add(new SeriesPoint(DataPoints1.Last().DateTime, DataPoints1.Last().Value));
                        foreach (var item in ChartDataOne)
                        {
                            var value = item.Value;
                            if (value < dataOneMin)
                                dataOneMin = (int)value;
                            else if (value > dataOneMax)
                                dataOneMax = (int)value;
                        }
                    }
                    if (DataTwoChecked)
                    {
                        ChartDataTwo.Add(new SeriesPoint(DataPoints2.Last().DateTime, DataPoints2.Last().Value));
                        foreach (var item in ChartDataTwo)
                        {
                            var value = item.Value;
                            if (value < dataTwoMin)
                                dataTwoMin = (int)value;
                            else if (value > dataTwoMax)
                                dataTwoMax = (int)value;
                        }
                    }
                    if (DataOneChecked || DataTwoChecked)
                    {
                        ChartMinValueY = Math.Min(dataOneMin, dataTwoMin);
                        ChartMaxValueY = Math.Max(dataOneMax, dataTwoMax);
                    }
                    break;
                // Same steps again, applied to the acceleration series.
                case VibGraphTypesEnum.Acceleration:
                    if (DataOneChecked)
                    {
                        ChartDataOne.Add(new SeriesPoint(DataPoints1.Last().DateTime, DataPoints1.Last().Value));
                        foreach (var item in ChartDataOne)
                        {
                            var value = item.Value;
                            if (value < dataOneMin)
                                dataOneMin = (int)value;
                            else if (value > dataOneMax)
                                dataOneMax = (int)value;
                        }
                    }
                    if (DataTwoChecked)
                    {
                        ChartDataTwo.Add(new SeriesPoint(DataPoints2.Last().DateTime, DataPoints2.Last().Value));
                        foreach (var item in ChartDataTwo)
                        {
                            var value = item.Value;
                            if (value < dataTwoMin)
                                dataTwoMin = (int)value;
                            else if (value > dataTwoMax)
                                dataTwoMax = (int)value;
                        }
                    }
                    if (DataOneChecked || DataTwoChecked)
                    {
                        ChartMinValueY = Math.Min(dataOneMin, dataTwoMin);
                        ChartMaxValueY = Math.Max(dataOneMax, dataTwoMax);
                    }
                    break;
                // Single-series mode: the axis comes from series one alone, and it is set even
                // when DataOneChecked is off.
                case VibGraphTypesEnum.HiFrqRMS:
                    if (DataOneChecked)
                    {
                        ChartDataOne.Add(new SeriesPoint(DataPoints1.Last().DateTime, DataPoints1.Last().Value));
                        foreach (var item in ChartDataOne)
                        {
                            var value = item.Value;
                            if (value < dataOneMin)
                                dataOneMin = (int)value;
                            else if (value > dataOneMax)
                                dataOneMax = (int)value;
                        }
                    }
                    ChartMinValueY = dataOneMin;
                    ChartMaxValueY = dataOneMax;
                    break;
                // The temperature modes append to series one without checking DataOneChecked.
                case VibGraphTypesEnum.TempF:
                    {
                        ChartDataOne.Add(new SeriesPoint(DataPoints1.Last().DateTime, DataPoints1.Last().Value));
                        foreach (var item in ChartDataOne)
                        {
                            var value = item.Value;
                            if (value < dataOneMin)
                                dataOneMin = (int)value;
                            else if (value > dataOneMax)
                                dataOneMax = (int)value;
                        }
                        ChartMinValueY = dataOneMin;
                        ChartMaxValueY = dataOneMax;
                        break;
                    }
                // Same steps as the Fahrenheit case, in Celsius.
                case VibGraphTypesEnum.TempC:
                    {
                        ChartDataOne.Add(new SeriesPoint(DataPoints1.Last().DateTime, DataPoints1.Last().Value));
                        foreach (var item in ChartDataOne)
                        {
                            var value = item.Value;
                            if (value < dataOneMin)
                                dataOneMin = (int)value;
                            else if (value > dataOneMax)
                                dataOneMax = (int)value;
                        }
                        ChartMinValueY = dataOneMin;
                        ChartMaxValueY = dataOneMax;
                        break;
                    }
                default:
                    break;
            }
        }

        /// <summary>
        /// Reads two registers from 41. ReadLogic requires both to be present but uses only the
        /// first, as the temperature.
        /// </summary>
        private List<ushort> ReadSerialRevAndTemp()
        {
            const int SerialRev = 41;
            return ReadRemoteRegisters(SerialRev, 2);
        }

        /// <summary>
        /// Reads ten registers from 2401, the block ReadLogic takes the peak frequency and the
        /// velocities from.
        /// </summary>
        private List<ushort> ReadSpectralData()
        {
            const int FillModeData = 2401;
            return ReadRemoteRegisters(FillModeData, 10);
        }

        /// <summary>
        /// Reads ten registers from 2451, the block ReadLogic takes the accelerations, kurtosis and
        /// high-frequency RMS from.
        /// </summary>
        private List<ushort> ReadOverallData()
        {
            const int FillModeData = 2451;
            return ReadRemoteRegisters(FillModeData, 10);
        }
    }
}
