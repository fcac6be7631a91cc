/*
 * Shows two editable grids of Modbus registers, one for reading and one for writing, and moves
 * their values through read and write delegates supplied from outside. Each grid pair is backed by
 * a RegisterManager that keeps up to 40 ModbusRegister rows split over two columns. The rows are
 * numbered from a start register and a count the user enters. Changing the start or count
 * renumbers the rows and resets their values to zero, so a read or write works on whatever range
 * is set at that moment. Reads run once or repeatedly on a DispatcherTimer, the delegates run on
 * the thread pool, and results are written back into the rows, whose change notifications update
 * the cells.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media.Animation;
using System.ComponentModel;
using System.Windows.Threading;
using System.Threading.Tasks;



namespace SensorConfigurationTool
{
	/// <summary>
	/// Interaction logic for RegisterViewControl.xaml
	/// </summary>
	public partial class RegisterViewControl : UserControl 
	{

		enum ReadType
		{
			OneShot,
			Polling
		}

		/// <summary>
		/// One grid row holds a register number and its value, kept as a double and shown as
		/// decimal or hex text through ValueString; the RegID, Value and ViewMode setters raise
		/// PropertyChanged so bound cells update.
		/// </summary>
		internal class ModbusRegister : INotifyPropertyChanged
		{
			int _regID;
			double _regValue;

			public enum DisplayMode
			{
				Decimal=0,
				Hex
			}

			DisplayMode _theMode;
			public event PropertyChangedEventHandler PropertyChanged;

			public ModbusRegister()
			{
				_theMode = DisplayMode.Decimal;
				_regID = 0;
				Value = 0.0;
			}

			public int RegID
			{
				get{ return _regID;}
				set
				{
					_regID = value;
					OnPropertyChanged("RegID");
				}
			}

			public double Value
			{
				get{ return _regValue;}
				set
				{
					// ValueString is raised as well because the displayed text is derived from
					// this value.
					_regValue = value;
					OnPropertyChanged("Value");
				    OnPropertyChanged("ValueString");
				}
			}

			public DisplayMode ViewMode
			{
				get { return _theMode; }
				set
				{
					_theMode = value;
					OnPropertyChanged("ValueString");
				}
			}

			public string ValueString
			{
				get
				{
					string valString = "";

					switch (_theMode)
					{
						case DisplayMode.Decimal:
							valString = _regValue.ToString();
							break;

						case DisplayMode.Hex:
							// Convert.ToUInt32 rounds the double to an integer before formatting,
							// so 255.0 shows as FF and 10.6 as B.
							valString = Convert.ToUInt32(Value).ToString("X");	
							break;
					}

					return valString;
				}

				// Accepts text only as a UInt16, so 0 to 65535 in decimal mode or 0 to FFFF in hex
				// mode. Any parse failure, including overflow such as 70000 or empty text, becomes
				// an ArgumentException whose message states the valid range, and Value is left
				// unchanged.
				set
				{

					switch (ViewMode)
					{
						case DisplayMode.Decimal:
							try
							{
								Value = UInt16.Parse(value);
							}
							catch (Exception)
							{
								throw new ArgumentException(string.Format("Enter an integer value between 0 and {0}, inclusive.", UInt16.MaxValue.ToString()));
							}

							break;

						case DisplayMode.Hex:
							try
							{
								Value = UInt16.Parse(value, System.Globalization.NumberStyles.HexNumber);
							}
							catch (Exception)
							{
								throw new ArgumentException(string.Format("Enter an integer value between 0 and {0}, inclusive.", UInt16.MaxValue.ToString("X")));
							}
							break;
					}
				}
			}

			/// <summary>
			/// The handler is copied to a local so an unsubscribe between the null check and the
			/// call cannot leave it null.
			/// </summary>
			protected void OnPropertyChanged(string name)
			{
				PropertyChangedEventHandler handler = PropertyChanged;

				if (handler != null)
				{
					handler(this, new PropertyChangedEventArgs(name));
				}
			}


		}
    
		/// <summary>
		/// Owns the rows of one grid pair: Column1 fills to half of maxRegs before Column2 gets any
		/// rows, and register numbers are drawn from _currentRegSet in ascending order starting at
		/// StartReg.
		/// </summary>
		internal class RegisterManager : INotifyPropertyChanged
		{
			List<ModbusRegister> _column1;
			List<ModbusRegister> _column2;
			/// <summary>
			/// Static, so every RegisterManager shares it; each constructor replaces it with the
			/// list it is given, while _currentRegSet keeps each instance's own reference.
			/// </summary>
			static List<int> _remoteRegID;
			List<int> _currentRegSet;

            
            public enum RegisterSet
            {
                Local,
                Remote
            }

			readonly int _maxRegCapacity;
			const int NUM_COLUMNS = 2;
			/// <summary>
			/// Half of maxRegs, rounded down; 40 gives 20 per column, and neither the column
			/// setters nor GrowRegisterCollection go past it.
			/// </summary>
			readonly int _regsPerColumn;
			ModbusRegister.DisplayMode _theMode;

			public event PropertyChangedEventHandler PropertyChanged;

			public RegisterManager(int maxRegs, int startreg, List<int> RemoteRegs_in)
			{
				_maxRegCapacity = maxRegs;

				ModbusRegister FirstRegister = new ModbusRegister() { RegID = startreg };

				_column1 = new List<ModbusRegister>();
				_column2 = new List<ModbusRegister>();


				// Starts with exactly one register in Column1 and none in Column2, so
				// NumberOfRegisters begins at 1.
				_column1.Add(FirstRegister);

				if (_remoteRegID == null)
				{
					_remoteRegID = new List<int>();
				}

			    RemoteRegisters = RemoteRegs_in;
				_theMode = ModbusRegister.DisplayMode.Decimal;

				// The constructor does not call UpdateRegisterDisplay, so startreg is not checked
				// against the register set here.
				_regsPerColumn = (maxRegs / 2);
			}

			public List<ModbusRegister> Column1
			{
				get
				{
					return _column1;
				}

				set
				{
					// A list longer than one column is ignored without notice; otherwise items are
					// copied into the existing list instead of replacing it, so a grid whose
					// ItemsSource is this list keeps showing it.
					if (value.Count <= (_regsPerColumn ))
					{
						_column1.Clear();

						foreach (ModbusRegister aReg in value)
						{
							_column1.Add(aReg);
						}

						OnPropertyChanged("Column1");
					}
				}
			}

			public List<ModbusRegister> Column2
			{
				get
				{
					return _column2;
				}

				set
				{
					if (value.Count <= (_regsPerColumn))
					{
						_column2.Clear();

						foreach (ModbusRegister aReg in value)
						{
							_column2.Add(aReg);
						}

						OnPropertyChanged("Column2");
					}
				}
			}

		    public List<int> RemoteRegisters
		    {

				get
				{
					return _remoteRegID;
				}

				set
				{
					_remoteRegID = value;
					_currentRegSet = _remoteRegID;
				}
			}


			/// <summary>
			/// Text entry for the start register: it must parse as a non-negative integer that fits
			/// an int and is a member of _currentRegSet, otherwise ArgumentException is thrown and
			/// the rows stay as they were.
			/// </summary>
			public string StartRegString
			{
				get
				{
					return StartReg.ToString();


				}

				set
				{

					int read_int = 0;
					try
					{
						read_int = Convert.ToInt32(uint.Parse(value));
					}
					catch (Exception)
					{
						throw new ArgumentException("Enter a valid register number.");
					}

					// Membership is checked by value, so with the 1 to 65535 set used by the
					// control, 0 is rejected.
					if (_currentRegSet.IndexOf(read_int) == -1)
					{
						throw new ArgumentException("Enter a valid register number.");
					}

					StartReg = read_int;

				}

			}

			public int StartReg
			{
				get
				{
					// if the first register has never been initialized or was taken down to 0 number of regs show Register number 1

					if ((_column1 == null) || (_column1.Count < 1))
					{
						return 1;
					}
					else
					{
						// get the ID from the first register
						return _column1.First().RegID;
					}
				}

				// Keeps the current count and rebuilds around the new start; for example start 10
				// with 5 rows gives registers 10 to 14, all with value 0.
				set
				{
					UpdateRegisterDisplay(value, this.NumberOfRegisters);
					OnPropertyChanged("StartReg");
				}
			}


			/// <summary>
			/// ValuesSingle and ValuesDouble behave alike: the getter lists Column1 then Column2 in
			/// row order, and the setter writes values into rows in that same order.
			/// </summary>
			public List<double> ValuesSingle
			{
				get
				{
					List<double> val_list = new List<double>();

					foreach (ModbusRegister whichReg in Column1)
					{
						val_list.Add(whichReg.Value);
					}

					foreach (ModbusRegister whichReg in Column2)
					{
						val_list.Add(whichReg.Value);
					}


					return val_list;
				}

				set
				{
					int VALUE_SET_COUNT;

					// Only as many values as there are rows are used; extra values are dropped,
					// and with fewer values the remaining rows keep their old values, so 3 values
					// into 5 rows change rows 1 to 3 only.
					if (value.Count > this.NumberOfRegisters)
					{
						VALUE_SET_COUNT = NumberOfRegisters;
					}
					else
					{
						VALUE_SET_COUNT = value.Count;
					}

					int i = 0;

					foreach (ModbusRegister whichReg in Column1)
					{
						if (i == VALUE_SET_COUNT)
						{
							break;
						}

						whichReg.Value = Convert.ToDouble(value[i]);
                        i++;
					}

					foreach (ModbusRegister whichReg in Column2)
					{
						if (i == VALUE_SET_COUNT)
						{
							break;
						}

						whichReg.Value = Convert.ToDouble(value[i]);
                        i++;
					}

					OnPropertyChanged("Column1");
					OnPropertyChanged("Column2");
				}
			}

			public List<double> ValuesDouble
			{
				get
				{
					List<double> val_list = new List<double>();

					foreach (ModbusRegister whichReg in Column1)
					{
						val_list.Add(whichReg.Value);
					}

					foreach (ModbusRegister whichReg in Column2)
					{
						val_list.Add(whichReg.Value);
					}


					return val_list;
				}

				set
				{
					int VALUE_SET_COUNT;

					if (value.Count > this.NumberOfRegisters)
					{
						VALUE_SET_COUNT = NumberOfRegisters;
					}
					else
					{
						VALUE_SET_COUNT = value.Count;
					}

					int i = 0;

					foreach (ModbusRegister whichReg in Column1)
					{
						if (i == VALUE_SET_COUNT)
						{
							break;
						}

						whichReg.Value = value[i];
                        i++;
					}

					foreach (ModbusRegister whichReg in Column2)
					{
						if (i == VALUE_SET_COUNT)
						{
							break;
						}

						whichReg.Value = value[i];
                        i++;
					}


					OnPropertyChanged("Column1");
					OnPropertyChanged("Column2");
				}
			}

			public List<UInt16> ValuesUInt16
			{
				get
				{
					List<UInt16> val_list = new List<UInt16>();

					foreach (ModbusRegister whichReg in Column1)
					{
						// Convert.ToUInt16 rounds each value and throws OverflowException if a
						// value rounds outside 0 to 65535.
						val_list.Add(Convert.ToUInt16(whichReg.Value));
					}

					foreach (ModbusRegister whichReg in Column2)
					{
						val_list.Add(Convert.ToUInt16(whichReg.Value));
					}



					return val_list;
				}

				set
				{
					int VALUE_SET_COUNT;

					if (value.Count > this.NumberOfRegisters)
					{
						VALUE_SET_COUNT = this.NumberOfRegisters;
					}
					else
					{
						VALUE_SET_COUNT = value.Count;
					}

					int i = 0;

					foreach (ModbusRegister whichReg in Column1)
					{
						if (i == VALUE_SET_COUNT)
						{
							break;
						}

						whichReg.Value = Convert.ToDouble(value[i]);
                        i++;
					}

					foreach (ModbusRegister whichReg in Column2)
					{
						if (i == VALUE_SET_COUNT)
						{
							break;
						}

						whichReg.Value = Convert.ToDouble(value[i]);
                        i++;
					}

					OnPropertyChanged("Column1");
					OnPropertyChanged("Column2");
				}
			}

			/// <summary>
			/// This row count, not the requested one, is what reads and writes use, so a request
			/// beyond capacity shows up here as the capped number.
			/// </summary>
			public int NumberOfRegisters
			{
				get
				{
					int column1count = 0;
					int column2count = 0;

					if (Column1 != null)
					{
						column1count = Column1.Count;
					}
					if (Column2 != null)
					{
						column2count = Column2.Count;
					}


					return column1count + column2count;
				}

				// Keeps the current start and rebuilds to the requested count, which
				// UpdateRegisterDisplay limits by the end of the register set and by column
				// capacity.
				set
				{
					UpdateRegisterDisplay(StartReg, value);
					OnPropertyChanged("NumberOfRegisters");
				}
			}

			/// <summary>
			/// Pushes the mode to every existing row; rows added later get it in RenumberRegisters,
			/// which copies _theMode. No change event is raised for this property itself.
			/// </summary>
			public ModbusRegister.DisplayMode DisplayMode
			{
				get { return _theMode; }
				set
				{
					_theMode = value;
					foreach (ModbusRegister aReg in Column1)
					{
						aReg.ViewMode = value;
					}

					foreach (ModbusRegister aReg in Column2)
					{
						aReg.ViewMode = value;
					}
				}
			}

			/// <summary>
			/// Returns the ID that lies qty-1 positions after start in _currentRegSet, clamped to
			/// its last element. With the 1 to 65535 set, start 10 and 5 rows: IndexOf(10) is 9,
			/// 9+4 is 13, and element 13 is 14. Start 65533 with 5 rows runs past the end, so 65535
			/// is returned.
			/// </summary>
			int LastRegister(int myStartReg, int myNumRegs)
			{
				int iLastRegID = 0x00;
				int iRemainderRegs = myNumRegs - 1;

				if ((_currentRegSet.IndexOf(myStartReg) + iRemainderRegs) >= _currentRegSet.Count())
				{
					iLastRegID = _currentRegSet.Last();
				}
				else
				{
					iLastRegID = _currentRegSet[_currentRegSet.IndexOf(myStartReg) + iRemainderRegs];
				}

				return iLastRegID;
			}

		

		

			/// <summary>
			/// Selects every member of _currentRegSet whose value lies from start to the last ID,
			/// sorts them, resizes the columns to that count and renumbers all rows, which also
			/// zeroes their values. Selection is by value, so gaps in the set are skipped: with
			/// {1,2,5,6,9}, start 2 and 3 rows, the last ID is 6 and the rows become 2, 5 and 6.
			/// </summary>
			void UpdateRegisterDisplay(int start, int qty)
			{
				int iLastRegID = LastRegister(start, qty);

				

				bool updateFlag = false;


				//sorted registers
				List<int> sorted = new List<int>(_currentRegSet.Where(
					 delegate(int x) { return ((x >= start) & (x <= iLastRegID)); }));

				sorted.Sort();

				// GrowRegisterCollection stops at column capacity, so 50 requested rows from start
				// 1 select IDs 1 to 50 but leave 40 rows, numbered with the first 40 IDs.
				if (sorted.Count() > this.NumberOfRegisters)
				{
					GrowRegisterCollection(sorted.Count());
					updateFlag = true;
				}
				else if (sorted.Count() < this.NumberOfRegisters)
				{
					ShrinkRegisterCollection(sorted.Count());
					updateFlag = true;
                }
				
                // Runs even when the count is unchanged, since a new start changes every row's ID.
                RenumberRegisters(sorted);
				
				if (updateFlag)
				{
					OnPropertyChanged("NumberOfRegisters");
				}



			}


			/// <summary>
			/// Adds blank rows to Column1 until it is full or the target is reached, then continues
			/// in Column2; with 20 per column, going from 1 row to 25 adds 19 to Column1 and 5 to
			/// Column2.
			/// </summary>
			void GrowRegisterCollection(int amtRegisters)
			{
				int currentRegisters = this.NumberOfRegisters;

				if ((Column1.Count() < _regsPerColumn) & (currentRegisters != amtRegisters))
				{
					while ((Column1.Count() != _regsPerColumn) && (currentRegisters != amtRegisters))
					{
						Column1.Add(new ModbusRegister());
						currentRegisters++;
					}
				}
				if ((Column2.Count() < _regsPerColumn) & (currentRegisters != amtRegisters))
				{
					while ((Column2.Count() != _regsPerColumn) && (currentRegisters != amtRegisters))
					{
						Column2.Add(new ModbusRegister());
						currentRegisters++;
					}
				}


			}

			/// <summary>
			/// Removes rows from the end of Column2 first, then from Column1, but the loop never
			/// removes the last row of Column1, so at least one row stays.
			/// </summary>
			void ShrinkRegisterCollection(int amtRegisters)
			{
				int currentRegisters = this.NumberOfRegisters;

				if (Column2.Count() > 0 & currentRegisters != amtRegisters)
				{
					while ((Column2.Count() != 0 ) && (currentRegisters != amtRegisters))
					{
						Column2.Remove(Column2.Last());
						currentRegisters--;
					}
				}
				if (Column1.Count() >= 1 & currentRegisters != amtRegisters)
				{
					while ((Column1.Count() > 1) && (currentRegisters != amtRegisters))
					{
						Column1.Remove(Column1.Last());
						currentRegisters--;
					}
				}
			}

			/// <summary>
			/// Assigns IDs from the sorted list in row order, Column1 then Column2, so the list
			/// needs at least as many entries as there are rows; every row's value is reset to 0.
			/// </summary>
			void RenumberRegisters(List<int> regIDCollection)
			{
				int i = 0;
				foreach (ModbusRegister reg in Column1)
				{
					reg.RegID = regIDCollection[i];
					reg.ViewMode = this._theMode;
					reg.Value = 0;
					i++;
					
				}
				foreach (ModbusRegister reg in Column2)
				{
					reg.RegID = regIDCollection[i];
					reg.ViewMode = this._theMode;
					reg.Value = 0;
					i++;
				}
			}

		
			protected void OnPropertyChanged(string name)
			{			
				PropertyChangedEventHandler handler = PropertyChanged;

				if (handler != null)
				{
					handler(this, new PropertyChangedEventArgs(name));
				}

			}

			

		}


		/// <summary>
		/// Holds the RegViewSlaveID value as a dependency property so it can be bound from XAML;
		/// the default is 0.
		/// </summary>
		public static DependencyProperty RegViewSlaveIDProperty = DependencyProperty.Register(
			"RegViewSlaveID",
			typeof(int),
			typeof(RegisterViewControl),
			new PropertyMetadata(0));




		RegisterManager _mbWriteRegs;
		RegisterManager _mbReadRegs;
		ReadType _readIs;
	
		bool _isPolling;

        /// <summary>
        /// Handlers return early while this is false; it is set only after InitializeComponent, so
        /// events raised while the XAML loads are ignored.
        /// </summary>
        bool isInit;

		DispatcherTimer _pollingTimer;

		/// <summary>
		/// The read delegate takes a start register and a count and returns values; the write
		/// delegate takes a start register and values and returns a bool.
		/// </summary>
		Func<UInt16, UInt16, List<UInt16>> _RemoteRead;
		Func<UInt16, List<UInt16>, bool> _RemoteWrite;

		public RegisterViewControl()
		{
			InitializeComponent();
            isInit = true;
		    SpinnerReadRegisters.Visibility = Visibility.Hidden;
		    SpinnerWriteRegisters.Visibility = Visibility.Hidden;
			_readIs = ReadType.OneShot;

			List<int> allModbusRegs = new List<int>();

			// Register numbers 1 to 65535; the loop starts at 1, so 0 is not in the set.
			for (int i = 1; i <= UInt16.MaxValue; i++)
			{
				allModbusRegs.Add(i);
			}


			// Both managers hold up to 40 rows (20 per column), start at register 1 and receive
			// the same list instance.
			_mbReadRegs = new RegisterManager(40, 1, allModbusRegs);
			_mbWriteRegs = new RegisterManager(40, 1, allModbusRegs);

			tbRegisterViewControlReadStart.DataContext = _mbReadRegs;
			iuRegisterViewControlReadNumRegs.DataContext = _mbReadRegs;
			tbRegisterViewControlWriteStart.DataContext = _mbWriteRegs;
			iuRegisterViewControlWriteNumRegs.DataContext = _mbWriteRegs;

			// The grids get plain List objects, which raise no collection-change events, so added
			// or removed rows appear only after Items.Refresh in WriteGridRefresh or
			// ReadGridRefresh.
			dgrdRegisterViewControlReadRegsC1.ItemsSource = _mbReadRegs.Column1;
			dgrdRegisterViewControlReadRegsC2.ItemsSource = _mbReadRegs.Column2;

			dgrdRegisterViewControlWriteRegsC1.ItemsSource = _mbWriteRegs.Column1;
			dgrdRegisterViewControlWriteRegsC2.ItemsSource = _mbWriteRegs.Column2;

			_isPolling = false;
			// A DispatcherTimer ticks on the UI thread, so its handler can touch controls
			// directly; it stays disabled until BeginPolling.
			_pollingTimer = new DispatcherTimer();

			_pollingTimer.IsEnabled = false;

		}

		/// <summary>
		/// Must be set before a read is started, as ReadLogic invokes the delegate directly.
		/// </summary>
		public Func<UInt16, UInt16, List<UInt16>> RemoteReadFunction
		{
			get { return _RemoteRead; }
			set { _RemoteRead = value; }
		}

		public Func<UInt16, List<UInt16>, bool> RemoteWriteFunction
		{
			get { return _RemoteWrite; }
			set { _RemoteWrite = value; }
		}

		

		public int RegViewSlaveID 
		{
			set { SetValue(RegViewSlaveIDProperty, value); }
			get { return (int)GetValue(RegViewSlaveIDProperty); }
		}

		private void tbRegisterViewControlReadStart_LostFocus(object sender, RoutedEventArgs e)
		{
	        if (!isInit) return;
			
		}
		
		private void tbRegisterViewControlWriteStart_LostFocus(object sender, RoutedEventArgs e)
		{
			if (!isInit) return;
			WriteGridRefresh();
		}

		/// <summary>
		/// Refreshes the read grids so rows added or removed by a count change become visible.
		/// </summary>
		private void iuRegisterViewControlReadNumRegs_ValueChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
		{
			if (!isInit) return;

			ReadGridRefresh();
		}

		private void iuRegisterViewControlWriteNumRegs_ValueChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
		{
			WriteGridRefresh();
		}

		/// <summary>
		/// Switches the read button between one-shot and polling modes; the interval box is usable
		/// only in polling mode.
		/// </summary>
		private void cbRegisterViewControlPollingSelect_SelectionChanged(object sender, RoutedEventArgs e)
		{
			if (!isInit) return;

			if (cbRegisterViewControlPollingSelect.IsChecked == true)
			{
				//enable interval
				iuRegisterViewControlPollInterval.IsEnabled = true;
				//change button content
				btnRegisterViewControlRead.Content = "Begin Polling";
				//set the flag to polling
				_readIs = ReadType.Polling;
			}
			else 
			{
				//disable interval
				iuRegisterViewControlPollInterval.IsEnabled = false;
				//change button content
				btnRegisterViewControlRead.Content = "Read Registers";
				//set the flag to oneshot
				_readIs = ReadType.OneShot;

			}
		}

		/// <summary>
		/// In polling mode the same button starts and stops the timer, with _isPolling telling
		/// which.
		/// </summary>
		private void btnRegisterViewControlRead_Click(object sender, RoutedEventArgs e)
		{
			if (!isInit) return;

			switch (_readIs)
			{
				case ReadType.OneShot:

					ReadLogic();

				break;

				case ReadType.Polling:

					if (_isPolling)
					{
						StopPolling();
					}
					else
					{
						BeginPolling();
					}

				break;
			}
		}

		/// <summary>
		/// Index 0 is decimal and 1 is hex; any other index falls back to decimal, and both
		/// managers get the same mode.
		/// </summary>
		private void cbRegisterViewControlDataDisplay_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			ModbusRegister.DisplayMode _whichMode;
			if (!isInit) return;

			switch (cbRegisterViewControlDataDisplay.SelectedIndex)
			{

				case 0:
					_whichMode = ModbusRegister.DisplayMode.Decimal;

					break;

				case 1:
					_whichMode = ModbusRegister.DisplayMode.Hex;
				
					break;

			  default:
					_whichMode = ModbusRegister.DisplayMode.Decimal;
				  break;

			}

			_mbReadRegs.DisplayMode = _whichMode;
			_mbWriteRegs.DisplayMode = _whichMode;
			
		}

		/// <summary>
		/// StartReg and ValuesUInt16 are evaluated inside Task.Run, on a thread-pool thread; the
		/// spinner stays visible until the write returns, and the delegate's bool result is not
		/// used.
		/// </summary>
		private async void btnRegisterViewControlWrite_Click(object sender, RoutedEventArgs e)
        {
            SpinnerWriteRegisters.Visibility = Visibility.Visible;

            await Task.Run(() =>
            {
                return _RemoteWrite(Convert.ToUInt16(_mbWriteRegs.StartReg), _mbWriteRegs.ValuesUInt16);
            });
            SpinnerWriteRegisters.Visibility = Visibility.Hidden;

         }

		/// <summary>
		/// ReadLogic is async void and returns at its first await, so ReadGridRefresh runs before
		/// the new values arrive; those values reach the cells later through each row's ValueString
		/// notification.
		/// </summary>
		private void _pollingTimer_Tick(object sender, EventArgs e)
		{
			ReadLogic();
			ReadGridRefresh();
		}


		private void cbRegisterViewControlRegType_Logic()
		{
			DefaultForm();
		}

		private async void ReadLogic()
		{

			SpinnerReadRegisters.Visibility = Visibility.Visible;
            // Start and count are taken inside the task on a thread-pool thread and converted to
            // UInt16; the count is the actual row count, not the requested one.
            List<UInt16> holdingRegisterReadValues = await Task.Run(() => { return _RemoteRead(Convert.ToUInt16(_mbReadRegs.StartReg), Convert.ToUInt16(_mbReadRegs.NumberOfRegisters)); });

		    // A null or empty result leaves the displayed values as they were; otherwise values
		    // fill the rows in order and any extra values are dropped.
		    if ((holdingRegisterReadValues != null) && (holdingRegisterReadValues.Count != 0))
		    {
		        _mbReadRegs.ValuesUInt16 = holdingRegisterReadValues;
		    }
            SpinnerReadRegisters.Visibility = Visibility.Hidden;
        }


		/// <summary>
		/// Setting StartReg renumbers each grid from register 1 and zeroes its values while keeping
		/// the row count; the text boxes are set separately to match.
		/// </summary>
		private void DefaultForm()
		{
				_mbReadRegs.StartReg = 1;
				_mbWriteRegs.StartReg = 1;

				tbRegisterViewControlReadStart.Text = "1";
				tbRegisterViewControlWriteStart.Text = "1";
		}

		/// <summary>
		/// Takes the interval in whole seconds from the interval box, using 1 when it is empty, and
		/// locks the range controls and write button so the polled range stays fixed while the
		/// timer runs.
		/// </summary>
		private void BeginPolling()
		{
			TimeSpan theInterval = new TimeSpan(0, 0, Convert.ToInt32(iuRegisterViewControlPollInterval.Value == null ? 1 : iuRegisterViewControlPollInterval.Value));
			iuRegisterViewControlPollInterval.IsEnabled = false;
			cbRegisterViewControlPollingSelect.IsEnabled = false;
			tbRegisterViewControlReadStart.IsEnabled = false;
			iuRegisterViewControlReadNumRegs.IsEnabled = false;

			grbRegisterViewControlSource.IsEnabled = false;


			_pollingTimer.Interval = theInterval;

			// Attached here and detached in StopPolling, so the handler is attached once per
			// polling session and does not pile up across start and stop cycles.
			_pollingTimer.Tick += new EventHandler(_pollingTimer_Tick);

			_isPolling = true;
			btnRegisterViewControlRead.Content = "Stop Polling";
			_pollingTimer.IsEnabled = true;
			btnRegisterViewControlWrite.IsEnabled = false;

		}

		private void StopPolling()
		{

			_pollingTimer.IsEnabled = false;
			_isPolling = false;
			// Removing a handler that is not attached has no effect, so StopPolling can run when
			// no polling is active.
			_pollingTimer.Tick -= _pollingTimer_Tick;
			cbRegisterViewControlPollingSelect.IsEnabled = true;
			tbRegisterViewControlReadStart.IsEnabled = true;
			iuRegisterViewControlReadNumRegs.IsEnabled = true;

			grbRegisterViewControlSource.IsEnabled = true;
			btnRegisterViewControlWrite.IsEnabled = true;

			// Restores the button label and read mode from the check box, the same way its change
			// handler does.
			if (cbRegisterViewControlPollingSelect.IsChecked == true)
			{
				//enable interval
				iuRegisterViewControlPollInterval.IsEnabled = true;
				//change button content
				btnRegisterViewControlRead.Content = "Begin Polling";
				//set the flag to polling
				_readIs = ReadType.Polling;
			}
			else
			{
				//disable interval
				iuRegisterViewControlPollInterval.IsEnabled = false;
				//change button content
				btnRegisterViewControlRead.Content = "Read Registers";
				//set the flag to oneshot
				_readIs = ReadType.OneShot;

			}
		}

		/// <summary>
		/// Rebuilds the write grids' rows from their plain lists so count changes show; value
		/// changes show without this through row notifications.
		/// </summary>
		private void WriteGridRefresh()
		{
			dgrdRegisterViewControlWriteRegsC1.Items.Refresh();
			dgrdRegisterViewControlWriteRegsC2.Items.Refresh();

		}

		private void ReadGridRefresh()
		{
			dgrdRegisterViewControlReadRegsC1.Items.Refresh();
			dgrdRegisterViewControlReadRegsC2.Items.Refresh();
		}

		/// <summary>
		/// Stops polling from outside the control, running the full StopPolling reset whether or
		/// not polling is active.
		/// </summary>
		public void MinimizedControlStopPolling()
		{
			StopPolling();
		}
	}
}
