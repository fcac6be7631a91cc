/*
 * A WPF dialog gathers serial link settings (port, baud rate, parity, single-wire), typed in by
 * hand or picked from a list of sensors that a caller-supplied search returns. The constructor
 * fills the combo boxes from the ports now on the machine and from the saved application settings.
 * Connect and Force write the chosen values back to those settings, record the reason for closing
 * in a CloseStatus and set DialogResult to true. Cancel, or a port that has gone away, sets it to
 * false. FindAllSensors must be assigned before the find button is used, because the search calls
 * it on a worker thread.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.IO.Ports;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Collections.ObjectModel;

namespace SensorConfigurationTool {
	public partial class ConfigureCommsWindow : Window {

		/// <summary>
		/// Read back through CloseType after the dialog closes. It stays None when Connect or Force
		/// closes the dialog because the chosen port is no longer present.
		/// </summary>
		public enum CloseStatus {
			None = 0,
			Cancel = 1,
			Close = 2,
			Connect = 3,
			Force = 4
		}

		private CloseStatus _csClose;

		private Func<bool, List<CommItem>> _findAllSensors;


		public ConfigureCommsWindow() {

			InitializeComponent();

			this.cboxCommPort.ItemsSource = SerialPort.GetPortNames();

			SetCBIndex(this.cboxCommPort, SensorConfigurationTool.Properties.Settings.Default.CommPort);
			SetCBIndex(this.cboxBaudRate, SensorConfigurationTool.Properties.Settings.Default.BaudRate.ToString());
			// Parity is saved as the enum name, such as "Even", so it is matched against the combo
			// item text.
			SetCBIndex(this.cboxParity, SensorConfigurationTool.Properties.Settings.Default.Parity.ToString());
			this.cbSingleWire.IsChecked = SensorConfigurationTool.Properties.Settings.Default.SingleWire;

			if ((this.cboxCommPort.SelectedIndex == -1) && (this.cboxCommPort.Items.Count > 0)) {

				this.cboxCommPort.SelectedIndex = 0;

			}

			this.AvailableConns = new ObservableCollection<CommItem>();
			lbConnectionOptions.DataContext = this;

			this._csClose = CloseStatus.None;

			this.Connected = false;
			
			SpinnerConnectFind.Visibility = Visibility.Hidden;

		}


		#region Public Accessor Section

		public string CommPort {

			get {

				string tmp = "";
				
				if (!string.IsNullOrEmpty((string)cboxCommPort.SelectedValue)) {

					tmp = cboxCommPort.SelectedValue.ToString();

				}

				return tmp;

			}

			set {

				if (cboxCommPort.Items.Contains(value)) {

					cboxCommPort.SelectedValue = value;

				}

			}

		}

		public int BaudRate {

			get {

				int tmp;

				if (int.TryParse((string)cboxBaudRate.SelectedValue, out tmp)) {

					return tmp;

				}

				// Used when nothing is selected or the selected text is not a number.
				return 9600;

			}

			set {

				if (cboxBaudRate.Items.Contains(value.ToString())) {

					cboxBaudRate.SelectedValue = value.ToString();

				}

			}

		}

		public Parity Parity {

			get {

				Parity tmp = Parity.None;

				if (cboxParity.SelectedValue != null) {

					// The enum is taken from the item position, not its text, so the items must
					// follow the Parity enum order; index 2, for example, yields Parity.Even.
					tmp = (Parity)(cboxParity.SelectedIndex);

				}

				return tmp;

			}

			set {

				if (cboxParity.Items.Contains(value.ToString())) {

					cboxParity.SelectedValue = value.ToString();

				}

			}

		}

        public bool SingleWire
        {

            get {

                bool tmp = false;

                // An indeterminate checkbox (null) reads as false.
                if (cbSingleWire.IsChecked != null) {

                    tmp = (bool)cbSingleWire.IsChecked;

                }

                return tmp;

            }

            set {

                cbSingleWire.IsChecked = value;

            }

        }



        public bool Connected { get; set; }

        public CloseStatus CloseType {

			get {

				return this._csClose;

			}

		}

		public string StatusText {

			set {

				// An empty string is ignored, so the previous status message stays.
				if (value != "") {

					this.tblockStatus.Text = value;

				}

			}

		}

		public ObservableCollection<CommItem> AvailableConns { get; set; }

		public Func<bool, List<CommItem>> FindAllSensors {

			get {

				return this._findAllSensors;

			}

			set {

				this._findAllSensors = value;

			}

		}

		#endregion //Public Accessor Section


		#region Control Callback Section

		private void btnCancel_Click(object sender, RoutedEventArgs e) {

			this._csClose = CloseStatus.Cancel;

			this.DialogResult = false;

		}

		private void btnConnect_Click(object sender, RoutedEventArgs e) {

			// The port is checked again against the live list, since a device can be unplugged
			// after the list was filled.
			if (SerialPort.GetPortNames().Contains(this.CommPort)) {

				bool saveBoxNames = false;


				// In auto mode the selected sensor's settings are pushed through the setters,
				// which ignore values missing from the lists. With no sensor selected nothing is
				// saved and the dialog stays open.
				if (rbConnectManual.IsChecked == false) {

					CommItem selectedItem = (CommItem)lbConnectionOptions.SelectedValue;

					if (selectedItem != null) {

						this.CommPort = selectedItem.CommPort;
						this.BaudRate = selectedItem.BaudRate;
						this.Parity = selectedItem.Parity;
						this.SingleWire = selectedItem.SingleWire;

						saveBoxNames = true;

					}

				} else {

					saveBoxNames = true;

				}


				if (saveBoxNames) {

					// The saved values are read back from the controls, so in auto mode they
					// reflect what the setters accepted.
					Properties.Settings.Default.BaudRate = this.BaudRate;
					Properties.Settings.Default.CommPort = this.CommPort;
					Properties.Settings.Default.Parity = this.Parity.ToString();
					Properties.Settings.Default.SingleWire = this.SingleWire;
					Properties.Settings.Default.Save();


					this._csClose = CloseStatus.Connect;

					this.DialogResult = true;

				}

			} else {

				this.DialogResult = false;

			}

		}

		/// <summary>
		/// Saves the manual settings without any search result. The button is shown only in manual
		/// mode.
		/// </summary>
		private void btnForce_Click(object sender, RoutedEventArgs e) {

			if (SerialPort.GetPortNames().Contains(this.CommPort)) {

				Properties.Settings.Default.BaudRate = this.BaudRate;
				Properties.Settings.Default.CommPort = this.CommPort;
				Properties.Settings.Default.Parity = this.Parity.ToString();
				Properties.Settings.Default.SingleWire = this.SingleWire;
				Properties.Settings.Default.Save();


				this._csClose = CloseStatus.Force;

				this.DialogResult = true;

			} else {

				this.DialogResult = false;

			}

		}

		private void rbConnectManual_Click(object sender, RoutedEventArgs e) {

			this.gManualConnectPanel.Visibility = Visibility.Visible;
			this.spAutoConnectPanel.Visibility = Visibility.Collapsed;
			btnForce.Visibility = Visibility.Visible;
		}

		private void rbConnectAuto_Click(object sender, RoutedEventArgs e) {

			this.gManualConnectPanel.Visibility = Visibility.Collapsed;
			this.spAutoConnectPanel.Visibility = Visibility.Visible;
			btnForce.Visibility = Visibility.Collapsed;

		}

		/// <summary>
		/// Picks the item equal to Content, or the first item when there is no match. An empty list
		/// is left unselected.
		/// </summary>
		private void SetCBIndex(ComboBox cbox, string Content) {

			int indexcbox = cbox.Items.IndexOf(Content);

			if (cbox.Items.Count > 0) {

				if (indexcbox >= 0) {
					cbox.SelectedIndex = indexcbox;
				}
				else {
					cbox.SelectedIndex = 0;
				}

			}

		}

		#endregion //Control Callback Section


		/// <summary>
		/// Reloads the port list before the drop-down opens so that newly attached ports appear.
		/// </summary>
		private void cboxCommPort_MouseDown(object sender, MouseButtonEventArgs e) {

			this.cboxCommPort.ItemsSource = SerialPort.GetPortNames();

		}

		private void refreshCommPorts_Click(object sender, RoutedEventArgs e) {

			this.cboxCommPort.ItemsSource = SerialPort.GetPortNames();

			if((this.cboxCommPort.SelectedIndex == -1) && (this.cboxCommPort.Items.Count > 0)) {

				this.cboxCommPort.SelectedIndex = 0;

			}

		}

		private void FindAvailSesors_Click(object sender, RoutedEventArgs e) {

			this.FindAllSensorsButton();

		}

		/// <summary>
		/// The spinner shows and the buttons stay disabled while the search runs. The quick flag is
		/// read on the UI thread before Task.Run, and the results are added after the await, back
		/// on the UI thread, because controls cannot be touched from the worker.
		/// </summary>
		private async void FindAllSensorsButton() {

			SpinnerConnectFind.Visibility = Visibility.Visible;
			spConnectButtonsPanel.IsEnabled = false;

			AvailableConns.Clear();

			bool quick = cbConnectQuickFind.IsChecked.Value;

			var list = await Task.Run(() => { return this._findAllSensors(quick); });

			foreach (var AvailableItem in list) {

				AvailableConns.Add(AvailableItem);

			}

			lbConnectionOptions.Items.Refresh();

			spConnectButtonsPanel.IsEnabled = true;
			SpinnerConnectFind.Visibility = Visibility.Hidden;

		}
	}
}
