using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Threading.Tasks;
using System.Windows.Threading;
using DevExpress.Xpf.Charts;
using System.Windows.Input;
using System.Collections.Concurrent;
using SensorConfigurationTool.Properties;

namespace SensorConfigurationTool.ViewModels
{
    /// <summary>
    ///     Handles the display data for the T-GAGE sensors.
    /// </summary>
    internal class T_GAGEVM : SensorVM
    {
        /// <summary>
        ///     For logic with binding of the graph type (Celsius).
        /// </summary>
        private bool _celsiusChecked;

        /// <summary>
        ///     For logic with binding of the graph type (Fahrenheit).
        /// </summary>
        private bool _fahrenheitChecked;

        /// <summary>
        ///     For logic with binding of the graph type (AmbientCelsius).
        /// </summary>
        private bool _ambientCelsiusChecked;

        /// <summary>
        ///     For logic with binding of the graph type (AmbientFahrenheit).
        /// </summary>
        private bool _ambientFahrenheitChecked;

        /// <summary>
        ///     For logic with binding of the graph type (High Celsius).
        /// </summary>
        private bool _highCelsiusChecked;

        /// <summary>
        ///     For logic with binding of the graph type (High Fahrenheit).
        /// </summary>
        private bool _highFahrenheitChecked;

        /// <summary>
        ///     For logic with binding of the graph type (Low Celsius).
        /// </summary>
        private bool _lowCelsiusChecked;

        /// <summary>
        ///     For logic with binding of the graph type (Low Fahrenheit).
        /// </summary>
        private bool _lowFahrenheitChecked;

        /// <summary>
        ///     For holding all current Celsius data.
        /// </summary>
        public ObservableCollection<SeriesPoint> CelsiusData { get; private set; }

        /// <summary>
        ///     For holding all current Fahrenheit data.
        /// </summary>
        public ObservableCollection<SeriesPoint> FahrenheitData { get; private set; }

        /// <summary>
        ///     For holding all current Ambient Celsius data.
        /// </summary>
        public ObservableCollection<SeriesPoint> AmbientCelsiusData { get; private set; }

        /// <summary>
        ///     For holding all current Ambient Fahrenheit data.
        /// </summary>
        public ObservableCollection<SeriesPoint> AmbientFahrenheitData { get; private set; }

        /// <summary>
        ///     For holding all current High Celsius data.
        /// </summary>
        public ObservableCollection<SeriesPoint> HighCelsiusData { get; private set; }

        /// <summary>
        ///     For holding all current High Fahrenheit data.
        /// </summary>
        public ObservableCollection<SeriesPoint> HighFahrenheitData { get; private set; }

        /// <summary>
        ///     For holding all current Low Celsius data.
        /// </summary>
        public ObservableCollection<SeriesPoint> LowCelsiusData { get; private set; }

        /// <summary>
        ///     For holding all current Low Fahrenheit data.
        /// </summary>
        public ObservableCollection<SeriesPoint> LowFahrenheitData { get; private set; }

        /// <summary>
        ///     Is the Celsius graph selected.
        /// </summary>
        public bool CelsiusChecked
        {
            get
            {
                return _celsiusChecked;
            }
            set
            {
                _celsiusChecked = value;
                NotifyPropertyChanged("CelsiusChecked");
            }
        }

        /// <summary>
        ///     Is the Fahrenheit graph selected.
        /// </summary>
        public bool FahrenheitChecked
        {
            get
            {
                return _fahrenheitChecked;
            }
            set
            {
                _fahrenheitChecked = value;
                NotifyPropertyChanged("FahrenheitChecked");
            }
        }

        /// <summary>
        ///     Is the Ambient Celsius graph selected.
        /// </summary>
        public bool AmbientCelsiusChecked
        {
            get
            {
                return _ambientCelsiusChecked;
            }
            set
            {
                _ambientCelsiusChecked = value;
                NotifyPropertyChanged("AmbientCelsiusChecked");
            }
        }

        /// <summary>
        ///     Is the Ambient Fahrenheit graph selected.
        /// </summary>
        public bool AmbientFahrenheitChecked
        {
            get
            {
                return _ambientFahrenheitChecked;
            }
            set
            {
                _ambientFahrenheitChecked = value;
                NotifyPropertyChanged("AmbientFahrenheitChecked");
            }
        }

        /// <summary>
        ///     Is the High Celsius graph selected.
        /// </summary>
        public bool HighCelsiusChecked
        {
            get
            {
                return _highCelsiusChecked;
            }
            set
            {
                _highCelsiusChecked = value;
                NotifyPropertyChanged("HighCelsiusChecked");
            }
        }

        /// <summary>
        ///     Is the High Fahrenheit graph selected.
        /// </summary>
        public bool HighFahrenheitChecked
        {
            get
            {
                return _highFahrenheitChecked;
            }
            set
            {
                _highFahrenheitChecked = value;
                NotifyPropertyChanged("HighFahrenheitChecked");
            }
        }

        /// <summary>
        ///     Is the Low Celsius graph selected.
        /// </summary>
        public bool LowCelsiusChecked
        {
            get
            {
                return _lowCelsiusChecked;
            }
            set
            {
                _lowCelsiusChecked = value;
                NotifyPropertyChanged("LowCelsiusChecked");
            }
        }

        /// <summary>
        ///     Is the Low Fahrenheit graph selected.
        /// </summary>
        public bool LowFahrenheitChecked
        {
            get
            {
                return _lowFahrenheitChecked;
            }
            set
            {
                _lowFahrenheitChecked = value;
                NotifyPropertyChanged("LowFahrenheitChecked");
            }
        }

        /// <summary>
        ///     Celsius Min
        /// </summary>
        private int celsiusMin;

        /// <summary>
        ///     Celsius Max
        /// </summary>
        private int celsiusMax;

        /// <summary>
        ///     Fahrenheit Min
        /// </summary>
        private int fahrenheitMin;

        /// <summary>
        ///     Fahrenheit Max
        /// </summary>
        private int fahrenheitMax;

        /// <summary>
        ///     Ambient Celsius Min
        /// </summary>
        private int ambientCelsiusMin;

        /// <summary>
        ///     Ambient Celsius Max
        /// </summary>
        private int ambientCelsiusMax;

        /// <summary>
        ///     Ambient Fahrenheit Min
        /// </summary>
        private int ambientFahrenheitMin;

        /// <summary>
        ///     Ambient Fahrenheit Max
        /// </summary>
        private int ambientFahrenheitMax;

        /// <summary>
        ///     High Celsius Min
        /// </summary>
        private int highCelsiusMin;

        /// <summary>
        ///     High Celsius Max
        /// </summary>
        private int highCelsiusMax;

        /// <summary>
        ///     High Fahrenheit Min
        /// </summary>
        private int highFahrenheitMin;

        /// <summary>
        ///     High Fahrenheit Max
        /// </summary>
        private int highFahrenheitMax;

        /// <summary>
        ///     Low Celsius Min
        /// </summary>
        private int lowCelsiusMin;

        /// <summary>
        ///     Low Celsius Max
        /// </summary>
        private int lowCelsiusMax;

        /// <summary>
        ///     Low Fahrenheit Min
        /// </summary>
        private int lowFahrenheitMin;

        /// <summary>
        ///     Low Fahrenheit Max
        /// </summary>
        private int lowFahrenheitMax;

        /// <summary>
        /// Checkbox control.
        /// </summary>
        private bool _readTempEnablePolling;

        /// <summary>
        ///     Is polling enabled for reading the temperature.
        /// </summary>
        public bool ReadTempEnablePolling
        {
            get
            {
                return _readTempEnablePolling;
            }
            set
            {
                _readTempEnablePolling = value;
                NotifyPropertyChanged("ReadTempEnablePolling");
            }
        }

        /// <summary>
        ///     Current Celsius Temperature.
        /// </summary>
        private double _temperatureC;

        /// <summary>
        ///     Current Fahrenheit Temperature.
        /// </summary>
        private double _temperatureF;

        /// <summary>
        ///     Current Celsius Ambient Temperature.
        /// </summary>
        private double _ambientTemperatureC;

        /// <summary>
        ///     Current Fahrenheit Ambient Temperature.
        /// </summary>
        private double _ambientTemperatureF;

        /// <summary>
        ///     Current Celsius High Temperature.
        /// </summary>
        private double _highTemperatureC;

        /// <summary>
        ///     Current Fahrenheit High Temperature.
        /// </summary>
        private double _highTemperatureF;

        /// <summary>
        ///     Current Celsius Low Temperature.
        /// </summary>
        private double _lowTemperatureC;

        /// <summary>
        ///     Current Fahrenheit Low Temperature.
        /// </summary>
        private double _lowTemperatureF;

        /// <summary>
        ///     Current Sensor Output (Value)
        /// </summary>
        private double _output;

        /// <summary>
        ///     Indicates the current alarm state. Can be 0 = Alarm Off, 1 = Alarm On.
        /// </summary>
        private short _alarmState;

        /// <summary>
        ///     Indicates the output designation. Can be 0 = mA output, 1 = Voltage output, 2 = Dual Discrete.
        /// </summary>
        private short _outputDesignation;

        /// <summary>
        ///     Gets the T-GAGE sensor Celsius temperature value.
        /// </summary>
        public double TemperatureC
        {
            get
            {
                return this._temperatureC;
            }
            set
            {
                this._temperatureC = value;
                NotifyPropertyChanged("TemperatureC");
            }
        }

        /// <summary>
        ///     Gets the T-GAGE sensor Fahrenheit temperature value.
        /// </summary>
        public double TemperatureF
        {
            get
            {
                return this._temperatureF;
            }
            set
            {
                this._temperatureF = value;
                NotifyPropertyChanged("TemperatureF");
            }
        }

        /// <summary>
        ///     Gets the T-GAGE sensor Celsius ambient temperature value.
        /// </summary>
        public double AmbientTemperatureC
        {
            get
            {
                return this._ambientTemperatureC;
            }
            set
            {
                this._ambientTemperatureC = value;
                NotifyPropertyChanged("AmbientTemperatureC");
            }
        }

        /// <summary>
        ///     Gets the T-GAGE sensor Fahrenheit ambient temperature value.
        /// </summary>
        public double AmbientTemperatureF
        {
            get
            {
                return this._ambientTemperatureF;
            }
            set
            {
                this._ambientTemperatureF = value;
                NotifyPropertyChanged("AmbientTemperatureF");
            }
        }

        /// <summary>
        ///     Gets the T-GAGE sensor Celsius high temperature value.
        /// </summary>
        public double HighTemperatureC
        {
            get
            {
                return this._highTemperatureC;
            }
            set
            {
                this._highTemperatureC = value;
                NotifyPropertyChanged("HighTemperatureC");
            }
        }

        /// <summary>
        ///     Gets the T-GAGE sensor Fahrenheit high temperature value.
        /// </summary>
        public double HighTemperatureF
        {
            get
            {
                return this._highTemperatureF;
            }
            set
            {
                this._highTemperatureF = value;
                NotifyPropertyChanged("HighTemperatureF");
            }
        }

        /// <summary>
        ///     Gets the T-GAGE sensor Celsius low temperature value.
        /// </summary>
        public double LowTemperatureC
        {
            get
            {
                return this._lowTemperatureC;
            }
            set
            {
                this._lowTemperatureC = value;
                NotifyPropertyChanged("LowTemperatureC");
            }
        }

        /// <summary>
        ///     Gets the T-GAGE sensor Fahrenheit low temperature value.
        /// </summary>
        public double LowTemperatureF
        {
            get
            {
                return this._lowTemperatureF;
            }
            set
            {
                this._lowTemperatureF = value;
                NotifyPropertyChanged("LowTemperatureF");
            }
        }

        /// <summary>
        ///     Gets the T-GAGE sensor output value.
        /// </summary>
        public double Output
        {
            get
            {
                return this._output;
            }
            set
            {
                this._output = value;
                NotifyPropertyChanged("Output");
                // OutputText is built from both Output and OutputDesignation, so both setters
                // raise its change notification. For example, Output 12.5 with designation 0 reads
                // "Output: 12.5 mA".
                NotifyPropertyChanged("OutputText");
            }
        }

        /// <summary>
        ///     Gets the T-GAGE sensor alarm state.
        /// </summary>
        public short AlarmState
        {
            get
            {
                return this._alarmState;
            }
            set
            {
                this._alarmState = value;
                NotifyPropertyChanged("AlarmState");
                // AlarmStateText is derived from this value, so it has to be refreshed whenever
                // the state changes.
                NotifyPropertyChanged("AlarmStateText");
            }
        }

        /// <summary>
        ///     Gets the T-GAGE sensor output designation.
        /// </summary>
        public short OutputDesignation
        {
            get
            {
                return this._outputDesignation;
            }
            set
            {
                this._outputDesignation = value;
                NotifyPropertyChanged("OutputDesignation");
                // OutputText also depends on the designation, so the bound text must be refreshed
                // here as well.
                NotifyPropertyChanged("OutputText");
            }
        }

        /// <summary>
        /// Display text for the output, combining the value with the unit implied by
        /// OutputDesignation.
        /// </summary>
        public string OutputText
        {
            get
            {
                // Only 0, 1 and 2 are recognised. Any other value, including the initial -1, gives
                // "Output: Unknown" and hides the numeric value.
                switch (OutputDesignation)
                {
                    case 0:
                        return "Output: " + Output + " mA";
                    case 1:
                        return "Output: " + Output + " V";
                    case 2:
                        return "Output: " + Output + " Dual Discrete";
                    default:
                        return "Output: Unknown";
                }
            }
        }

        /// <summary>
        ///     T-GAGE alarm state as a string.
        /// </summary>
        public string AlarmStateText
        {
            // Display text for the alarm state. Any value other than 0 or 1, including the initial
            // -1, reads as "Unknown".
            get
            {
                switch (this.AlarmState)
                {
                    case 0:
                        return "Alarm State: Off";
                    case 1:
                        return "Alarm State: On";
                    default:
                        return "Alarm State: Unknown";
                }
            }
        }
        
        /// <summary>
        ///     For handling temp view loaded logic for binding the chart legends.
        /// </summary>
        public ICommand TempViewLoadedCommand { get; private set; }

        /// <summary>
        /// Path of the user's application data folder for this product.
        /// </summary>
        private string _userResourcePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\" + Resources.CompanyName + "\\" + Resources.ProductName;

        public T_GAGEVM()
        {
            SensorDescription = "T-GAGE";
            // Minus one is outside every known case, so OutputText and AlarmStateText show
            // "Unknown" until a real value has been read from the sensor.
            OutputDesignation = -1;
            AlarmState = -1;

            // All eight series start empty. Each one holds the history for one graph type, while
            // DataPoints1 shows only the selected one.
            CelsiusData = new ObservableCollection<SeriesPoint>();
            FahrenheitData = new ObservableCollection<SeriesPoint>();
            AmbientCelsiusData = new ObservableCollection<SeriesPoint>();
            AmbientFahrenheitData = new ObservableCollection<SeriesPoint>();
            HighCelsiusData = new ObservableCollection<SeriesPoint>();
            HighFahrenheitData = new ObservableCollection<SeriesPoint>();
            LowCelsiusData = new ObservableCollection<SeriesPoint>();
            LowFahrenheitData = new ObservableCollection<SeriesPoint>();

            ChartMinValueY = 0;
            ChartMaxValueY = 0;

            ReadButtonText = "Read";

            TempViewLoadedCommand = new ActionCommand(TempViewLoaded);
            // ClearData and GraphTypeChanged override the base class, so the base class's commands
            // and selection changes reach the T-GAGE series.
            ClearDataCommand = new ActionCommand(ClearData);
            ReadTempEnabledChangedCommand = new ActionCommand(ReadTempEnabledChanged);
            ReadTempCommand = new ActionCommand(ReadTemp);

            // The spinner starts hidden, because no read is in progress when the view model is
            // created.
            ReadSpinnerVisibility = Visibility.Hidden;

            // This must run after the eight collections are created, because it enumerates one of
            // them to fill DataPoints1; calling it earlier would enumerate a null collection.
            GraphTypeChanged();

            _isPolling = false;
            // The timer is created disabled and only BeginPolling turns it on, so no tick can fire
            // before the user starts polling.
            _pollingTimer = new DispatcherTimer();
            _pollingTimer.IsEnabled = false;
        }

        /// <summary>
        ///     Called when the view is loaded. Assigns the legend controller to the chartLegend variable to programmatically switch on the charts legend.
        /// </summary>
        private void TempViewLoaded(object legendRef)
        {
            // The "as" cast gives null when the command argument is not a Legend, so chartLegend
            // can be null after this call.
            chartLegend = legendRef as Legend;
        }

        private void BeginPolling()
        {
            // Takes one reading straight away, so the user does not wait a full interval for the
            // first value.
            ReadLogic();

            // PollingRate is taken as whole seconds. For example, a rate of 5 gives a five-second
            // interval.
            _pollingTimer.Interval = new TimeSpan(0, 0, PollingRate);
            _pollingTimer.Tick += _pollingTimer_Tick;

            ReadButtonText = "Stop Polling";

            // The timer is enabled before _isPolling is set, so the flag is only true once ticks
            // can actually occur.
            _pollingTimer.IsEnabled = true;
            // ReadTemp checks this flag to decide whether a button press stops polling or starts a
            // read.
            _isPolling = true;
        }

        /// <summary>
        /// For handling data display when the read button is clicked.
        /// </summary>
        public ICommand ReadTempCommand { get; private set; }
        private void ReadTemp()
        {
            // The _isPolling flag indicates that polling is running; it is set in BeginPolling().
            if (_isPolling)
            {
                StopPolling();
                return;
            }

            if (ReadTempEnablePolling)
            {
                // Polling starts only when the checkbox is ticked. Otherwise a single read is done
                // below.
                BeginPolling();

                // The event is sent after polling has started and is tagged "Polling", so it can
                // be told apart from single reads.
                SendSentryEvent("Read T-GAGE Sensor", new Dictionary<string, string>
                {
                    { "Read_Type", "Polling" }
                },
                SharpRaven.Data.ErrorLevel.Info);

                return;
            }

            ReadLogic();

            // Single reads are tagged "SingleRead" to separate them from polling starts.
            SendSentryEvent("Read T-GAGE Sensor", new Dictionary<string, string>
            {
                { "Read_Type", "SingleRead" }
            },
            SharpRaven.Data.ErrorLevel.Info);
        }

        /// <summary>
        /// Command used to handle the logic for when the polling checkbox is clicked.
        /// </summary>
        public ICommand ReadTempEnabledChangedCommand { get; private set; }
        private void ReadTempEnabledChanged()
        {
            // Polling was checked.
            if (ReadTempEnablePolling)
            {
                // Ticking the box changes only the button text and rate control. Polling itself
                // waits for the next button press.
                ReadButtonText = "Start Polling";
                this.PollingRateEnabled = true;
                return;
            }
            
            // Unticking the box stops any running poll first, so the timer does not keep reading
            // while the button again says "Read".
            StopPolling();
            ReadButtonText = "Read";
            this.PollingRateEnabled = false;
        }

        /// <summary>
        /// For clearing all graph data for all graph types.
        /// </summary>
        protected override void ClearData()
        {
            // DataPoints1 holds copies of the selected series, so it must be cleared along with
            // the source collections or the chart would keep showing old points.
            this.DataPoints1.Clear();

            // Clear the data for all graph types.
            this.CelsiusData.Clear();
            this.FahrenheitData.Clear();
            this.AmbientCelsiusData.Clear();
            this.AmbientFahrenheitData.Clear();
            this.HighCelsiusData.Clear();
            this.HighFahrenheitData.Clear();
            this.LowCelsiusData.Clear();
            this.LowFahrenheitData.Clear();

            // The Y-axis limits go back to zero together with the data, matching the state set in
            // the constructor.
            this.ChartMinValueY = 0;
            this.ChartMaxValueY = 0;
        }

        /// <summary>
        /// For changing which graph type is displayed.
        /// </summary>
        protected override void GraphTypeChanged()
        {
            // The chart series is rebuilt from scratch. Without this clear, the points of the
            // newly chosen series would be appended after those of the previous one.
            this.DataPoints1.Clear();

            // The selected index is cast straight to the enum. An index with no matching case
            // leaves DataPoints1 empty and DataNameOne unchanged.
            TGAGEGraphTypesEnum type = (TGAGEGraphTypesEnum)GraphTypeSelectedIndex;

            switch (type)
            {
                case TGAGEGraphTypesEnum.TempC:
                    // DataNameOne labels the single chart series, so it changes together with the
                    // data that is copied in.
                    this.DataNameOne = "Temperature (C)";
                    foreach (SeriesPoint point in this.CelsiusData)
                    {
                        // Each point's time and value are copied into a new pair, so later changes
                        // to CelsiusData do not reach the chart until this method runs again.
                        this.DataPoints1.Add(new KeyValuePair<DateTime, double>(point.DateTimeArgument, point.Value));
                    }
                    break;
                case TGAGEGraphTypesEnum.TempF:
                    this.DataNameOne = "Temperature (F)";
                    foreach (SeriesPoint point in this.FahrenheitData)
                    {
                        this.DataPoints1.Add(new KeyValuePair<DateTime, double>(point.DateTimeArgument, point.Value));
                    }
                    break;
                case TGAGEGraphTypesEnum.AmbientTempC:
                    this.DataNameOne = "Ambient Temperature (C)";
                    foreach (SeriesPoint point in this.AmbientCelsiusData)
                    {
                        this.DataPoints1.Add(new KeyValuePair<DateTime, double>(point.DateTimeArgument, point.Value));
                    }
                    break;
                case TGAGEGraphTypesEnum.AmbientTempF:
                    this.DataNameOne = "Ambient Temperature (F)";
                    foreach (SeriesPoint point in this.AmbientFahrenheitData)
                    {
                        this.DataPoints1.Add(new KeyValuePair<DateTime, double>(point.DateTimeArgument, point.Value));
                    }
                    break;
                case TGAGEGraphTypesEnum.HighTempC:
                    this.DataNameOne = "High Temperature (C)";
                    foreach (SeriesPoint point in this.HighCelsiusData)
                    {
                        this.DataPoints1.Add(new KeyValuePair<DateTime, double>(point.DateTimeArgument, point.Value));
                    }
                    break;
                case TGAGEGraphTypesEnum.HighTempF:
                    this.DataNameOne = "High Temperature (F)";
                    foreach (SeriesPoint point in this.HighFahrenheitData)
                    {
                        this.DataPoints1.Add(new KeyValuePair<DateTime, double>(point.DateTimeArgument, point.Value));
                    }
                    break;
                case TGAGEGraphTypesEnum.LowTempC:
                    this.DataNameOne = "Low Temperature (C)";
                    foreach (SeriesPoint point in this.LowCelsiusData)
                    {
                        this.DataPoints1.Add(new KeyValuePair<DateTime, double>(point.DateTimeArgument, point.Value));
                    }
                    break;
                case TGAGEGraphTypesEnum.LowTempF:
                    this.DataNameOne = "Low Temperature (F)";
                    foreach (SeriesPoint point in this.LowFahrenheitData)
                    {
                        this.DataPoints1.Add(new KeyValuePair<DateTime, double>(point.DateTimeArgument, point.Value));
                    }
                    break;
            }
        }

        /// <summary>
        /// Function for reading the input registers used when programming a T-GAGE sensor.
        /// </summary>
        /// <returns>
        /// A list of unsigned shorts representing the register data.
        /// </returns>
        private List<ushort> ReadInputRegistersForProgram()
        {
            return ReadRemoteRegisters(2, 8);
        }

        /// <summary>
        /// One read of the realtime registers: [0] is the temperature and [1] the ambient
        /// temperature, each a signed value in twentieths of a degree Celsius. The points are added
        /// to the series and the chart data is rebuilt for the graph type shown.
        /// </summary>
        protected override async void ReadLogic()
        {
            ReadSpinnerVisibility = Visibility.Visible;

            List<ushort> registers = await Task.Run(() => ReadRealtimeData());

            if (registers.Count >= 3)
            {
                TemperatureC = (short)registers[0] / 20.0;
                TemperatureF = TemperatureC * 1.8 + 32;
                AmbientTemperatureC = (short)registers[1] / 20.0;
                AmbientTemperatureF = AmbientTemperatureC * 1.8 + 32;

                DateTime readTime = DateTime.Now;
                CelsiusData.Add(new SeriesPoint(readTime, TemperatureC));
                FahrenheitData.Add(new SeriesPoint(readTime, TemperatureF));
                AmbientCelsiusData.Add(new SeriesPoint(readTime, AmbientTemperatureC));
                AmbientFahrenheitData.Add(new SeriesPoint(readTime, AmbientTemperatureF));
                GraphTypeChanged();
            }

            ReadSpinnerVisibility = Visibility.Hidden;
        }

        /// <summary>
        /// Function for reading realtime data from the T-GAGE sensor. 
        /// </summary>
        /// <returns>
        /// A list of unsigned shorts representing the sensors realtime data.
        /// </returns>
        private List<ushort> ReadRealtimeData()
        {
            return ReadRemoteRegisters(400, 3);
        }
    }
}
