using DevExpress.Xpf.Charts;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;

namespace SensorConfigurationTool.ViewModels
{
    /// <summary>
    /// One point of DataPoints1 or DataPoints2: a read time and the value read then.
    /// </summary>
    public class DataPoint
    {
        public DateTime DateTime { get; set; }
        public double Value { get; set; }

        public override string ToString()
        {
            return DateTime.ToLongTimeString() + "   " + Value.ToString("0.###");
        }

        public static implicit operator DataPoint(KeyValuePair<DateTime, double> point)
        {
            return new DataPoint { DateTime = point.Key, Value = point.Value };
        }
    }

    /// <summary>
    /// The base of the sensor view models: reading registers of the connected sensor, polling,
    /// and the chart data. The sensor view models are made in BaseVM's static constructor, before
    /// its log and timers exist, so nothing here touches them on construction.
    /// </summary>
    public class SensorVM : BaseVM
    {
        protected bool _isPolling;
        protected DispatcherTimer _pollingTimer;
        protected Legend chartLegend;

        public SensorVM()
        {
            DataPoints1 = new ObservableCollection<DataPoint>();
            DataPoints2 = new ObservableCollection<DataPoint>();
            ReadSpinnerVisibility = Visibility.Hidden;
        }

        private string _sensorDescription;
        public string SensorDescription
        {
            get { return _sensorDescription; }
            set { _sensorDescription = value; NotifyPropertyChanged(nameof(SensorDescription)); }
        }

        private string _readButtonText;
        public string ReadButtonText
        {
            get { return _readButtonText; }
            set { _readButtonText = value; NotifyPropertyChanged(nameof(ReadButtonText)); }
        }

        private Visibility _readSpinnerVisibility;
        public Visibility ReadSpinnerVisibility
        {
            get { return _readSpinnerVisibility; }
            set { _readSpinnerVisibility = value; NotifyPropertyChanged(nameof(ReadSpinnerVisibility)); }
        }

        private int _pollingRate = 1;
        /// <summary>Seconds between two reads while polling.</summary>
        public int PollingRate
        {
            get { return _pollingRate; }
            set { _pollingRate = value; NotifyPropertyChanged(nameof(PollingRate)); }
        }

        private bool _pollingRateEnabled;
        public bool PollingRateEnabled
        {
            get { return _pollingRateEnabled; }
            set { _pollingRateEnabled = value; NotifyPropertyChanged(nameof(PollingRateEnabled)); }
        }

        private int _chartMinValueY;
        public int ChartMinValueY
        {
            get { return _chartMinValueY; }
            set { _chartMinValueY = value; NotifyPropertyChanged(nameof(ChartMinValueY)); }
        }

        private int _chartMaxValueY;
        public int ChartMaxValueY
        {
            get { return _chartMaxValueY; }
            set { _chartMaxValueY = value; NotifyPropertyChanged(nameof(ChartMaxValueY)); }
        }

        private int _graphTypeSelectedIndex;
        /// <summary>Choosing another graph type lets the view model switch its chart data.</summary>
        public int GraphTypeSelectedIndex
        {
            get { return _graphTypeSelectedIndex; }
            set { _graphTypeSelectedIndex = value; GraphTypeChanged(); NotifyPropertyChanged(nameof(GraphTypeSelectedIndex)); }
        }

        private string _dataNameOne;
        public string DataNameOne
        {
            get { return _dataNameOne; }
            set { _dataNameOne = value; NotifyPropertyChanged(nameof(DataNameOne)); }
        }

        private string _dataNameTwo;
        public string DataNameTwo
        {
            get { return _dataNameTwo; }
            set { _dataNameTwo = value; NotifyPropertyChanged(nameof(DataNameTwo)); }
        }

        public ObservableCollection<DataPoint> DataPoints1 { get; private set; }
        public ObservableCollection<DataPoint> DataPoints2 { get; private set; }

        public ICommand ClearDataCommand { get; protected set; }

        protected void UpdateChartData(double value, DateTime time)
        {
            DataPoints1.Add(new DataPoint { DateTime = time, Value = value });
        }

        protected void UpdateChartData(double valueOne, double valueTwo, DateTime time)
        {
            UpdateChartData(valueOne, time);
            DataPoints2.Add(new DataPoint { DateTime = time, Value = valueTwo });
        }

        /// <summary>One read of the sensor, shown by the view model.</summary>
        protected virtual void ReadLogic()
        {
        }

        protected virtual void ClearData()
        {
        }

        protected virtual void GraphTypeChanged()
        {
        }

        protected virtual void _pollingTimer_Tick(object sender, EventArgs e)
        {
            ReadLogic();
        }

        public virtual void StopPolling()
        {
            if (_isPolling)
            {
                _pollingTimer.IsEnabled = false;
                _isPolling = false;
                _pollingTimer.Tick -= _pollingTimer_Tick;
                ReadButtonText = "Start Polling";
                ReadSpinnerVisibility = Visibility.Hidden;
            }
        }

        /// <summary>
        /// Reads count registers from start at the sensor's slave ID, under the comms lock.
        /// </summary>
        /// <returns>The values read; empty when the comms are in use or the read failed</returns>
        protected List<ushort> ReadRemoteRegisters(int start, int count)
        {
            if (!LockComms("Read remote registers " + start + " to " + (start + count - 1) + "."))
                return new List<ushort>();
            List<ushort> values = _mainDevice.Modbus_ReadRegisters(SlaveID, start, count);
            if (values.Count == count)
                UnlockComms("Read remote register success.", DisplayStatus.Success, true);
            else
                UnlockComms("Read remote register failure.", DisplayStatus.Error, true);
            return values;
        }

        /// <summary>
        /// Writes values to the registers from start at the sensor's slave ID, under the comms lock.
        /// </summary>
        protected bool WriteRemoteRegisters(int start, List<ushort> values)
        {
            if (!LockComms("Write remote registers from " + start + "."))
                return false;
            bool success = _mainDevice.Modbus_WriteRegisters(SlaveID, start, values);
            if (success)
                UnlockComms("Write remote register success.", DisplayStatus.Success, true);
            else
                UnlockComms("Write remote register failure.", DisplayStatus.Error, true);
            return success;
        }
    }
}
