/*
 * A WPF control that reads and writes a device's firmware (hex) image and EEPROM image through
 * delegates the host assigns, and shows part numbers, versions and status text for each. Every
 * button handler follows the same path. It exits at once if another operation is running, asks for
 * a file with pickFileDialog, and reads and caches the bootloader signature in
 * BootloaderPartNumber while that is still 0. It then runs the matching delegate on a background
 * task behind a spinner and reports the outcome through bound properties and updateDisplay. The
 * two write handlers can first compare the leading six-digit part number of the device image with
 * that of the chosen file. Property setters raise PropertyChanged, so text boxes whose DataContext
 * is this control refresh on their own.
 */
using Microsoft.Win32;
using System;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace SensorConfigurationTool
{
    /// <summary>
    /// Interaction logic for ReprogramControl.xaml
    /// </summary>
    public sealed partial class ReprogramControl : UserControlWithNotifyErrorBase, INotifyPropertyChanged
    {
        /// <summary>
        /// Receives the path of every hex file confirmed in pickFileDialog, whether it was picked
        /// as a save target or as a file to open.
        /// </summary>
        private String HexFileName = "";
        /// <summary>
        /// Receives the path of every EEPROM file confirmed in pickFileDialog, in both read and
        /// write modes.
        /// </summary>
        private String EepromFileName = "";
        /// <summary>
        /// Marks a value as not yet known. Displayed values start at it, updateDisplay clears a
        /// status box with it, and the write handlers treat a device version equal to it as "device
        /// reported nothing", which blocks the part-number check and the write.
        /// </summary>
        private const string Uninitialized = "";
        /// <summary>
        /// Stops overlapping device operations. Each handler checks and sets this flag before its
        /// first await, and clicks run on the UI thread, so a second click during an await sees
        /// true and returns without doing anything.
        /// </summary>
        private bool _readInProg;
        /// <summary>
        /// Sets the DataContext of each bound control to this control so XAML bindings resolve
        /// against the properties below, hides every spinner, and seeds the displayed values.
        /// </summary>
        public ReprogramControl()
        {
            InitializeComponent();
            // Each control gets its DataContext one by one; a control whose XAML binds to a
            // property here but is left out of this list would not resolve that binding.
            this.tbReprogramPartNumber.DataContext = this;
            this.btnReprogramReadHexFromDevice.DataContext = this;
            this.btnReprogramHexFileFromDisk.DataContext = this;
            this.btnReprogramWriteFirmware.DataContext = this;
            this.btnReprogEEPReadPN.DataContext = this;
            this.btnReprogramReadEEPROMFromDevice.DataContext = this;
            this.btnReprogramEEPROMFromDisk.DataContext = this;
            this.btnReprogramWriteEEPROM.DataContext = this;

            // The spinners stay hidden until a handler shows one for the length of a background
            // call.
            this.SpinnerReprogramGetSig.Visibility = Visibility.Hidden;
            this.SpinnerReprogramEepromRead.Visibility = Visibility.Hidden;
            this.SpinnerReprogramEepromWrite.Visibility = Visibility.Hidden;
            this.SpinnerReprogramHexRead.Visibility = Visibility.Hidden;
            this.SpinnerReprogramHexWrite.Visibility = Visibility.Hidden;

            //Reprogram Eeprom tab
            this.btnReprogFirmReadPN.DataContext = this;
            this.EEPROMNumberAndVersionOnDevice = Uninitialized;
            this.tbReprogramEEPROMVersion.DataContext = this;
            this.EEPROMFileFromDeviceName = Uninitialized;
            this.tbReprogramEEPROMFromDevice.DataContext = this;
            this.EEPROMNumberAndVersionOnDisk = Uninitialized;
            this.tbRegprogramEEPROMFromDisk.DataContext = this;
            this.EEPROMFileFromDiskName = Uninitialized;
            this.tbReprogramEEPROMFromFile.DataContext = this;


            // reprogram firmware tab
            this.HexNumberAndVersionOnDevice = Uninitialized;
            this.tbReprogramHexVersion.DataContext = this;
            this.HexFileFromDeviceName = Uninitialized;
            this.tbReprogramFirmwareFromDevice.DataContext = this;
            this.HexNumberAndVersionOnDisk = Uninitialized;
            this.tbReprogramHexVersionDisk.DataContext = this;
            this.HexFileFromDiskName = Uninitialized;
            this.tbReprogramFirmwareFromFile.DataContext = this;
        }

        /// <summary>
        /// Raised by OnPropertyChanged from each property setter so WPF bindings re-read the value.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        private int _bootloaderPartNumber = 0;
        /// <summary>
        /// A value of 0 means the signature is unknown. Handlers call ReadSignature only while it
        /// is 0 and store the result, so a read that returns 0 is retried on the next action.
        /// Because the setter is public, outside code can store 0 to force a fresh read.
        /// </summary>
        public int BootloaderPartNumber
        {
            get { return _bootloaderPartNumber; }
            set { _bootloaderPartNumber = value; OnPropertyChanged("BootloaderPartNumber"); }
        }

        private string _EEPROMNumberAndVersionOnDevice = Uninitialized;
        /// <summary>
        /// Text returned by GetEEPROMNumberAndVersion. Its first six characters are parsed as the
        /// part number when an EEPROM write is checked.
        /// </summary>
        public string EEPROMNumberAndVersionOnDevice
        {
            get { return _EEPROMNumberAndVersionOnDevice; }
            private set { _EEPROMNumberAndVersionOnDevice = value; OnPropertyChanged("EEPROMNumberAndVersionOnDevice"); }
        }

        private string _EEPROMNumberAndVersionOnDisk = Uninitialized;
        /// <summary>
        /// Text returned by GetEEPROMNumberAndVersionFromFile for the chosen source file. It is
        /// compared with the device value before a checked write.
        /// </summary>
        public string EEPROMNumberAndVersionOnDisk
        {
            get { return _EEPROMNumberAndVersionOnDisk; }
            private set { _EEPROMNumberAndVersionOnDisk = value; OnPropertyChanged("EEPROMNumberAndVersionOnDisk"); }
        }

        private string _EEPROMFileFromDeviceName = Uninitialized;
        /// <summary>
        /// Save path for an EEPROM image read from the device. It also pre-fills the next save
        /// dialog.
        /// </summary>
        public string EEPROMFileFromDeviceName
        {
            get { return _EEPROMFileFromDeviceName; }
            private set { _EEPROMFileFromDeviceName = value; OnPropertyChanged("EEPROMFileFromDeviceName"); }
        }

        private string _EEPROMFileFromDiskName = Uninitialized;
        /// <summary>
        /// Source path for an EEPROM write. Both the load-from-disk and write buttons open a dialog
        /// pre-filled with it and replace it only when the user confirms.
        /// </summary>
        public string EEPROMFileFromDiskName
        {
            get { return _EEPROMFileFromDiskName; }
            private set { _EEPROMFileFromDiskName = value; OnPropertyChanged("EEPROMFileFromDiskName"); }
        }

        private string _HexNumberAndVersionOnDevice = Uninitialized;
        /// <summary>
        /// Firmware part number and version text read from the device with
        /// GetHexFileNumberAndVersion.
        /// </summary>
        public string HexNumberAndVersionOnDevice
        {
            get { return _HexNumberAndVersionOnDevice; }
            private set { _HexNumberAndVersionOnDevice = value; OnPropertyChanged("HexNumberAndVersionOnDevice"); }
        }

        private string _HexFileFromDeviceName = Uninitialized;
        /// <summary>
        /// Save path for a firmware image read from the device.
        /// </summary>
        public string HexFileFromDeviceName
        {
            get { return _HexFileFromDeviceName; }
            private set { _HexFileFromDeviceName = value; OnPropertyChanged("HexFileFromDeviceName"); }
        }

        private string _HexNumberAndVersionOnDisk = Uninitialized;
        /// <summary>
        /// Firmware part number and version text read from the chosen hex file.
        /// </summary>
        public string HexNumberAndVersionOnDisk
        {
            get { return _HexNumberAndVersionOnDisk; }
            private set { _HexNumberAndVersionOnDisk = value; OnPropertyChanged("HexNumberAndVersionOnDisk"); }
        }

        private string _HexFileFromDiskName = Uninitialized;
        /// <summary>
        /// Source path for a firmware write; the load and write buttons share it just as the EEPROM
        /// pair does.
        /// </summary>
        public string HexFileFromDiskName
        {
            get { return _HexFileFromDiskName; }
            private set { _HexFileFromDiskName = value; OnPropertyChanged("HexFileFromDiskName"); }
        }
        /// <summary>
        /// Passed to every device delegate. It is set only by the reboot-type combo box, so it
        /// stays false until a selection change fires.
        /// </summary>
        private bool Autoboot { get; set; }



        /// <summary>
        /// Host-supplied; takes the Autoboot flag and yields the bootloader signature that is
        /// cached in BootloaderPartNumber.
        /// </summary>
        public Func<bool, Task<int>> ReadSignature { get { return _ReadSignature; } set { _ReadSignature = value; } }
        private Func<bool, Task<int>> _ReadSignature;

        /// <summary>
        /// Host-supplied; takes Autoboot and yields the EEPROM part number and version text from
        /// the device.
        /// </summary>
        public Func<bool, Task<string>> GetEEPROMNumberAndVersion { get { return _GetEEPROMNumberAndVersion; } set { _GetEEPROMNumberAndVersion = value; } }
        private Func<bool, Task<string>> _GetEEPROMNumberAndVersion;

        /// <summary>
        /// Host-supplied; takes Autoboot and then the target path, and reports success of saving
        /// the device EEPROM to that path.
        /// </summary>
        public Func<bool, string, Task<bool>> ReadEntireEEPROM { get { return _ReadEntireEEPROM; } set { _ReadEntireEEPROM = value; } }
        private Func<bool, string, Task<bool>> _ReadEntireEEPROM;

        /// <summary>
        /// Host-supplied; takes the source path first and Autoboot second, the reverse of the read
        /// delegates, and reports whether the EEPROM write succeeded.
        /// </summary>
        public Func<string, bool, Task<bool>> WriteEEPROM { get { return _WriteEEPROM; } set { _WriteEEPROM = value; } }
        private Func<string, bool, Task<bool>> _WriteEEPROM;

        /// <summary>
        /// Host-supplied; takes a file path and yields the EEPROM part number and version text
        /// found in that file.
        /// </summary>
        public Func<string, Task<string>> GetEEPROMNumberAndVersionFromFile { get { return _GetEEPROMNumberAndVersionFromFile; } set { _GetEEPROMNumberAndVersionFromFile = value; } }
        private Func<string, Task<string>> _GetEEPROMNumberAndVersionFromFile;

        /// <summary>
        /// Host-supplied; takes Autoboot and yields the firmware part number and version text from
        /// the device.
        /// </summary>
        public Func<bool, Task<string>> GetHexFileNumberAndVersion { get { return _GetHexFileNumberAndVersion; } set { _GetHexFileNumberAndVersion = value; } }
        private Func<bool, Task<string>> _GetHexFileNumberAndVersion;

        /// <summary>
        /// Host-supplied; takes Autoboot and then the target path, and reports success of saving
        /// the device firmware there.
        /// </summary>
        public Func<bool, string, Task<bool>> ReadEntireHex { get { return _ReadEntireHex; } set { _ReadEntireHex = value; } }
        private Func<bool, string, Task<bool>> _ReadEntireHex;

        /// <summary>
        /// Host-supplied; takes a hex file path and yields the part number and version text found
        /// in it.
        /// </summary>
        public Func<string, Task<string>> GetHexNumberAndVersionFromFile { get { return _GetHexNumberAndVersionFromFile; } set { _GetHexNumberAndVersionFromFile = value; } }
        private Func<string, Task<string>> _GetHexNumberAndVersionFromFile;

        /// <summary>
        /// Host-supplied; takes the source path and then Autoboot, and reports whether the firmware
        /// write succeeded.
        /// </summary>
        public Func<string, bool, Task<bool>> WriteHex { get { return _WriteHex; } set { _WriteHex = value; } }
        private Func<string, bool, Task<bool>> _WriteHex;


        private void cboxReprogramRebootTypeSelect_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Reads the selected item as a ComboBoxItem so its Content can be turned into text.
            ComboBoxItem cbi = this.cboxReprogramRebootTypeSelect.SelectedItem as ComboBoxItem;
            // Case-insensitive substring test on the item text: content "Auto reset" gives true,
            // and any text lacking "auto" gives false. The write handlers separately treat
            // SelectedIndex 1 as auto reset, so item order and wording must stay in step.
            Autoboot = Convert.ToString(cbi.Content).ToLower().Contains("auto");
        }

        /// <summary>
        /// Shows the EEPROM part number and version from the device, reading the signature first if
        /// it is still unknown. Unlike the firmware-version handler, it asks for the version even
        /// if the signature read left 0.
        /// </summary>
        private async void btnReprogramGetEEPROMVersionFromDevice_click(object sender, RoutedEventArgs e)
        {
            if (_readInProg)
            {
                return;
            }
            _readInProg = true;
            if (BootloaderPartNumber == 0)
            {
                this.SpinnerReprogramGetSig.Visibility = Visibility.Visible;
                // Task.Run unwraps the delegate's Task<int>, so the awaited value is the signature
                // itself. Work runs off the UI thread, and the code after the await resumes on it
                // so controls can be touched.
                int readSig = await Task.Run(() => 
                {
                    return _ReadSignature(Autoboot);
                });
                this.SpinnerReprogramGetSig.Visibility = Visibility.Hidden;
                BootloaderPartNumber = readSig;
            }
            this.SpinnerReprogramEepromRead.Visibility = Visibility.Visible;
            // Assigning the bound property raises PropertyChanged, which refreshes
            // tbReprogramEEPROMVersion.
            EEPROMNumberAndVersionOnDevice = await Task.Run(() => 
            {
                return _GetEEPROMNumberAndVersion(Autoboot);
            });

            this.SpinnerReprogramEepromRead.Visibility = Visibility.Hidden;
            _readInProg = false;
        }

        /// <summary>
        /// Always reads the signature again and overwrites the cached value, even if the new value
        /// is 0.
        /// </summary>
        private async void btnReprogGetPartNum_click(object sender, RoutedEventArgs e)
        {
            if (_readInProg)
            {
                return;
            }
            _readInProg = true;
            this.SpinnerReprogramGetSig.Visibility = Visibility.Visible;
            int readSig = await Task.Run(() =>
            {
                return _ReadSignature(Autoboot);
            });
            this.SpinnerReprogramGetSig.Visibility = Visibility.Hidden;
            BootloaderPartNumber = readSig;
            _readInProg = false;
        }


        /// <summary>
        /// Saves the device EEPROM to a file: asks for a save path, makes sure the signature is
        /// known, then runs ReadEntireEEPROM and shows the outcome.
        /// </summary>
        private async void btnReprogramReadEEPROMFromDevice_Click(object sender, RoutedEventArgs e)
        {
            if (_readInProg)
            {
                return;
            }
            _readInProg = true;

            bool dialogResult;
            // Opens a save dialog. When confirmed, it has already stored the path in
            // EEPROMFileFromDeviceName, which the checks below rely on.
            dialogResult = pickFileDialog(false, true);

            // The signature is read only after the user confirms a path, so cancelling the dialog
            // does not touch the device.
            if (dialogResult && BootloaderPartNumber == 0)
            {
                this.SpinnerReprogramGetSig.Visibility = Visibility.Visible;
                int readSig = await Task.Run(() =>
                {
                    return _ReadSignature(Autoboot);
                });
                this.SpinnerReprogramGetSig.Visibility = Visibility.Hidden;
                BootloaderPartNumber = readSig;
            }

            // Both conditions must hold: a stored path, and a confirmed dialog with a nonzero
            // signature. A path left from an earlier pick is not enough after a cancel.
            if (EEPROMFileFromDeviceName != "")
            {
                if (dialogResult && BootloaderPartNumber != 0)
                {
                    this.SpinnerReprogramEepromRead.Visibility = Visibility.Visible;
                    // display no third argument. we are getting ready to try an operation
                    updateDisplay(false, true, null, Uninitialized);
                    // Clears the status box first so an old result is not shown while the read
                    // runs; afterwards it shows "Read success: name" or "Read failure: name".
                    bool readResult = await Task.Run(() =>
                    {
                        return _ReadEntireEEPROM(Autoboot, EEPROMFileFromDeviceName);
                    });
                    // display third argument after success or failure of operation
                    updateDisplay(false, true, readResult, EEPROMFileFromDeviceName);
                    this.SpinnerReprogramEepromRead.Visibility = Visibility.Hidden;
                }
            }
            _readInProg = false;
        }

        /// <summary>
        /// Loads a chosen EEPROM file and shows the part number and version stored in it, without
        /// touching the device.
        /// </summary>
        private async void btnReprogramEEPROMFromDisk_Click(object sender, RoutedEventArgs e)
        {
            if (_readInProg)
            {
                return;
            }
            _readInProg = true;
            // Opens an open-file dialog pre-filled with the last source path. On confirm it
            // replaces EEPROMFileFromDiskName.
            bool result = pickFileDialog(false, false);

            if (EEPROMFileFromDiskName != "")
            {
                if (result)
                {
                    // Reuses the EEPROM write spinner, since this value feeds the write-side
                    // display.
                    this.SpinnerReprogramEepromWrite.Visibility = Visibility.Visible;
                    EEPROMNumberAndVersionOnDisk = await Task.Run(() =>
                    {
                        return _GetEEPROMNumberAndVersionFromFile(EEPROMFileFromDiskName);
                    });


                    this.SpinnerReprogramEepromWrite.Visibility = Visibility.Hidden;
                }
            }
            _readInProg = false;
        }

        /// <summary>
        /// Writes a chosen EEPROM file to the device, optionally after checking that the file's
        /// part number matches the one the device reports.
        /// </summary>
        private async void btnReprogramWriteEEPROM_Click(object sender, RoutedEventArgs e)
        {
            if (_readInProg)
            {
                return;
            }
            _readInProg = true;
            // Asks for the source file each time, even if one was loaded before; cancelling skips
            // the whole write.
            bool result = pickFileDialog(false, false);

            if (EEPROMFileFromDiskName != "")
            {
                if (result)
                {
                    // get device signature
                    if (result && BootloaderPartNumber == 0)
                    {
                        // The signature is read outside the try block below, so an exception here
                        // is not caught by that handler.
                        this.SpinnerReprogramGetSig.Visibility = Visibility.Visible;
                        int readSig = await Task.Run(() =>
                        {
                            return _ReadSignature(Autoboot);
                        });

                        this.SpinnerReprogramGetSig.Visibility = Visibility.Hidden;
                        BootloaderPartNumber = readSig;
                    }


                    // Nothing is written while the signature is still 0.
                    if (BootloaderPartNumber != 0)
                    {
                        this.SpinnerReprogramEepromWrite.Visibility = Visibility.Visible;
                        // Exceptions from the awaited version and write delegates land in the
                        // catch below, and the spinner is still hidden afterwards.
                        try
                        {
                            // display no third argument. we are getting ready to try an operation
                            updateDisplay(false, false, null, Uninitialized);

                            // Stays false unless a path below explicitly allows the write.
                            bool proceed = false;
                            // The device version is read even when checking is off. It refreshes
                            // the display, and an exception from it ends the attempt before any
                            // write.
                            EEPROMNumberAndVersionOnDevice = await Task.Run(() =>
                            {
                                return _GetEEPROMNumberAndVersion(Autoboot);
                            });

                            // A checkbox in the indeterminate (null) state counts as checked.
                            if (cbReprogramCheckVersion.IsChecked ?? true)
                            {
                                // An empty device version skips the comparison and records a
                                // failure instead of writing.
                                if (EEPROMNumberAndVersionOnDevice != Uninitialized)
                                {
                                    // Reads the file's part number only now, so the comparison
                                    // uses the file just picked.
                                    EEPROMNumberAndVersionOnDisk = await Task.Run(() =>
                                    {
                                        return _GetEEPROMNumberAndVersionFromFile(EEPROMFileFromDiskName);
                                    });

                                    int fileVal;
                                    int deviceVal;

                                    // The first six characters must parse as int on both sides.
                                    // For example "123456 v2" on the device and "123456 v3" in the
                                    // file both give 123456 and allow the write, while "12AB56" or
                                    // text shorter than six characters falls to the else branch.
                                    if (
                                        EEPROMNumberAndVersionOnDevice.Length >= 6
                                        && EEPROMNumberAndVersionOnDisk.Length >= 6
                                        && int.TryParse(EEPROMNumberAndVersionOnDevice.Substring(0, 6), out deviceVal)
                                        && int.TryParse(EEPROMNumberAndVersionOnDisk.Substring(0, 6), out fileVal))
                                    {
                                        // Only the six-character prefix is compared, so a version
                                        // difference after it does not block the write.
                                        if (fileVal != deviceVal)
                                        {
                                            MessageBox.Show("EEPROM Part number from device doesn't match the EEPROM part number from the file. To proceed, unselect the \"Check part number when programming\" checkbox and try again.",
                                            "Part number mismatch", MessageBoxButton.OK);
                                            proceed = false;
                                        }
                                        else
                                        {
                                            proceed = true;
                                        }
                                    }
                                    else
                                    {
                                        // Index 1 is taken as auto reset. There, an unreadable
                                        // part number is refused outright; under the other reboot
                                        // types the user is asked.
                                        if (cboxReprogramRebootTypeSelect.SelectedIndex == 1) // auto reset
                                        {
                                            MessageBox.Show("EEPROM Part number could not be determined. To proceed, unselect the \"Check part number when programming\" checkbox and try again.",
                                            "Part number mismatch", MessageBoxButton.OK);
                                            proceed = false;
                                        }
                                        else
                                        {
                                            // Answering No leaves proceed false, so nothing is
                                            // written and no status is shown.
                                            if (MessageBox.Show("EEPROM Part number could not be determined.  Would you like to proceed?",
                                                  "Part number mismatch", MessageBoxButton.YesNo) == MessageBoxResult.Yes)
                                            {
                                                proceed = true;
                                            }
                                        }
                                    }

                                }
                                else
                                {
                                    // Shows "Write failure" with the file name even though no
                                    // write was tried, because the device returned no version.
                                    updateDisplay(false, false, false, EEPROMFileFromDiskName);
                                }
                            }
                            else
                            {
                                // With the check turned off, the file is written without reading
                                // its part number.
                                proceed = true;
                            }



                            if (proceed)
                            {
                                // Path first and Autoboot second, matching the WriteEEPROM
                                // signature.
                                bool writeResult = await Task.Run(() =>
                                {
                                    return _WriteEEPROM(EEPROMFileFromDiskName, Autoboot);
                                });
                                // display third argument after success or failure of operation
                                updateDisplay(false, false, writeResult, EEPROMFileFromDiskName);
                            }
                        }
                        catch (Exception excp)
                        {
                            // Shows only the exception message; the status box keeps whatever it
                            // last showed.
                            MessageBox.Show(excp.Message);
                        }
                        this.SpinnerReprogramEepromWrite.Visibility = Visibility.Hidden;
                    }
                }
            }
            // Reset on every path that reaches the end. A return or exception before this line
            // would leave further clicks ignored.
            _readInProg = false;

        }

        /// <summary>
        /// Shows the firmware part number and version, reading the signature first if needed. The
        /// version is requested only when the signature is nonzero.
        /// </summary>
        private async void btnReprogramGetFirmwareVersionFromDevice_click(object sender, RoutedEventArgs e)
        {
            if (_readInProg)
            {
                return;
            }
            _readInProg = true;

            if (BootloaderPartNumber == 0)
            {
                this.SpinnerReprogramGetSig.Visibility = Visibility.Visible;
                int readSig = await Task.Run(() =>
                {
                    return _ReadSignature(Autoboot);
                });

                this.SpinnerReprogramGetSig.Visibility = Visibility.Hidden;
                BootloaderPartNumber = readSig;
            }

            if (BootloaderPartNumber != 0)
            {
                this.SpinnerReprogramHexRead.Visibility = Visibility.Visible;
                HexNumberAndVersionOnDevice = await Task.Run(() =>
                {
                    return _GetHexFileNumberAndVersion(Autoboot);
                });

                this.SpinnerReprogramHexRead.Visibility = Visibility.Hidden;
            }
            _readInProg = false;
        }


        /// <summary>
        /// Saves the device firmware to a hex file; it follows the same order as the EEPROM save
        /// handler, using the hex delegates and fields.
        /// </summary>
        private async void btnReprogramReadHexFromDevice_Click(object sender, RoutedEventArgs e)
        {
            if (_readInProg)
            {
                return;
            }
            _readInProg = true;


            // Save dialog pre-filled with the last firmware save path; on confirm it updates
            // HexFileFromDeviceName.
            bool result = pickFileDialog(true, true);

            if (HexFileFromDeviceName != "")
            {
                if (result)
                {
                    // Reached only after a confirmed dialog, so cancelling leaves the device
                    // alone.
                    if (BootloaderPartNumber == 0)
                    {
                        this.SpinnerReprogramGetSig.Visibility = Visibility.Visible;
                        int readSig = await Task.Run(() =>
                        {
                            return _ReadSignature(Autoboot);
                        });

                        this.SpinnerReprogramGetSig.Visibility = Visibility.Hidden;
                        BootloaderPartNumber = readSig;
                    }

                    if (BootloaderPartNumber != 0)
                    {
                        this.SpinnerReprogramHexRead.Visibility = Visibility.Visible;
                        // display no third argument. we are getting ready to try an operation
                        updateDisplay(true, true, null, Uninitialized);
                        // ReadEntireHex takes Autoboot first and the path second; the status box
                        // is cleared before and filled after with the outcome.
                        bool readResult = await Task.Run(() =>
                        {
                            return _ReadEntireHex(Autoboot, HexFileFromDeviceName);
                        });
                        // display third argument after success or failure of operation
                        updateDisplay(true, true, readResult, HexFileFromDeviceName);
                        this.SpinnerReprogramHexRead.Visibility = Visibility.Hidden;
                    }
                }
            }
            _readInProg = false;
        }

        /// <summary>
        /// Loads a chosen hex file and shows its part number and version, with no device access.
        /// </summary>
        private async void btnReprogramHexFileFromDisk_Click(object sender, RoutedEventArgs e)
        {
            if (_readInProg)
            {
                return;
            }
            _readInProg = true;
            // Open dialog pre-filled with the last firmware source path.
            bool result = pickFileDialog(true, false);

            if (HexFileFromDiskName != "")
            {
                if (result)
                {
                    this.SpinnerReprogramHexWrite.Visibility = Visibility.Visible;
                    HexNumberAndVersionOnDisk = await Task.Run(() =>
                    {
                        return _GetHexNumberAndVersionFromFile(HexFileFromDiskName);
                    });
                    this.SpinnerReprogramHexWrite.Visibility = Visibility.Hidden;
                }

            }
            _readInProg = false;
        }

        /// <summary>
        /// Writes a chosen hex file to the device; it follows the same check-then-write order as
        /// the EEPROM write handler.
        /// </summary>
        private async void btnReprogramWriteFirmware_Click(object sender, RoutedEventArgs e)
        {
            if (_readInProg)
            {
                return;
            }
            _readInProg = true;


            // The source file is asked for again on every write.
            bool result = pickFileDialog(true, false);

            if (HexFileFromDiskName != "")
            {
                if (result)
                {
                    // get device signature
                    if (BootloaderPartNumber == 0)
                    {
                        this.SpinnerReprogramGetSig.Visibility = Visibility.Visible;
                        int readSig = await Task.Run(() =>
                        {
                            return _ReadSignature(Autoboot);
                        });

                        this.SpinnerReprogramGetSig.Visibility = Visibility.Hidden;
                        BootloaderPartNumber = readSig;
                    }

                    // No write is tried while the signature is still 0.
                    if (BootloaderPartNumber != 0)
                    {
                        this.SpinnerReprogramHexWrite.Visibility = Visibility.Visible;
                        try
                        { 
                            // display no third argument. we are getting ready to try an operation
                            updateDisplay(true, false, null, Uninitialized);

                            // Read before the check, and inside the try, so a failing read is
                            // reported by message box and no write follows.
                            HexNumberAndVersionOnDevice = await Task.Run(() =>
                            {
                                return _GetHexFileNumberAndVersion(Autoboot);
                            });

                            bool proceed = false;
                            // A null (indeterminate) checkbox counts as checked.
                            if (cbReprogramCheckVersion.IsChecked ?? true)
                            {
                                if (HexNumberAndVersionOnDevice != Uninitialized)
                                {
                                    HexNumberAndVersionOnDisk = await Task.Run(() =>
                                    {
                                        return _GetHexNumberAndVersionFromFile(HexFileFromDiskName);
                                    });

                                    int fileVal;
                                    int deviceVal;

                                    // Same six-character prefix rule: "654321-B" and "654321-C"
                                    // both give 654321 and match.
                                    if (
                                        HexNumberAndVersionOnDevice.Length >= 6
                                        && HexNumberAndVersionOnDisk.Length >= 6
                                        && int.TryParse(HexNumberAndVersionOnDevice.Substring(0, 6), out deviceVal)
                                        && int.TryParse(HexNumberAndVersionOnDisk.Substring(0, 6), out fileVal))
                                    {
                                        if (fileVal != deviceVal)
                                        {
                                            MessageBox.Show("Hex Part number from device doesn't match the Hex part number from the file. To proceed, unselect the \"Check part number when programming\" checkbox and try again.",
                                            "Part number mismatch", MessageBoxButton.OK);
                                            proceed = false;
                                        }
                                        else
                                        {
                                            proceed = true;
                                        }
                                    }
                                    else
                                    {
                                        // Index 1 means auto reset: an undeterminable part number
                                        // is refused there and only confirmed by the user under
                                        // other reboot types.
                                        if(cboxReprogramRebootTypeSelect.SelectedIndex == 1) // auto reset
                                        {
                                            MessageBox.Show("Hex Part number could not be determined. To proceed, unselect the \"Check part number when programming\" checkbox and try again.",
                                            "Part number mismatch", MessageBoxButton.OK);
                                            proceed = false;
                                        }
                                        else
                                        {
                                            if (MessageBox.Show("Hex Part number could not be determined.  Would you like to continue?",
                                                  "Part number mismatch", MessageBoxButton.YesNo) == MessageBoxResult.Yes)
                                            {
                                                proceed = true;
                                            }
                                        }
                                    }

                                }
                                else
                                {
                                    // Records a write failure for the file when the device
                                    // reported no firmware version, without attempting the write.
                                    updateDisplay(true, false, false, HexFileFromDiskName);
                                }
                            }
                            else
                            {
                                proceed = true;
                            }



                            if (proceed)
                            {
                                // WriteHex takes the path first and then Autoboot.
                                bool writeResult = await Task.Run(() =>
                                {
                                    return _WriteHex(HexFileFromDiskName, Autoboot);
                                });
                                // display third argument after success or failure of operation
                                updateDisplay(true, false, writeResult, HexFileFromDiskName);
                            }
                        }
                        catch(Exception excp)
                        {
                            MessageBox.Show(excp.Message);
                        }
                        this.SpinnerReprogramHexWrite.Visibility = Visibility.Hidden;
                    }
                }
            }
            _readInProg = false;
        }


        /// <summary>
        /// Shows a file dialog for hex or EEPROM data. When read is true the file is a save target
        /// for data coming from the device; otherwise it is the source to load or write. On confirm
        /// it stores the path in the matching property and returns the dialog result.
        /// </summary>
        private bool pickFileDialog(bool hex, bool read)
        {
            string fileName = "";
            string title = "";
            string filter = "";
            string extension = "";
            // hex picks the property whose current value pre-fills the dialog, plus the title,
            // default extension and filter.
            if (hex)
            {
                if (read) { fileName = HexFileFromDeviceName; }
                else { fileName = HexFileFromDiskName; }
                title = "Select a Hex file";
                extension = "hex";
                // The filter lists description and pattern pairs split by "|"; the first pair is
                // the default, and "All files" lets other extensions through.
                filter = "IntelHex files (*.hex)|*.hex|All files (*.*)|*.*";
            }
            else
            {
                if (read) { fileName = EEPROMFileFromDeviceName; }
                else { fileName = EEPROMFileFromDiskName; }
                title = "Select an EEPROM file";
                extension = "eep";
                filter = "IntelHex files (*.eep)|*.eep|All files (*.*)|*.*";
            }
            FileDialog openFileDlg;
            // Save dialog for paths written from device reads, open dialog for files to load.
            // AddExtension appends DefaultExt when the user types a name without one.
            if (read) { openFileDlg = new SaveFileDialog() { FileName = fileName, ValidateNames = true, AddExtension = true, Title = title, DefaultExt = extension, Filter = filter}; }     
            else { openFileDlg = new OpenFileDialog() { FileName = fileName, Multiselect = false, ValidateNames = true, AddExtension = true, Title = title, DefaultExt = extension, Filter = filter };  }
          

            // Blocks until the user closes the dialog; true means confirmed and false means
            // cancelled.
            bool? result = openFileDlg.ShowDialog();

            if (result.HasValue)
            {
                // Only a confirmed dialog changes any property, so cancelling keeps earlier paths
                // and displayed names.
                if (result == true)
                {
                    if (hex)
                    {
                        // Raises PropertyChanged, so the bound file-name box shows the new path at
                        // once.
                        if(read) { HexFileFromDeviceName = openFileDlg.FileName;}
                        else { HexFileFromDiskName = openFileDlg.FileName; }
                        HexFileName = openFileDlg.FileName;
                    }
                    else
                    {
                        if (read) { EEPROMFileFromDeviceName = openFileDlg.FileName; }
                        else { EEPROMFileFromDiskName = openFileDlg.FileName; }
                        EepromFileName = openFileDlg.FileName;
                    }
                }
            }
            // The callers use this value to decide whether to carry on.
            return result.Value;
        }


        ///<summary>
        /// this function updates the EEPROM and Firmware text fields below the buttons
        /// </summary>
        /// <param name="hex">true for the firmware (hex) fields; false for the EEPROM fields</param>
        /// <param name="read">true when data is read from the device; false when it is written to the device</param>
        /// <param name="filePath">file whose name is displayed</param>
        ///  <param name="success"> if null, used for the operation start and clears the field; if true/false to confirm success/error</param>
        private void updateDisplay(bool hex, bool read, bool? success, String filePath)
        {
            // Puts the outcome of one operation into the single status box chosen by hex and read.
            // With success null it clears that box to Uninitialized and returns; otherwise it
            // writes "Read" or "Write", then " success: " or " failure: ", then the bare file
            // name. For example hex=true, read=false, success=false and "fw\app.hex" give "Write
            // failure: app.hex".
            String addition = "";
            if (success == null)
            {
                // For bools, & gives the same result as &&. Exactly one of the two paired branches
                // here and below matches, so only one box changes.
                if (hex&read)
                {
                    tbReprogramFirmwareFromDevice.Text = Uninitialized;
                }
                else if (hex && !read)
                {
                    tbReprogramFirmwareFromFile.Text = Uninitialized;
                }

                if (!hex&read)
                {
                    tbReprogramEEPROMFromDevice.Text = Uninitialized;
                }
                else if (!hex && !read )
                {
                    tbReprogramEEPROMFromFile.Text = Uninitialized;
                }
                return;
            }
            else if (success == true)
            {
                addition = " success: ";
            }
            else
            {
                addition = " failure: ";
            }
            // Reached only with success true or false; each of the four hex and read combinations
            // sets one box.
            if (hex & read)
            {
                // Path.GetFileName drops the directory part, so only the name appears in the
                // status text.
                tbReprogramFirmwareFromDevice.Text = "Read" + addition + System.IO.Path.GetFileName(filePath);
            }
            else if (hex && !read)
            {
                tbReprogramFirmwareFromFile.Text = "Write" + addition + System.IO.Path.GetFileName(filePath);
            }

            if (!hex & read)
            {
                tbReprogramEEPROMFromDevice.Text = "Read" + addition + System.IO.Path.GetFileName(filePath);
            }
            else if (!hex && !read)
            {
                tbReprogramEEPROMFromFile.Text = "Write" + addition + System.IO.Path.GetFileName(filePath);
            }

        }




        /// <summary>
        /// Raises PropertyChanged for the named property; the names passed in must match the bound
        /// property names exactly, or bindings will not refresh.
        /// </summary>
        protected void OnPropertyChanged(string name)
        {
            // Copies the delegate first, so a handler removed between the null check and the call
            // cannot cause a null invocation.
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(name));
            }
        }
    }
}
