/*
 * Drives the ultrasonic sensor screen. ReadLogic reads six registers, scales them into distance
 * and temperature values, and appends each distance to DistanceData and DataPoints1 for the chart.
 * ReadUltra does a single read, starts polling through the timer, or stops it, following the
 * polling checkbox handled by ReadUltraEnabledChanged. Only distance is charted, so
 * GraphTypeChanged just names the series, and ClearData resets that one series and the Y range.
 */
#region Using Directives
using DevExpress.Xpf.Charts;
using SharpRaven.Data;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using System.Threading.Tasks;
#endregion

namespace SensorConfigurationTool.ViewModels
{
    public class UltrasonicVM : SensorVM
    {
        /// <summary>
        /// Distance history in millimetres with read times. Its newest value widens the chart's Y
        /// range.
        /// </summary>
        public ObservableCollection<SeriesPoint> DistanceData { get; private set; }
        #region ReadLogic properties

        private bool _readUltraEnablePolling;
        public bool ReadUltraEnablePolling
        {
            get { return _readUltraEnablePolling; }
            set { _readUltraEnablePolling = value; NotifyPropertyChanged("ReadUltraEnablePolling"); }
        }

        private double _distanceMM;
        public double DistanceMM
        {
            get { return _distanceMM; }
            set { _distanceMM = value; NotifyPropertyChanged("DistanceMM"); }
        }
        private double _distanceIn;

        public double DistanceIn
        {
            get { return _distanceIn; }
            set { _distanceIn = value; NotifyPropertyChanged("DistanceIn"); }
        }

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

        #endregion
        #region Constructor

        public UltrasonicVM()
        {
            SensorDescription = "Ultrasonic";

            ReadButtonText = "Read";
            ReadUltraEnabledChangedCommand = new ActionCommand(ReadUltraEnabledChanged);
            ReadUltraCommand = new ActionCommand(ReadUltra);
            ClearDataCommand = new ActionCommand(ClearData);

            ReadSpinnerVisibility = Visibility.Hidden;

            DistanceData = new ObservableCollection<SeriesPoint>();

            ChartMinValueY = 0;
            ChartMaxValueY = 0;

            // Only sets the series name; DataPoints1 is filled by ReadLogic alone.
            GraphTypeChanged();

            _isPolling = false;
            _pollingTimer = new DispatcherTimer();
            _pollingTimer.IsEnabled = false;
        }


        #endregion

        #region Read
        public ICommand ReadUltraCommand { get; private set; }
        /// <summary>
        /// While polling, this stops. Otherwise it starts polling or does one read, following the
        /// polling checkbox, and reports which one as an info event.
        /// </summary>
        private void ReadUltra()
        {
            if (_isPolling)
            {
                StopPolling();
            }
            else
            {
                if (ReadUltraEnablePolling)
                {
                    BeginPolling();
                    SendSentryEvent("Read Ultrasonic Sensor", new Dictionary<string, string>() { { "Read_Type", "Polling" } }, ErrorLevel.Info);
                }
                else
                {
                    ReadLogic();
                    SendSentryEvent("Read Ultrasonic Sensor", new Dictionary<string, string>() { { "Read_Type", "SingleRead" } }, ErrorLevel.Info);
                }
            }
        }

        public ICommand ReadUltraEnabledChangedCommand { get; private set; }
        /// <summary>
        /// With polling enabled this only relabels the button, and polling starts on the next
        /// ReadUltra. Turning it off also stops any polling in progress.
        /// </summary>
        private void ReadUltraEnabledChanged()
        {
            if (ReadUltraEnablePolling)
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

        /// <summary>
        /// Clears the series and the chart points and resets the range to 0, so an old maximum does
        /// not outlive its data.
        /// </summary>
        protected override void ClearData()
        {
            DataPoints1.Clear();
            DistanceData.Clear();

            ChartMinValueY = 0;
            ChartMaxValueY = 0;

        }

        protected override void GraphTypeChanged()
        {
            DataNameOne = "Distance (mm)";
        }
        /// <summary>
        /// Reads once right away, then every PollingRate whole seconds. The new button text means
        /// the next ReadUltra stops polling.
        /// </summary>
        private void BeginPolling()
        {
            ReadLogic();
            _pollingTimer.Interval = new TimeSpan(0, 0, PollingRate);
            _pollingTimer.Tick += _pollingTimer_Tick;
            ReadButtonText = "Stop Polling";
            _pollingTimer.IsEnabled = true;
            _isPolling = true;

        }

        #region Read
        /// <summary>
        /// Registers are read on a worker thread, and bound values are set after the await. A null
        /// or short result leaves all values unchanged and only hides the spinner.
        /// </summary>
        protected override async void ReadLogic()
        {
            ReadSpinnerVisibility = Visibility.Visible;

            var registers = await Task.Run(() => ReadRemoteRegisters(1, 6));

            if (registers != null && registers.Count >= 6)
            {
                // Register 0 is millimetres as read. Registers 1 and 2 are signed twentieths of a
                // degree, so 500 gives 25. Register 5 is hundredths of an inch, so 1234 gives
                // 12.34. Registers 3 and 4 are not used here.
                DistanceMM = registers[0];
                TemperatureC = (short)registers[1] / 20f;
                TemperatureF = (short)registers[2] / 20f;
                DistanceIn = registers[5] / 100f;

                DateTime readTime = DateTime.Now;

                DistanceData.Add(new SeriesPoint(readTime, DistanceMM));
                DataPoints1.Add(new KeyValuePair<DateTime, double>(readTime, DistanceMM));

                // The newest distance, rounded away from zero, widens a range that starts at 0; a
                // reading of 1234 raises ChartMaxValueY to 1234 if it was lower.
                if (DistanceData.Count > 0)
                {
                    double ymax = DistanceData[DistanceData.Count - 1].Value;
                    int yint = Convert.ToInt32(Math.Sign(ymax) * Math.Ceiling(Math.Abs(ymax)));
                    ChartMinValueY = Math.Min(ChartMinValueY, yint);
                    ChartMaxValueY = Math.Max(ChartMaxValueY, yint);
                }
            }

            ReadSpinnerVisibility = Visibility.Hidden;

        }
        #endregion


    }
}
