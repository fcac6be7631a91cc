/*
 * Backs a GPS sensor view by reading several blocks of remote registers, decoding them into text
 * properties, a twelve-row satellite table and a map pushpin, and logging one value per read into
 * DataStrings. A read starts from ReadGPSCommand, either once or repeatedly through a
 * DispatcherTimer whose ticks call the same ReadLogic with the map captured in mainMap when
 * polling began. ReadLogic awaits each register read on a worker task and resumes on the caller's
 * context to write the bound properties, while _readInProg drops any read that starts before the
 * previous one finishes. The graph-type selection decides both the DataNameOne label and which
 * value each read appends, and changing it empties the log. The log can be exported to a new
 * temporary text file that is then opened in Notepad.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using DevExpress.Xpf.Map;
using SharpRaven.Data;

namespace SensorConfigurationTool.ViewModels
{
    /// <summary>
    /// Builds on SensorVM and uses its ReadButtonText, PollingRate, PollingRateEnabled,
    /// GraphTypeSelectedIndex, _pollingTimer, _isPolling and ReadRemoteRegisters; the overrides
    /// below connect GPS decoding to those inherited hooks.
    /// </summary>
    public class GPSVM : SensorVM
    {
        /// <summary>
        ///  Map Enabled property.
        /// </summary>
        private bool _mapEnabled;
        /// <summary>
        /// Set true in the constructor and again after each successful position read; nothing in
        /// this class sets it false.
        /// </summary>
        public Boolean MapEnabled
        {
            get { return _mapEnabled; }
            set
            {
                _mapEnabled = value;
                NotifyPropertyChanged("MapEnabled");
            }
        }

        /// <summary>
        ///  Map Center Location
        /// </summary>
        private DevExpress.Xpf.Map.GeoPoint _mapCenter;
        /// <summary>
        /// Starts at (0, 0) and moves to the last decoded latitude and longitude only when a read
        /// was given a MapControl.
        /// </summary>
        public DevExpress.Xpf.Map.GeoPoint MapCenter
        {
            get { return _mapCenter; }
            set
            {
                _mapCenter = value;
                NotifyPropertyChanged("MapCenter");
            }
        }

        /// <summary>
        /// Data String queue.
        /// </summary>
        public ObservableCollection<KeyValuePair<DateTime, string>> DataStrings { get; set; }

        /// <summary>
        /// Plain holder for one row of the satellite table; it raises no change notifications, so
        /// ReadLogic builds a new item and replaces the whole slot in SatelliteData rather than
        /// editing an existing one.
        /// </summary>
        public class SatelliteItem
        {
            #region Private Members
            private string _label;
            private int _signal;
            private int _azimuth;
            private int _prn;
            private int _elevation;
            #endregion Private Members
            
            #region Constructors
            public SatelliteItem()
            {
                
            }
            #endregion Constructors

            #region Public Properties
            public string Label { get { return _label; } set { _label = value.ToString(); } }
            /// <summary>
            /// Signal, Azimuth, PRN and Elevation are each filled by ReadLogic from two registers
            /// joined as decimal text.
            /// </summary>
            public int Signal { get {return _signal; } set { _signal = value; } }
            public int Azimuth { get { return _azimuth; } set { _azimuth = value; } }
            public int PRN { get { return _prn; } set { _prn = value; } }
            public int Elevation { get { return _elevation; } set { _elevation = value; } }
            #endregion Public Properties
        }

        /// <summary>
        /// Read Polling Enabled property.
        /// </summary>
        private bool _readGPSEnablePolling;
        /// <summary>
        /// Picks what a ReadGPS press does: true starts timer polling and false performs one read;
        /// ReadGPSEnabledChangedCommand has to run after this changes so the button text and timer
        /// state follow it.
        /// </summary>
        public bool ReadGPSEnablePolling
        {
            get { return _readGPSEnablePolling; }
            set
            {
                _readGPSEnablePolling = value;
                NotifyPropertyChanged("ReadGPSEnablePolling");
            }
        }

        /// <summary>
        /// Latitude, longitude and altitude text hold float renderings from the first ten-register
        /// block and keep their previous values when that read returns null or fewer than ten
        /// registers.
        /// </summary>
        private string _gpsLatText;
        /// <summary>
        /// GPS Latitude property.
        /// </summary>
        public string GPSLatText
        {
            get
            {
                return _gpsLatText;
            }
            set
            {
                _gpsLatText = value;
                NotifyPropertyChanged("GPSLatText");
            }
        }

        private string _gpsLonText;
        /// <summary>
        /// GPS Longitude property.
        /// </summary>
        public string GPSLonText
        {
            get
            {
                return _gpsLonText;
            }
            set
            {
                _gpsLonText = value;
                NotifyPropertyChanged("GPSLonText");
            }
        }

        private string _gpsAltitudeText;
        /// <summary>
        /// GPS Altitude property.
        /// </summary>
        public string GPSAltitudeText
        {
            get
            {
                return _gpsAltitudeText;
            }
            set
            {
                _gpsAltitudeText = value;
                NotifyPropertyChanged("GPSAltitudeText");
            }
        }

        /// <summary>
        /// Holds "GPS", "DGPS" or "Invalid", chosen from the second status register.
        /// </summary>
        private string _gpsFixText;
        /// <summary>
        /// GPS Fix property.
        /// </summary>
        public string GPSFixText
        {
            get
            {
                return _gpsFixText;
            }
            set
            {
                _gpsFixText = value;
                NotifyPropertyChanged("GPSFixText");
            }
        }

        /// <summary>
        /// Decimal text of the satellite count, joined from the third and fourth status registers.
        /// </summary>
        private string _gpsNumSatellitesText;
        /// <summary>
        /// GPS # of Sats property.
        /// </summary>
        public string GPSNumSatellitesText
        {
            get
            {
                return _gpsNumSatellitesText;
            }
            set
            {
                _gpsNumSatellitesText = value;
                NotifyPropertyChanged("GPSNumSatellitesText");
            }
        }

        /// <summary>
        /// PDOP, HDOP and VDOP are each a float rebuilt from one register pair of a six-register
        /// block.
        /// </summary>
        private string _gpsPDOPText;
        /// <summary>
        /// GPS PDOP property.
        /// </summary>
        public string GPSPDOPText
        {
            get
            {
                return _gpsPDOPText;
            }
            set
            {
                _gpsPDOPText = value;
                NotifyPropertyChanged("GPSPDOPText");
            }
        }

        private string _gpsHDOPText;
        /// <summary>
        /// GPS HDOP property.
        /// </summary>
        public string GPSHDOPText
        {
            get
            {
                return _gpsHDOPText;
            }
            set
            {
                _gpsHDOPText = value;
                NotifyPropertyChanged("GPSHDOPText");
            }
        }

        private string _gpsVDOPText;
        /// <summary>
        /// GPS VDOP property.
        /// </summary>
        public string GPSVDOPText
        {
            get
            {
                return _gpsVDOPText;
            }
            set
            {
                _gpsVDOPText = value;
                NotifyPropertyChanged("GPSVDOPText");
            }
        }

        /// <summary>
        /// Date and time text change only when the decoded float prints as exactly six characters;
        /// any other length leaves the previous text in place.
        /// </summary>
        private string _gpsDateText;
        /// <summary>
        /// GPS Date property.
        /// </summary>
        public string GPSDateText
        {
            get
            {
                return _gpsDateText;
            }
            set
            {
                _gpsDateText = value;
                NotifyPropertyChanged("GPSDateText");
            }
        }

        private string _gpsTimeText;
        /// <summary>
        /// GPS Time property.
        /// </summary>
        public string GPSTimeText
        {
            get
            {
                return _gpsTimeText;
            }
            set
            {
                _gpsTimeText = value;
                NotifyPropertyChanged("GPSTimeText");
            }
        }

        /// <summary>
        /// Sets up commands and the initial display state; order matters, because GraphTypeChanged
        /// calls DataStrings.Clear() and SatelliteData must already hold rows before any read
        /// assigns them by index.
        /// </summary>
        public GPSVM()
        {
            SensorDescription = "GPS";
            
            // Must come before the GraphTypeChanged call below, which clears this collection and
            // would throw NullReferenceException if it were still null.
            DataStrings = new ObservableCollection<KeyValuePair<DateTime, string>>();

            ReadButtonText = "Read";
            MapCenter = new GeoPoint(0, 0);
            ClearDataCommand = new ActionCommand(ClearData);
            ReadGPSEnabledChangedCommand = new ActionCommand(ReadGPSEnabledChanged);
            ReadGPSCommand = new ActionCommand(ReadGPS);
            DataStringsOpenInNotepadCommand = new ActionCommand(DataStringsOpenInNotepad);
            ReadSpinnerVisibility = Visibility.Hidden;
            // Given twelve placeholder rows because ReadLogic assigns SatelliteData[0] through
            // [11] by index, and indexer assignment on an empty ObservableCollection throws
            // ArgumentOutOfRangeException.
            SatelliteData = new ObservableCollection<SatelliteItem>();
            // Add the necessary number of items for the display
            for (int i = 1; i <= 12; i++)
            {
                SatelliteItem item = new SatelliteItem();
                item.Label = "Satellite " + i;

                SatelliteData.Add(item);
            }
            
            MapEnabled = true;

            // Sets DataNameOne for the initial graph selection.
            GraphTypeChanged();

            // Polling
            _isPolling = false;
            // The timer starts disabled and with no Tick handler; BeginPolling attaches the
            // handler and enables it.
            _pollingTimer = new DispatcherTimer();
            _pollingTimer.IsEnabled = false;
        }

        public ObservableCollection<SatelliteItem> SatelliteData { get; set; }

        public ICommand ReadGPSCommand { get; private set; }
        /// <summary>
        /// One button both starts and stops reading: while polling, a press stops the timer;
        /// otherwise the polling flag picks a timer start or a single read. The command parameter
        /// is passed on as the map reference, and a Sentry info event records which kind of read
        /// began.
        /// </summary>
        private void ReadGPS(object mainMapRef)
        {
            if (_isPolling)
            {
                StopPolling();
            }
            else
            {
                if (ReadGPSEnablePolling)
                {
                    BeginPolling(mainMapRef);
                    SendSentryEvent("Read GPS Sensor", new Dictionary<string, string>() { { "Read_Type", "Polling" } }, ErrorLevel.Info);
                }
                else
                {
                    ReadLogic(mainMapRef);
                    SendSentryEvent("Read GPS Sensor", new Dictionary<string, string>() { { "Read_Type", "SingleRead" } }, ErrorLevel.Info);
                }
            }
        }

        public ICommand ReadGPSEnabledChangedCommand { get; private set; }
        /// <summary>
        /// Switching polling off stops any running timer first; StopPolling sets the button to
        /// "Start Polling", so the "Read" assignment has to come after it to take effect.
        /// </summary>
        private void ReadGPSEnabledChanged()
        {
            if (ReadGPSEnablePolling)
            {
                ReadButtonText = "Start Polling";
                // Enables editing the interval that BeginPolling later reads from PollingRate.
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
        /// Empties only the logged value list; the text properties, satellite rows and map keep
        /// their last values.
        /// </summary>
        protected override void ClearData()
        {
            DataStrings.Clear();
        }

        /// <summary>
        /// Method called when the data graph type is changed.
        /// </summary>
        protected override void GraphTypeChanged()
        {
            // Clear out the data so incompatible graph types do not break
            DataStrings.Clear();

            // The index is cast to GPSGraphTypesEnum; a value matching none of the three cases
            // below leaves DataNameOne as it was.
            switch ((GPSGraphTypesEnum)GraphTypeSelectedIndex)
            {
                case GPSGraphTypesEnum.LatLon:
                    DataNameOne = "Latitude / Longitude";
                    break;
                case GPSGraphTypesEnum.Altitude:
                    DataNameOne = "Altitude";
                    break;
                case GPSGraphTypesEnum.NumSatellites:
                    DataNameOne = "# Satellites";
                    break;
            }
        }

        /// <summary>
        /// Reads with the map stored by BeginPolling; ReadLogic is async void, so the tick returns
        /// at its first await, and a tick arriving during a read returns at once because of
        /// _readInProg.
        /// </summary>
        protected override void _pollingTimer_Tick(object sender, EventArgs e)
        {
            // Just call the logic in a fire and forget way
            ReadLogic(mainMap);
        }

        /// <summary>
        /// Reads once right away, since otherwise the first values would appear only after a full
        /// interval, then stores the map for the ticks that follow.
        /// </summary>
        private void BeginPolling(object mainMapRef)
        {
            // Read once manually first
            ReadLogic(mainMapRef);

            mainMap = mainMapRef;
            // TimeSpan(0, 0, PollingRate) takes hours, minutes and seconds, so PollingRate counts
            // seconds; a value of 5 gives a five-second interval.
            _pollingTimer.Interval = new TimeSpan(0, 0, PollingRate);
            // Attached here and detached in StopPolling, so a start followed by a stop leaves no
            // handler behind and the next start adds only one; ReadGPS calls this only when no
            // polling is running.
            _pollingTimer.Tick += _pollingTimer_Tick;

            ReadButtonText = "Stop Polling";
            _pollingTimer.IsEnabled = true;

            _isPolling = true;
        }

        /// <summary>
        /// Guarded by _isPolling, so a call when no timer runs, as ReadGPSEnabledChanged makes,
        /// changes nothing, including the button text.
        /// </summary>
        public override void StopPolling()
        {
            if (_isPolling)
            {
                _pollingTimer.IsEnabled = false;
                _isPolling = false;
                _pollingTimer.Tick -= _pollingTimer_Tick;

                ReadButtonText = "Start Polling";

                ReadSpinnerVisibility = Visibility.Hidden;

                // The stored map is used only while polling; a later start takes the map from its
                // command parameter again.
                mainMap = null;
            }
        }

        /// <summary>
        /// Parameterless override for SensorVM callers; passing null skips the map update while
        /// still reading every register block.
        /// </summary>
        protected override void ReadLogic()
        {
            ReadLogic(null);
        }

        /// <summary>
        /// Map reference used by timer ticks between BeginPolling and StopPolling; null otherwise.
        /// </summary>
        object mainMap;

        /// <summary>
        /// Stays true across all of ReadLogic's awaits, so a tick or button press during a read
        /// returns at once instead of running a second read over the same properties.
        /// </summary>
        private bool _readInProg = false;
        /// <summary>
        /// DeviceTool Read commands.
        /// </summary>
        private async void ReadLogic(object mainMapRef = null)
        {
            if (_readInProg)
                return;
            _readInProg = true;

            // Shown for the whole read and hidden at the end of ReadLogic, or earlier by
            // StopPolling.
            ReadSpinnerVisibility = Visibility.Visible;

            // ReadRemoteRegisters runs on a worker thread through Task.Run, and the setters below
            // run after the await on the caller's context. Ten registers form five floats of two
            // registers each.
            List<ushort> modReadRegs = await Task.Run(() => { return ReadRemoteRegisters(101, 10); });
            if ((modReadRegs) != null && (modReadRegs.Count >= 10))
            {
                // Combine the registers
                float lat = twoShortsToAFloat(modReadRegs[1], modReadRegs[0]);
                // Register pairs are passed in swapped order as [1],[0], then [3],[2], and so on;
                // twoShortsToAFloat shows how that order sets the bit layout.
                GPSLatText = lat.ToString();

                float lon = twoShortsToAFloat(modReadRegs[3], modReadRegs[2]);
                GPSLonText = lon.ToString();

                float alt = twoShortsToAFloat(modReadRegs[5], modReadRegs[4]);
                // The metre suffix goes into the text itself, so the altitude log entries carry it
                // too.
                GPSAltitudeText = alt.ToString() + " m";

                float time = twoShortsToAFloat(modReadRegs[7], modReadRegs[6]);
                // ToString uses the current culture and default float formatting, and only a
                // six-character result is split.
                string timestr = time.ToString();
                // Example: 123456 prints as "123456" and becomes "12:34:56"; 93015 prints as five
                // characters, so GPSTimeText keeps its previous value.
                if (timestr.Length == 6)
                {
                    GPSTimeText = timestr.Substring(0, 2) + ":" + timestr.Substring(2, 2) + ":" + timestr.Substring(4, 2);
                }

                float date = twoShortsToAFloat(modReadRegs[9], modReadRegs[8]);
                string datestr = date.ToString();
                // Splits the six characters as middle pair, first pair, then last pair: "150321"
                // becomes "03/15/21".
                if (datestr.Length == 6)
                    GPSDateText = datestr.Substring(2, 2) + "/" + datestr.Substring(0, 2) + "/" + datestr.Substring(4,2);

                // Update the map
                if (mainMapRef != null)
                {
                    // A parameter of any other type skips the map, although the text properties
                    // above are already set. With a MapControl, the layer at index 1 is removed
                    // when more than one layer exists, leaving the base layer at index 0, and a
                    // new VectorLayer with a single pushpin is added, so successive reads replace
                    // the marker layer instead of adding another each time.
                    if (mainMapRef is DevExpress.Xpf.Map.MapControl)
                    {
                        // Remove prior map items if there is more than 1 layer (base map)
                        if ((mainMapRef as MapControl).Layers.Count > 1)
                        {
                            (mainMapRef as MapControl).Layers.RemoveAt(1);
                        }

                        // Add a layer to the map
                        VectorLayer layer = new VectorLayer();
                        (mainMapRef as MapControl).Layers.Add(layer);

                        // Create a marker and use the lat lon of the GPS module
                        GpsMarker gpsMarker = new GpsMarker("", lat.ToString(), lon.ToString());
                        // Only this Location is used afterwards: the pushpin copies it, and the
                        // marker object itself is never added to the map.
                        gpsMarker.Location = new DevExpress.Xpf.Map.GeoPoint(lat, lon);

                        // Add the marker to the map storage
                        MapItemStorage storage = new MapItemStorage();
                        storage.Items.Add(new MapPushpin() { Location = gpsMarker.Location });

                        // Set the maps data source to the storage
                        layer.Data = storage;

                        // Center the map on the point as well
                        MapCenter = new GeoPoint(lat, lon);
                    }
                }
                
                // Reached only when the position block decoded.
                MapEnabled = true;
            }

            // Clear memory
            if (modReadRegs != null)
                modReadRegs.Clear();

            // Read GPS Status registers
            modReadRegs = await Task.Run(() => { return ReadRemoteRegisters(2005, 4); });
            // A null or short result leaves the fix and satellite-count text unchanged, and the
            // later blocks are still read.
            if ((modReadRegs != null) && (modReadRegs.Count >= 4))
            {
                // First short is reserved/unused

                // Second short - GPS Status
                if (modReadRegs[1] == 1) // GPS
                    GPSFixText = "GPS";
                else if (modReadRegs[1] == 2) // DGPS
                    GPSFixText = "DGPS";
                else // Invalid
                    GPSFixText = "Invalid";

                // Third and fourth shorts - # of Sats
                Int32 sats = Convert.ToInt32(modReadRegs[2].ToString() + modReadRegs[3].ToString());
                // The two registers are joined as decimal text before parsing: 0 and 9 give "09",
                // which parses to 9, while 1 and 2 give "12".
                GPSNumSatellitesText = sats.ToString();
            }

            // Clear memory
            if (modReadRegs != null)
                modReadRegs.Clear();

            // Read PDOP/HDOP/VDOP registers
            modReadRegs = await Task.Run(() => { return ReadRemoteRegisters(2129, 6); });
            // Each DOP value uses the same swapped pair order as the position floats.
            if ((modReadRegs != null) && (modReadRegs.Count >= 6))
            {
                // First two shorts - PDOP
                float pdop = twoShortsToAFloat(modReadRegs[1], modReadRegs[0]);
                GPSPDOPText = pdop.ToString();

                // Second two shorts - HDOP
                float hdop = twoShortsToAFloat(modReadRegs[3], modReadRegs[2]);
                GPSHDOPText = hdop.ToString();

                // Third two shorts - VDOP
                float vdop = twoShortsToAFloat(modReadRegs[5], modReadRegs[4]);
                GPSVDOPText = vdop.ToString();
            }

            // One entry per read, stamped with local time. It logs the text properties, so a block
            // that failed on this read logs its previous value, and it is written before the
            // satellite blocks are read.
            DateTime dt = DateTime.Now;
            // The current graph selection decides which value is logged; a selection matching none
            // of the cases logs nothing.
            switch ((GPSGraphTypesEnum)GraphTypeSelectedIndex)
            {
                case GPSGraphTypesEnum.LatLon:
                    DataStrings.Add(new KeyValuePair<DateTime, string>(dt, GPSLatText + ", " + GPSLonText));
                    break;
                case GPSGraphTypesEnum.Altitude:
                    DataStrings.Add(new KeyValuePair<DateTime, string>(dt, GPSAltitudeText));
                    break;
                case GPSGraphTypesEnum.NumSatellites:
                    DataStrings.Add(new KeyValuePair<DateTime, string>(dt, GPSNumSatellitesText));
                    break;
            }

            // Clear memory
            if (modReadRegs != null)
                modReadRegs.Clear();

            // Read WAAS Sat Unit 1 - Satellites 1-4
            modReadRegs = await Task.Run(() => { return ReadRemoteRegisters(2307, 32); });
            // Each 32-register block holds four satellites of eight registers: two each for PRN,
            // elevation, azimuth and signal, in that order, joined as decimal text like the
            // satellite count. The three blocks start 100 addresses apart and fill rows 0-3, 4-7
            // and 8-11.
            if ((modReadRegs != null) && (modReadRegs.Count >= 32))
            {
                // Satellite 1  (index 0-7)
                SatelliteItem item = new SatelliteItem();
                item.Label = "Satellite 1";
                item.PRN = Convert.ToInt32(modReadRegs[0].ToString() + modReadRegs[1].ToString());
                item.Elevation = Convert.ToInt32(modReadRegs[2].ToString() + modReadRegs[3].ToString());
                item.Azimuth = Convert.ToInt32(modReadRegs[4].ToString() + modReadRegs[5].ToString());
                item.Signal = Convert.ToInt32(modReadRegs[6].ToString() + modReadRegs[7].ToString());
                // Replacing the slot makes ObservableCollection raise a Replace change, and that
                // change is what refreshes a bound row, since SatelliteItem itself never notifies.
                SatelliteData[0] = item;

                // Satellite 2  (index 8-15)
                item = new SatelliteItem();
                item.Label = "Satellite 2";
                item.PRN = Convert.ToInt32(modReadRegs[8].ToString() + modReadRegs[9].ToString());
                item.Elevation = Convert.ToInt32(modReadRegs[10].ToString() + modReadRegs[11].ToString());
                item.Azimuth = Convert.ToInt32(modReadRegs[12].ToString() + modReadRegs[13].ToString());
                item.Signal = Convert.ToInt32(modReadRegs[14].ToString() + modReadRegs[15].ToString());
                SatelliteData[1] = item;

                // Satellite 3  (index 16-23)
                item = new SatelliteItem();
                item.Label = "Satellite 3";
                item.PRN = Convert.ToInt32(modReadRegs[16].ToString() + modReadRegs[17].ToString());
                item.Elevation = Convert.ToInt32(modReadRegs[18].ToString() + modReadRegs[19].ToString());
                item.Azimuth = Convert.ToInt32(modReadRegs[20].ToString() + modReadRegs[21].ToString());
                item.Signal = Convert.ToInt32(modReadRegs[22].ToString() + modReadRegs[23].ToString());
                SatelliteData[2] = item;

                // Satellite 4  (index 24-31)
                item = new SatelliteItem();
                item.Label = "Satellite 4";
                item.PRN = Convert.ToInt32(modReadRegs[24].ToString() + modReadRegs[25].ToString());
                item.Elevation = Convert.ToInt32(modReadRegs[26].ToString() + modReadRegs[27].ToString());
                item.Azimuth = Convert.ToInt32(modReadRegs[28].ToString() + modReadRegs[29].ToString());
                item.Signal = Convert.ToInt32(modReadRegs[30].ToString() + modReadRegs[31].ToString());
                SatelliteData[3] = item;
            }

            // Read WAAS Sat Unit 2 - Satellites 5-8
            modReadRegs = await Task.Run(() => { return ReadRemoteRegisters(2407, 32); });
            // Same layout as the first satellite block, filling rows 4 to 7; a null or short
            // result leaves those rows as they were.
            if ((modReadRegs != null) && (modReadRegs.Count >= 32))
            {
                // Satellite 5  (index 0-7)
                SatelliteItem item = new SatelliteItem();
                item.Label = "Satellite 5";
                item.PRN = Convert.ToInt32(modReadRegs[0].ToString() + modReadRegs[1].ToString());
                item.Elevation = Convert.ToInt32(modReadRegs[2].ToString() + modReadRegs[3].ToString());
                item.Azimuth = Convert.ToInt32(modReadRegs[4].ToString() + modReadRegs[5].ToString());
                item.Signal = Convert.ToInt32(modReadRegs[6].ToString() + modReadRegs[7].ToString());
                SatelliteData[4] = item;

                // Satellite 6  (index 8-15)
                item = new SatelliteItem();
                item.Label = "Satellite 6";
                item.PRN = Convert.ToInt32(modReadRegs[8].ToString() + modReadRegs[9].ToString());
                item.Elevation = Convert.ToInt32(modReadRegs[10].ToString() + modReadRegs[11].ToString());
                item.Azimuth = Convert.ToInt32(modReadRegs[12].ToString() + modReadRegs[13].ToString());
                item.Signal = Convert.ToInt32(modReadRegs[14].ToString() + modReadRegs[15].ToString());
                SatelliteData[5] = item;

                // Satellite 7  (index 16-23)
                item = new SatelliteItem();
                item.Label = "Satellite 7";
                item.PRN = Convert.ToInt32(modReadRegs[16].ToString() + modReadRegs[17].ToString());
                item.Elevation = Convert.ToInt32(modReadRegs[18].ToString() + modReadRegs[19].ToString());
                item.Azimuth = Convert.ToInt32(modReadRegs[20].ToString() + modReadRegs[21].ToString());
                item.Signal = Convert.ToInt32(modReadRegs[22].ToString() + modReadRegs[23].ToString());
                SatelliteData[6] = item;
                
                // Satellite 8  (index 24-31)
                item = new SatelliteItem();
                item.Label = "Satellite 8";
                item.PRN = Convert.ToInt32(modReadRegs[24].ToString() + modReadRegs[25].ToString());
                item.Elevation = Convert.ToInt32(modReadRegs[26].ToString() + modReadRegs[27].ToString());
                item.Azimuth = Convert.ToInt32(modReadRegs[28].ToString() + modReadRegs[29].ToString());
                item.Signal = Convert.ToInt32(modReadRegs[30].ToString() + modReadRegs[31].ToString());
                SatelliteData[7] = item;
            }

            // Read WAAS Sat Unit 3 - Satellites 9-12
            modReadRegs = await Task.Run(() => { return ReadRemoteRegisters(2507, 32); });
            // Same layout again, filling rows 8 to 11.
            if ((modReadRegs != null) && (modReadRegs.Count >= 32))
            {
                // Satellite 9  (index 0-7)
                SatelliteItem item = new SatelliteItem();
                item.Label = "Satellite 9";
                item.PRN = Convert.ToInt32(modReadRegs[0].ToString() + modReadRegs[1].ToString());
                item.Elevation = Convert.ToInt32(modReadRegs[2].ToString() + modReadRegs[3].ToString());
                item.Azimuth = Convert.ToInt32(modReadRegs[4].ToString() + modReadRegs[5].ToString());
                item.Signal = Convert.ToInt32(modReadRegs[6].ToString() + modReadRegs[7].ToString());
                SatelliteData[8] = item;

                // Satellite 10  (index 8-15)
                item = new SatelliteItem();
                item.Label = "Satellite 10";
                item.PRN = Convert.ToInt32(modReadRegs[8].ToString() + modReadRegs[9].ToString());
                item.Elevation = Convert.ToInt32(modReadRegs[10].ToString() + modReadRegs[11].ToString());
                item.Azimuth = Convert.ToInt32(modReadRegs[12].ToString() + modReadRegs[13].ToString());
                item.Signal = Convert.ToInt32(modReadRegs[14].ToString() + modReadRegs[15].ToString());
                SatelliteData[9] = item;

                // Satellite 11  (index 16-23)
                item = new SatelliteItem();
                item.Label = "Satellite 11";
                item.PRN = Convert.ToInt32(modReadRegs[16].ToString() + modReadRegs[17].ToString());
                item.Elevation = Convert.ToInt32(modReadRegs[18].ToString() + modReadRegs[19].ToString());
                item.Azimuth = Convert.ToInt32(modReadRegs[20].ToString() + modReadRegs[21].ToString());
                item.Signal = Convert.ToInt32(modReadRegs[22].ToString() + modReadRegs[23].ToString());
                SatelliteData[10] = item;

                // Satellite 12  (index 24-31)
                item = new SatelliteItem();
                item.Label = "Satellite 12";
                item.PRN = Convert.ToInt32(modReadRegs[24].ToString() + modReadRegs[25].ToString());
                item.Elevation = Convert.ToInt32(modReadRegs[26].ToString() + modReadRegs[27].ToString());
                item.Azimuth = Convert.ToInt32(modReadRegs[28].ToString() + modReadRegs[29].ToString());
                item.Signal = Convert.ToInt32(modReadRegs[30].ToString() + modReadRegs[31].ToString());
                SatelliteData[11] = item;
            }

            // Reached after every block, whether or not each read succeeded.
            ReadSpinnerVisibility = Visibility.Hidden;

            // Releasing the guard here lets the next tick or press start a read.
            _readInProg = false;
        }

        /// <summary>
        /// Helper function to combine 2 shorts into a float
        /// </summary>
        /// <param name="hi">The upper half of the float</param>
        /// <param name="low">The lower half of the float</param>
        /// <returns></returns>
        private float twoShortsToAFloat(ushort hi, ushort low)
        {
            // BlockCopy lays out hi and then low in memory in the machine's byte order, and
            // BitConverter.ToSingle reads those four bytes in the same order, so on a
            // little-endian machine low supplies the upper 16 bits of the float. Example:
            // registers [0]=0x3F80 and [1]=0x0000 arrive as hi=0x0000 and low=0x3F80, giving bytes
            // 00 00 80 3F and the value 1.0.
            ushort[] registersBuffer = new ushort[] { hi, low };
            byte[] buffer = new byte[4];

            // Four bytes is the full size of the two ushorts, so every bit of both registers
            // reaches the float.
            Buffer.BlockCopy(registersBuffer, 0, buffer, 0, 4);

            return BitConverter.ToSingle(buffer, 0);
        }

        public ICommand DataStringsOpenInNotepadCommand { get; protected set; }
        /// <summary>
        /// Exports the log as one "time, value" line per entry, writes it to a new temporary file
        /// and starts Notepad on that path; the file is not deleted here.
        /// </summary>
        private void DataStringsOpenInNotepad()
        {
            // Build string list
            string text = string.Empty;
            foreach (KeyValuePair<DateTime, string> kvp in DataStrings)
            {
                // KeyValuePair.ToString gives "[key, value]", and trimming the brackets leaves
                // "key, value" for each line.
                text += kvp.ToString().Trim('[').Trim(']') + Environment.NewLine;
            }

            // Write out temporary file
            // A GUID name gives each export its own file in the temp folder, so repeated opens
            // never append to an earlier export.
            string path = Path.GetTempPath() + Guid.NewGuid().ToString() + ".txt";

            // AppendText creates the file because the GUID name is new. WriteLine adds one more
            // line break after the text, which already ends with one, and the writer is flushed
            // and closed before Notepad opens the file.
            var myfile = File.AppendText(path);
            myfile.WriteLine(text);
            myfile.Flush();
            myfile.Close();

            // Open file
            System.Diagnostics.Process.Start("notepad.exe", path);

        }
    }
}
