/*
 * Drives the temperature and humidity sensor screen. It reads device registers through
 * ReadRemoteRegisters and WriteRemoteRegisters, scales them into Celsius, Fahrenheit and percent
 * humidity, and keeps a time series for each. ReadLogic appends every good read to all three
 * series and puts the selected one in DataPoints1; GraphTypeChanged rebuilds DataPoints1 from the
 * stored series when the selection changes. A separate calibration path loads serial, model,
 * versions and the calibration block into TemperatureCalList and HumCalList, writes edited values
 * back, and adds a line to a per-user log file that GenerateTempCal opens and ClearTempCal
 * deletes.
 */
#region Using Directives
using DevExpress.Xpf.Charts;
using SharpRaven.Data;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using System.IO.Ports;
using SensorConfigurationTool.Properties;
#endregion

namespace SensorConfigurationTool.ViewModels
{
    public class TempHumidityVM : SensorVM
    {
        #region properties
        /// <summary>
        /// Full history of every good read, one series per unit. These are kept whatever graph is
        /// shown, so GraphTypeChanged can rebuild the chart from them.
        /// </summary>
        public ObservableCollection<SeriesPoint> CelsiusData { get; private set; }
        public ObservableCollection<SeriesPoint> FahrenheitData { get; private set; }
        public ObservableCollection<SeriesPoint> HumidityData { get; private set; }

        private bool _celsiusChecked;
        public bool CelsiusChecked
        {
            get
            {
                return _celsiusChecked;
            }
            set { _celsiusChecked = value; NotifyPropertyChanged(
                "CelsiusChecked"); }
        }
        private bool _fahrenheitChecked;
        public bool FahrenheitChecked
        {
            get { return _fahrenheitChecked; }
            set { _fahrenheitChecked = value; NotifyPropertyChanged("FahrenheitChecked"); }
        }
        private bool _humidityChecked;
        public bool HumidityChecked
        {
            get { return _humidityChecked; }
            set { _humidityChecked = value; NotifyPropertyChanged("HumidityChecked"); }
        }
        #endregion

        #region Calibration properties

        int celsiusMin;
        int celsiusMax;

        int fahrenheitMin;
        int fahrenheitMax;

        int humidityMin;
        int humidityMax;
        private Visibility _getTempCalSpinnerVisibility;
        public Visibility GetTempCalSpinnerVisibility
        {
            get { return _getTempCalSpinnerVisibility; }
            set { _getTempCalSpinnerVisibility = value; NotifyPropertyChanged("GetTempCalSpinnerVisibility"); }
        }
        private bool _tempCalEnabled;
        public bool TempCalEnabled
        {
            get { return _tempCalEnabled; }
            set { _tempCalEnabled = value; NotifyPropertyChanged("TempCalEnabled"); }
        }

        private bool _readTempEnablePolling;
        public bool ReadTempEnablePolling
        {
            get { return _readTempEnablePolling; }
            set { _readTempEnablePolling = value; NotifyPropertyChanged("ReadTempEnablePolling"); }
        }

        /// <summary>
        /// A value of 0 means the offset point is shown and edited in Celsius; any other value
        /// means Fahrenheit. TempCalDegreeTypeChanged converts the stored offset values when this
        /// changes.
        /// </summary>
        private int _tempCalDegreeType;
        public int TempCalDegreeType
        {
            get { return _tempCalDegreeType; }
            set { _tempCalDegreeType = value; NotifyPropertyChanged("TempCalDegreeType"); }
        }

        private bool _calTempEnabled;

        public bool CalTempEnabled
        {
            get { return _calTempEnabled; }
            set { _calTempEnabled = value; NotifyPropertyChanged("CalTempEnabled"); }
        }

        private bool _calHumidityEnabled;

        public bool CalHumidityEnabled
        {
            get { return _calHumidityEnabled; }
            set { _calHumidityEnabled = value; NotifyPropertyChanged("CalHumidityEnabled"); }
        }

        private string _calSerialText;
        public string CalSerialText
        {
            get { return _calSerialText; }
            set { _calSerialText = value; NotifyPropertyChanged("CalSerialText"); }
        }
        private string _calModelText;
        public string CalModelText
        {
            get { return _calModelText; }
            set { _calModelText = value; NotifyPropertyChanged("CalModelText"); }
        }
        private string _calFWVersionText;
        public string CalFWVersionText
        {
            get { return _calFWVersionText; }
            set { _calFWVersionText = value; NotifyPropertyChanged("CalFWVersionText"); }
        }

        private string _calEPVersionText;
        public string CalEPVersionText
        {
            get { return _calEPVersionText; }
            set { _calEPVersionText = value; NotifyPropertyChanged("CalEPVersionText"); }
        }

        /// <summary>
        /// Per-user folder under the application-data directory, named from the resource company
        /// and product names; the calibration log file lives here and GenerateTempCal creates the
        /// folder if needed.
        /// </summary>
        private string _userResourcePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                + "\\" + Resources.CompanyName + "\\" + Resources.ProductName;


        #endregion

        #region Constructor

        public TempHumidityVM()
        {
            SensorDescription = "Temp & Humidity";
            CelsiusData = new ObservableCollection<SeriesPoint>();
            FahrenheitData = new ObservableCollection<SeriesPoint>();
            HumidityData = new ObservableCollection<SeriesPoint>();

            ChartMinValueY = 0;
            ChartMaxValueY = 0;

            ReadButtonText = "Read";

            TempViewLoadedCommand = new ActionCommand(TempViewLoaded);
            ClearDataCommand = new ActionCommand(ClearData);

            TempCalEnabledChangedCommand = new ActionCommand(TempCalEnabledChanged);
            ReadTempEnabledChangedCommand = new ActionCommand(ReadTempEnabledChanged);
            ReadTempCommand = new ActionCommand(ReadTemp);
            GetTempCalCommand = new ActionCommand(GetTempCal);
            SetTempCalCommand = new ActionCommand(SetTempCal);
            GenerateTempCalCommand = new ActionCommand(GenerateTempCal);
            ClearTempCalCommand = new ActionCommand(ClearTempCal);
            TempCalDegreeTypeChangedCommand = new ActionCommand(TempCalDegreeTypeChanged);

            GetTempCalSpinnerVisibility = Visibility.Hidden;
            ReadSpinnerVisibility = Visibility.Hidden;

            // The lists start with one zeroed offset point and eight zeroed humidity points. This
            // is the same shape GetTempCal builds and the shape that SetTempCal's indexes 0 to 7
            // rely on.
            TemperatureCalList = new ObservableCollection<TempHumCalItem>();

            TemperatureCalList.Add(new TempHumCalItem("Offset Point", 0, 0));

            HumCalList = new ObservableCollection<TempHumCalItem>();

            for (var i = 0; i < 8; i++)
            {
                HumCalList.Add(new TempHumCalItem("Point " + (i + 1), 0, 0));
            }

            // Sets the series name and fills DataPoints1 for the first graph selection. It
            // enumerates the series, so they must already exist at this point.
            GraphTypeChanged();

            _isPolling = false;
            // The timer stays off until BeginPolling sets its interval and enables it.
            _pollingTimer = new DispatcherTimer();
            _pollingTimer.IsEnabled = false;
        }
        #endregion

        #region Temp and Humidity Calibration properties
        public ObservableCollection<TempHumCalItem> TemperatureCalList { get; set; }
        public ObservableCollection<TempHumCalItem> HumCalList { get; set; }
        #endregion

        #region main sensor properties
        private double _temperatureC;
        public double TemperatureC
        {
            get { return _temperatureC; }
            set { _temperatureC = value; NotifyPropertyChanged("TemperatureC"); }
        }
        private double _temperatureF;

        public double TemperatureF
        {
            get { return _temperatureF; }
            set { _temperatureF = value; NotifyPropertyChanged("TemperatureF"); }
        }
        private double _humidity;

        public double Humidity
        {
            get { return _humidity; }
            set { _humidity = value; NotifyPropertyChanged("Humidity"); }
        }
        #endregion

        #region view loaded

        public ICommand TempViewLoadedCommand { get; private set; }

        /// <summary>
        /// The view passes its chart legend as the command parameter. Anything that is not a Legend
        /// leaves chartLegend null.
        /// </summary>
        private void TempViewLoaded(object legendRef)
        {
            chartLegend = legendRef as Legend;
        }
        #endregion

        #region polling

        /// <summary>
        /// Reads once right away so the first value does not wait a full interval, then lets the
        /// timer take over. Changing the button text to Stop Polling means the next ReadTemp call
        /// stops polling.
        /// </summary>
        private void BeginPolling()
        {
            ReadLogic();
            // TimeSpan(0, 0, PollingRate) makes the interval PollingRate whole seconds, so 5 gives
            // 5 s.
            _pollingTimer.Interval = new TimeSpan(0, 0, PollingRate);
            _pollingTimer.Tick += _pollingTimer_Tick;
            ReadButtonText = "Stop Polling";
            _pollingTimer.IsEnabled = true;
            _isPolling = true;
        }

        #endregion
        #region Read

        /// <summary>
        /// Shows the spinner and reads four registers from address 1 on a worker thread. After the
        /// await, it updates the bound values and collections. A null or short result changes
        /// nothing except hiding the spinner again.
        /// </summary>
        protected override async void ReadLogic()
        {
            ReadSpinnerVisibility = Visibility.Visible;

            var inputRegisters = await Task.Run(() => ReadRemoteRegisters(1, 4));


            if (inputRegisters != null && inputRegisters.Count >= 4)
            {
                // Registers 0 and 1 are signed twentieths of a degree, so the short cast keeps
                // negatives: 500 gives 25.0 and 65516 becomes -20, giving -1.0. Register 3 is
                // hundredths of a percent, so 4550 gives 45.5. Register 2 is not used.
                TemperatureC = (short)inputRegisters[0] / 20.0;
                TemperatureF = (short)inputRegisters[1] / 20.0;
                Humidity = inputRegisters[3] / 100.0;

                // One timestamp serves all three series, so their points line up when the graph
                // type is switched.
                DateTime readTime = DateTime.Now;

                CelsiusData.Add(new SeriesPoint(readTime, TemperatureC));
                FahrenheitData.Add(new SeriesPoint(readTime, TemperatureF));
                HumidityData.Add(new SeriesPoint(readTime, Humidity));

                // Only the selected unit goes into DataPoints1; the other units wait in their
                // series until the graph is switched.
                switch ((TempHumidityGraphTypesEnum)GraphTypeSelectedIndex)
                {
                    case TempHumidityGraphTypesEnum.TempC:
                        DataPoints1.Add(new KeyValuePair<DateTime, double>(readTime, TemperatureC));
                        break;
                    case TempHumidityGraphTypesEnum.TempF:
                        DataPoints1.Add(new KeyValuePair<DateTime, double>(readTime, TemperatureF));
                        break;
                    case TempHumidityGraphTypesEnum.Humidity:
                        DataPoints1.Add(new KeyValuePair<DateTime, double>(readTime, Humidity));
                        break;
                }

                // Each series' newest value widens the Y range after rounding away from zero, so
                // 25.05 becomes 26 and -3.2 becomes -4. The range starts at 0 and only grows, so
                // it always includes 0 and covers all three units, not only the one shown.
                if (CelsiusData.Count > 0)
                {
                    double ymax = CelsiusData[CelsiusData.Count - 1].Value;
                    int yint = Convert.ToInt32(Math.Sign(ymax) * Math.Ceiling(Math.Abs(ymax)));
                    ChartMinValueY = Math.Min(ChartMinValueY, yint);
                    ChartMaxValueY = Math.Max(ChartMaxValueY, yint);
                }

                if (FahrenheitData.Count > 0)
                {
                    double ymax = FahrenheitData[FahrenheitData.Count - 1].Value;
                    int yint = Convert.ToInt32(Math.Sign(ymax) * Math.Ceiling(Math.Abs(ymax)));
                    ChartMinValueY = Math.Min(ChartMinValueY, yint);
                    ChartMaxValueY = Math.Max(ChartMaxValueY, yint);
                }

                if (HumidityData.Count > 0)
                {
                    double ymax = HumidityData[HumidityData.Count - 1].Value;
                    int yint = Convert.ToInt32(Math.Sign(ymax) * Math.Ceiling(Math.Abs(ymax)));
                    ChartMinValueY = Math.Min(ChartMinValueY, yint);
                    ChartMaxValueY = Math.Max(ChartMaxValueY, yint);
                }

            }
            ReadSpinnerVisibility = Visibility.Hidden;

        }

        public ICommand ReadTempCommand { get; private set; }
        /// <summary>
        /// One button for three actions. While polling, it stops; otherwise it starts polling or
        /// does a single read, following the polling checkbox, and reports which one as an info
        /// event.
        /// </summary>
        private void ReadTemp()
        {
            if (_isPolling)
            {
                StopPolling();
            }
            else
            {
                if (ReadTempEnablePolling)
                {
                    BeginPolling();
                    SendSentryEvent("Read TempHumidity Sensor", new Dictionary<string, string>() { { "Read_Type", "Polling" } }, ErrorLevel.Info);
                }

                else
                {
                    ReadLogic();
                    SendSentryEvent("Read TempHumidity Sensor", new Dictionary<string, string>() { { "Read_Type", "SingleRead" } }, ErrorLevel.Info);
                }
            }
        }

        public ICommand ReadTempEnabledChangedCommand { get; private set; }
        /// <summary>
        /// With polling enabled this only relabels the button, and polling starts on the next
        /// ReadTemp. Turning it off also stops any polling in progress.
        /// </summary>
        private void ReadTempEnabledChanged()
        {
            if (ReadTempEnablePolling)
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

        #endregion

        #region clear



        /// <summary>
        /// Resets every series and the Y range together. Without the range reset, the old range
        /// would stay after the data is gone.
        /// </summary>
        protected override void ClearData()
        {
            DataPoints1.Clear();
            CelsiusData.Clear();
            FahrenheitData.Clear();
            HumidityData.Clear();

            ChartMinValueY = 0;
            ChartMaxValueY = 0;

        }

        #endregion

        #region graph type
        /// <summary>
        /// Rebuilds DataPoints1 from the stored series chosen by the selected index. An index that
        /// matches none of the three cases leaves the chart empty under the old name.
        /// </summary>
        protected override void GraphTypeChanged()
        {
            DataPoints1.Clear();
            switch ((TempHumidityGraphTypesEnum)GraphTypeSelectedIndex)
            {
                case TempHumidityGraphTypesEnum.TempC:
                    DataNameOne = "Temperature (C)";

                    foreach (var celsiusDatum in CelsiusData)
                    {
                        DataPoints1.Add(new KeyValuePair<DateTime, double>(celsiusDatum.DateTimeArgument, celsiusDatum.Value));
                    }
                    break;
                case TempHumidityGraphTypesEnum.TempF:
                    DataNameOne = "Temperature (F)";
                    foreach (var fahrenheitDatum in FahrenheitData)
                    {
                        DataPoints1.Add(new KeyValuePair<DateTime, double>(fahrenheitDatum.DateTimeArgument, fahrenheitDatum.Value));
                    }
                    break;
                case TempHumidityGraphTypesEnum.Humidity:
                    DataNameOne = "% Humidity";
                    foreach (var humidityDatum in HumidityData)
                    {
                        DataPoints1.Add(new KeyValuePair<DateTime, double>(humidityDatum.DateTimeArgument, humidityDatum.Value));
                    }
                    break;
            }
        }
        #endregion

        #region calibration
        public ICommand TempCalEnabledChangedCommand { get; private set; }
        /// <summary>
        /// Both calibration sections follow this single enable switch.
        /// </summary>
        private void TempCalEnabledChanged()
        {
            if (TempCalEnabled)
            {
                CalTempEnabled = true;
                CalHumidityEnabled = true;
            }
            else
            {
                CalTempEnabled = false;
                CalHumidityEnabled = false;
            }
        }

        public ICommand TempCalDegreeTypeChangedCommand { get; private set; }
        /// <summary>
        /// Converts the offset point in place into the newly chosen unit. With 0 it converts to
        /// Celsius, so 77 becomes 25; otherwise it converts to Fahrenheit, so 25 becomes 77. It
        /// assumes the stored values are in the other unit, so it must run once for each real
        /// change of unit.
        /// </summary>
        private void TempCalDegreeTypeChanged()
        {
            if (TemperatureCalList != null && TemperatureCalList.Count > 0)
            {
                if (TempCalDegreeType == 0)
                {
                    TemperatureCalList[0].Factory = (((float)TemperatureCalList[0].Factory - 32) * 5) / 9;
                    TemperatureCalList[0].Desired = (((float)TemperatureCalList[0].Desired - 32) * 5) / 9;
                }
                else
                {
                    TemperatureCalList[0].Factory = ((float)TemperatureCalList[0].Factory * 9) / 5 + 32;
                    TemperatureCalList[0].Desired = ((float)TemperatureCalList[0].Desired * 9) / 5 + 32;
                }
            }
        }
        #endregion

        #region GetTempCal

        public ICommand GetTempCalCommand { get; private set; }
        /// <summary>
        /// Reads in three stages, each only if the stage before returned enough registers: identity
        /// at 4101, versions at 4301, then the 19-register calibration block at 2001. A failed
        /// stage leaves the later fields as they were and just hides the spinner.
        /// </summary>
        private async void GetTempCal()
        {
            GetTempCalSpinnerVisibility = Visibility.Visible;

            var serialregisters = await Task.Run(() => ReadRemoteRegisters(4101, 4));

            if (serialregisters != null && serialregisters.Count >= 4)
            {
                // Each register pair is a 32-bit number with the high word first, so 0x0001 and
                // 0x86A0 give 100000.
                CalSerialText = Convert.ToInt32(((serialregisters[0] << 16) | serialregisters[1])).ToString();
                CalModelText = Convert.ToInt32(((serialregisters[2] << 16) | serialregisters[3])).ToString();

                var versionregisters = await Task.Run(() => ReadRemoteRegisters(4301, 10));

                if (versionregisters != null && versionregisters.Count >= 10)
                {
                    // Each version is a 32-bit number from two registers followed by three parts;
                    // registers 0, 12, 1, 4, 2 give "12 v1.4.2".
                    CalFWVersionText = Convert.ToInt32(((versionregisters[0] << 16) | versionregisters[1])).ToString() + " v" + versionregisters[2].ToString() + "." +  versionregisters[3].ToString() + "." + versionregisters[4].ToString();
                    CalEPVersionText = Convert.ToInt32(((versionregisters[5] << 16) | versionregisters[6])).ToString() + " v" + versionregisters[7].ToString() + "." + versionregisters[8].ToString() + "." + versionregisters[9].ToString();

                    var tempCal = await Task.Run(() => ReadRemoteRegisters(2001, 19));

                    if (tempCal != null && tempCal.Count >= 19)
                    {
                        // Register 0 is the enable flag, and only the value 1 counts as enabled.
                        if (tempCal[0] == 1)
                        {
                            TempCalEnabled = true;
                        }
                        else
                        {
                            TempCalEnabled = false;
                        }

                        // New collections replace the old ones. The change notification moves
                        // bindings to them, and the Adds that follow reach the view as collection
                        // changes.
                        TemperatureCalList = new ObservableCollection<TempHumCalItem>();
                        NotifyPropertyChanged("TemperatureCalList");

                        if (TempCalDegreeType == 0)
                        {
                            // Offset factory and desired values are signed twentieths of a degree
                            // Celsius, so 500 gives 25; in Fahrenheit mode they are converted, so
                            // 25 shows as 77.
                            TemperatureCalList.Add(new TempHumCalItem("Offset Point", (short)tempCal[1] / 20f, (short)tempCal[2] / 20f));
                        }
                        else
                        {
                            TemperatureCalList.Add(new TempHumCalItem("Offset Point", ((short)tempCal[1] / 20f) * 1.8 + 32, ((short)tempCal[2] / 20f) * 1.8 + 32));
                        }

                        HumCalList = new ObservableCollection<TempHumCalItem>();
                        NotifyPropertyChanged("HumCalList");

                        // Registers 3 to 18 hold eight factory/desired pairs in hundredths of a
                        // percent. Point i sits at 2i+3 and 2i+4, so point 1 uses registers 3 and
                        // 4, and 4550 gives 45.5.
                        for (var i = 0; i < 8; i++)
                        {
                            HumCalList.Add(new TempHumCalItem("Point " + (i + 1), tempCal[i * 2 + 3] / 100.0, tempCal[i * 2 + 4] / 100.0));
                        }

                    }
                }
            }

            GetTempCalSpinnerVisibility = Visibility.Hidden;
        }
        #endregion

        #region SetTempCal

        public ICommand SetTempCalCommand { get; private set; }
        /// <summary>
        /// Reads the model first and writes only for the four listed models. If the read fails, the
        /// model stays empty and the message is shown. The written block is the enable flag, the
        /// offset pair and the humidity pairs, in the layout GetTempCal reads.
        /// </summary>
        private async void SetTempCal()
        {

            GetTempCalSpinnerVisibility = Visibility.Visible;

            string serial = "";
            string model = "";

            var serialregisters = await Task.Run(() => ReadRemoteRegisters(4101, 4));

            if (serialregisters != null && serialregisters.Count >= 4)
            {
                serial = Convert.ToInt32(((serialregisters[0] << 16) | serialregisters[1])).ToString();
                model = Convert.ToInt32(((serialregisters[2] << 16) | serialregisters[3])).ToString();
            }

            if (model == "25898" || model == "25895" || model == "85306" || model == "85309")
            {
                TempHumCalLogItem logFileLine = new TempHumCalLogItem();

                logFileLine.Serial = serial;
                logFileLine.Model = model;
                logFileLine.SlaveID = SlaveID.ToString();

                List<ushort> TempHumCal = new List<ushort>();

                // The flag is 1 when enabled and 0 otherwise, matching GetTempCal's test of
                // register 0 against 1.
                if (!TempCalEnabled)
                {
                    TempHumCal.Add(0);
                }
                else
                {
                    TempHumCal.Add(1);
                }

                logFileLine.Enabled = TempCalEnabled;

                if (TempCalDegreeType == 0)
                {
                    // Converted back to twentieths of a degree Celsius and rounded to the nearest,
                    // so 25.04 gives 501 and 0.35 (read from 7) gives 7 again.
                    TempHumCal.Add((ushort)Math.Round(TemperatureCalList[0].Factory * 20));
                    TempHumCal.Add((ushort)Math.Round(TemperatureCalList[0].Desired * 20));

                    // The log keeps the values as entered, labelled with the unit they were
                    // entered in.
                    logFileLine.FactoryTemp = TemperatureCalList[0].Factory.ToString()  + " °C";
                    logFileLine.DesiredTemp = TemperatureCalList[0].Desired.ToString()  + " °C";
                }
                else
                {
                    // Fahrenheit entries are converted to Celsius before scaling, so 77 becomes 25
                    // and then 500.
                    TempHumCal.Add((ushort)Math.Round(((TemperatureCalList[0].Factory - 32) / 1.8) * 20));
                    TempHumCal.Add((ushort)Math.Round(((TemperatureCalList[0].Desired - 32) / 1.8) * 20));

                    logFileLine.FactoryTemp = TemperatureCalList[0].Factory.ToString()  + " °F";
                    logFileLine.DesiredTemp = TemperatureCalList[0].Desired.ToString()  + " °F";
                }

                // Stored in hundredths of a percent, rounded, so 45.5 gives 4550. With eight points the
                // list holds 1 + 2 + 16 = 19 values, the size of the block at 2001.
                for (int i = 0; i < HumCalList.Count; i++)
                {
                    TempHumCal.Add((ushort)Math.Round(HumCalList[i].Factory * 100));
                    TempHumCal.Add((ushort)Math.Round(HumCalList[i].Desired * 100));
                }

                // Indexes 0 to 7 rely on HumCalList holding eight points, which is how the
                // constructor and GetTempCal both build it.
                logFileLine.FactoryHum1 = HumCalList[0].Factory;
                logFileLine.DesiredHum1 = HumCalList[0].Desired;

                logFileLine.FactoryHum2 = HumCalList[1].Factory;
                logFileLine.DesiredHum2 = HumCalList[1].Desired;

                logFileLine.FactoryHum3 = HumCalList[2].Factory;
                logFileLine.DesiredHum3 = HumCalList[2].Desired;

                logFileLine.FactoryHum4 = HumCalList[3].Factory;
                logFileLine.DesiredHum4 = HumCalList[3].Desired;

                logFileLine.FactoryHum5 = HumCalList[4].Factory;
                logFileLine.DesiredHum5 = HumCalList[4].Desired;

                logFileLine.FactoryHum6 = HumCalList[5].Factory;
                logFileLine.DesiredHum6 = HumCalList[5].Desired;

                logFileLine.FactoryHum7 = HumCalList[6].Factory;
                logFileLine.DesiredHum7 = HumCalList[6].Desired;

                logFileLine.FactoryHum8 = HumCalList[7].Factory;
                logFileLine.DesiredHum8 = HumCalList[7].Desired;

                // Awaited so that the version read and the log entry come after the write has
                // finished.
                await Task.Run(() => WriteRemoteRegisters(2001, TempHumCal));

                var versionregisters = await Task.Run(() => ReadRemoteRegisters(4301, 10));

                if (versionregisters != null && versionregisters.Count >= 2)
                {
                    logFileLine.FirmwareVersion = Convert.ToInt32(((versionregisters[0] << 16) | versionregisters[1])).ToString() + " v" + versionregisters[2].ToString() + "." + versionregisters[3].ToString() + "." + versionregisters[4].ToString();
                    logFileLine.EepromVersion = Convert.ToInt32(((versionregisters[5] << 16) | versionregisters[6])).ToString() + " v" + versionregisters[7].ToString() + "." + versionregisters[8].ToString() + "." + versionregisters[9].ToString();
                }

                // Date and time are local and use the current culture's short date and long time
                // formats.
                logFileLine.Date = DateTime.Now.ToShortDateString();
                logFileLine.Time = DateTime.Now.ToLongTimeString();

                // Adds one line to the log in the per-user folder for each call that reaches this
                // point; GenerateTempCal shows this file and ClearTempCal deletes it.
                TempHumCalLogService.WriteLogFileLine(_userResourcePath + "\\" + Resources.TemperatureCalibrationFile, logFileLine);
            }
            else
            {
                MessageBox.Show("Manual calibration not supported on this model.");
            }

            GetTempCalSpinnerVisibility = Visibility.Hidden;
        }
        #endregion

        #region Generate Calibration Log

        public ICommand GenerateTempCalCommand { get; private set; }
        /// <summary>
        /// Makes sure the per-user folder exists, then opens a viewer window on the calibration log
        /// file.
        /// </summary>
        private void GenerateTempCal()
        {
            GetTempCalSpinnerVisibility = Visibility.Visible;
            System.IO.Directory.CreateDirectory(_userResourcePath);
            TempHumLogViewer form = new TempHumLogViewer(_userResourcePath + "\\" + Resources.TemperatureCalibrationFile);
            GetTempCalSpinnerVisibility = Visibility.Hidden;
            form.Show();
        }

        #endregion

        #region Clear Calibration Log

        public ICommand ClearTempCalCommand { get; private set; }
        private void ClearTempCal()
        {
            GetTempCalSpinnerVisibility = Visibility.Visible;
            // File.Delete raises no error when the log file is absent, but a missing folder does
            // raise one.
            File.Delete(_userResourcePath + "\\" + Resources.TemperatureCalibrationFile);
            GetTempCalSpinnerVisibility = Visibility.Hidden;
        }
        #endregion

        #region Temp Hum Calibration Item

        /// <summary>
        /// One editable calibration row with a label and factory and desired readings. It raises
        /// its own property changes, so edits and TempCalDegreeTypeChanged's in-place conversions
        /// reach bound views.
        /// </summary>
        public class TempHumCalItem : INotifyPropertyChanged
        {

            private string _label;

            public string Label
            {
                get { return _label; }
                set { _label = value; NotifyPropertyChanged("Label"); }
            }

            private double _factory;

            public double Factory
            {
                get { return _factory; }
                set { _factory = value; NotifyPropertyChanged("Factory"); }
            }

            private double _desired;

            public double Desired
            {
                get { return _desired; }
                set { _desired = value; NotifyPropertyChanged("Desired"); }
            }

            public TempHumCalItem(string label, double factory, double desired)
            {
                Label = label;
                Factory = factory;
                Desired = desired;
            }

            #region  INotifyPropertyChanged Member

            public event PropertyChangedEventHandler PropertyChanged;
            /// <summary>
            /// The callers here pass the property name explicitly; CallerMemberName fills it in
            /// only when the argument is left out.
            /// </summary>
            public void NotifyPropertyChanged([CallerMemberName] string propertyName = "")
            {
                if (PropertyChanged != null)
                {
                    PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
                }
            }
            #endregion
        }

        #endregion
    }
}
