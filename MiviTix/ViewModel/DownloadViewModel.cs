/*
 * Moves labels from connected devices through a two-list workflow and writes each one to its own
 * .xls file. A background worker polls the device interface, rebuilds LabelsRead from labels not
 * yet received, and drops any LabelsReceived entries whose label is no longer found. The user
 * moves checked labels into LabelsReceived, stamping each with receipt date, time, location and
 * custom field values. A second worker fetches each received label from the device, attaches that
 * receipt data and passes it to an ExcelExporter writing into a per-minute folder. RelayCommands
 * expose these actions; their CanExecute checks read both lists, the IDataErrorInfo validation and
 * whether the download worker is busy.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Windows;
using System.Windows.Input;
using System.ComponentModel.Composition;
using System.Collections.ObjectModel;
using System.Linq;
using MSExcelExport;
using CalnoTor;
using MiviTix.ValueConverters;
using ZenleZa;
using MiviTix.Properties;

namespace MiviTix.ViewModel
{
    /// <summary>
    /// WeldaRioApplication ViewModel for the Download functionality.
    /// </summary>
    internal class DownloadViewModel : ViewModelBase, IDataErrorInfo
    {
        /// <summary>
        /// Runs DownloadLabels off the UI thread; its IsBusy flag is what IsLabelDownloadInProgress
        /// reports, so it gates the Receive, Unreceive, Download and Cancel commands.
        /// </summary>
        private BackgroundWorker _labelDownloadBackgroundWorker = new BackgroundWorker();
        /// <summary>
        /// Runs GetDeviceStatus off the UI thread; InitiateGetDeviceStatus does not start it again
        /// while a poll is running, so overlapping requests collapse into the poll already in
        /// progress.
        /// </summary>
        private BackgroundWorker _deviceStatusBackgroundWorker = new BackgroundWorker();
        /// <summary>
        /// Shared singleton obtained in InitializeDownloadViewModel; its connect, disconnect and
        /// status events are subscribed there, and it is disposed in CleanUp.
        /// </summary>
        private WeldaRioDeviceInterface _deviceInterface;

        private ICommand _receiveLabelsCommand;
        public ICommand ReceiveLabelsCommand { get { return _receiveLabelsCommand; } }

        private ICommand _downloadLabelsCommand;
        public ICommand DownloadLabelsCommand { get { return _downloadLabelsCommand; } }

        private ICommand _selectAllCommand;
        public ICommand SelectAllCommand { get { return _selectAllCommand; } }

        private ICommand _unReceiveLabelsCommand;
        public ICommand UnReceiveLabelsCommand { get { return _unReceiveLabelsCommand; } }

        private ICommand _cancelLabelDownloadCommand;
        public ICommand CancelLabelDownloadCommand { get { return _cancelLabelDownloadCommand; } }

        /// <summary>
        /// Label being fetched in DownloadSelectedLabels; both status handlers read its serial
        /// number (and block count) to build Status text, so it is set before each GetLabel call.
        /// </summary>
        private LabelInformation _currentLabelDownload;
        private string _status;
        /// <summary>
        /// Raises a change notification only when the text actually differs, so repeating the same
        /// message does not refresh bindings.
        /// </summary>
        public string Status
        {
            get { return _status; }
            set
            {
                if (_status != value)
                {
                    _status = value;
                    OnPropertyChanged("Status");
                }
            }
        }

        private int _currentLabel;
        /// <summary>
        /// One-based position of the label being fetched in the current download: reset to 0 at the
        /// start of DownloadSelectedLabels and incremented before each GetLabel, so it reads 3
        /// while the third received label is processed.
        /// </summary>
        public int CurrentLabel
        {
            get { return _currentLabel; }
            private set
            {
                if (_currentLabel != value)
                {
                    _currentLabel = value;
                    OnPropertyChanged("CurrentLabel");
                }
            }
        }

        private Visibility _progressBarVisiblity;
        /// <summary>
        /// Shown from when InitiateLabelDownload starts choosing a save folder until
        /// UpdateStatusAfterLabelDownload finishes, or hidden at once if no folder is chosen.
        /// </summary>
        public Visibility ProgressBarVisibility
        {
            get { return _progressBarVisiblity; }
            private set
            {
                if (_progressBarVisiblity != value)
                {
                    _progressBarVisiblity = value;
                    OnPropertyChanged("ProgressBarVisibility");
                }
            }
        }

        /// <summary>
        /// Its value is copied into IsSelected of every newly read label in UpdateDeviceStatus, so
        /// new labels start checked or unchecked to match the Select All box.
        /// </summary>
        public bool SelectAllIsChecked { get; set; } // Don't send OnPropertyChanged event for SelectAllIsChecked; this is a UI property that WPF directly sets in the XAML code.
        /// <summary>
        /// Labels found on connected devices that have not been received; cleared and refilled on
        /// every status poll.
        /// </summary>
        public ObservableCollection<LabelInformationViewModel> LabelsRead { get; private set; }
        /// <summary>
        /// Labels stamped with receipt data and waiting for download; a poll keeps only those whose
        /// serial number and device type are still reported by a device, and a successful download
        /// clears the list.
        /// </summary>
        public ObservableCollection<LabelInformationViewModel> LabelsReceived { get; private set; }
        /// <summary>
        /// Nullable so a cleared date field can be detected; the indexer reports a null value as
        /// missing, and ReceiveLabels uses only its year, month and day.
        /// </summary>
        public DateTime? ReceiptDate { get; set; }
        /// <summary>
        /// Only hour, minute and second are used, combined with the day from ReceiptDate in
        /// ReceiveLabels.
        /// </summary>
        public DateTime ReceiptTime { get; set; }

        /// <summary>
        /// Backed directly by user settings rather than a field, so the last location entered
        /// carries over to later runs; the setter raises no change notification.
        /// </summary>
        public string ReceiptLocation
        {
            get { return Settings.Default.DownloadReceiptLocationString; }
            set
            {                
                Settings.Default.DownloadReceiptLocationString = value;
            }
        }
        /// <summary>
        /// Set to Collapsed in the constructor; the private setter is not called anywhere else in
        /// this class.
        /// </summary>
        public Visibility PEFieldVisibility { get; private set; }

        /// <summary>
        /// Created lazily on the first download and reused by later downloads, so the startup cost
        /// is paid once; disposed in CleanUp.
        /// </summary>
        private MSExcelExport.ExcelExporter _excelExporter;

        /// <summary>
        /// Static, so every instance shares one list of device description strings; each
        /// InitializeDownloadViewModel call replaces it with a new empty collection and each status
        /// poll clears and refills it.
        /// </summary>
        public static ObservableCollection<string> ConnectedDevices { get; private set; }

        /// <summary>
        /// Filled by MEF composition through the Import attribute; UpdateStatusAfterLabelDownload
        /// calls it when a finished download has per-label errors.
        /// </summary>
        [Import]
        IDialogService _downloadErrorDialog;

        #region Public Methods

        /// <summary>
        /// PEFieldVisibility is set first, and initialization ends by starting the first device
        /// status poll.
        /// </summary>
        public DownloadViewModel()
        {
            PEFieldVisibility = Visibility.Collapsed;
            InitializeDownloadViewModel();
        }

        /// <summary>
        /// Commands, collections and worker handlers are all set up before InitiateGetDeviceStatus
        /// starts the first poll, because that poll's completion handler clears LabelsRead and
        /// ConnectedDevices and reads LabelsReceived.
        /// </summary>
        public void InitializeDownloadViewModel()
        {            
            _deviceInterface = WeldaRioDeviceInterface.Instance;
            DisplayName = Resources.DownloadViewModelDisplayName;
            // Both start at the current moment; the assignment to ReceiptDate converts the value
            // to DateTime?.
            ReceiptDate = ReceiptTime = DateTime.Now;
           
            // Each command pairs an action with a CanExecute check; RelayCommand forwards
            // CanExecuteChanged to CommandManager.RequerySuggested, so the checks rerun whenever
            // WPF requeries, including the explicit InvalidateRequerySuggested calls after each
            // worker completes.
            _receiveLabelsCommand = new RelayCommand(param => ReceiveLabels(param), OnCanReceive);
            _downloadLabelsCommand = new RelayCommand(param => InitiateLabelDownload(param), param => LabelDownloadEnabled(param));
            _selectAllCommand = new RelayCommand(param => SelectAll(param), OnCanSelectAllLabels);
            _unReceiveLabelsCommand = new RelayCommand(param => UnReceiveLabels(param), OnCanUnreceive);
            _cancelLabelDownloadCommand = new RelayCommand(param => CancelLabelDownload(param), param => IsLabelDownloadInProgress(param));
            LabelsRead = new ObservableCollection<LabelInformationViewModel>();
            LabelsReceived = new ObservableCollection<LabelInformationViewModel>();
            ConnectedDevices = new ObservableCollection<string>();

            // Any connect or disconnect restarts the status poll; UpdateStatus reports progress
            // while GetLabel reads a label.
            _deviceInterface.DeviceConnected += OnDeviceConnected;
            _deviceInterface.DeviceDisconnected += OnDeviceDisconnected;
            _deviceInterface.UpdateStatus += OnUpdateLabelStatus;

            // Cancellation is enabled so CancelLabelDownload can request a stop that
            // DownloadSelectedLabels checks before each label.
            _labelDownloadBackgroundWorker.DoWork += DownloadLabels;
            _labelDownloadBackgroundWorker.RunWorkerCompleted += UpdateStatusAfterLabelDownload;
            _labelDownloadBackgroundWorker.WorkerSupportsCancellation = true;

            // This worker has no cancellation support; its results are applied on the UI thread in
            // UpdateDeviceStatus.
            _deviceStatusBackgroundWorker.DoWork += GetDeviceStatus;
            _deviceStatusBackgroundWorker.RunWorkerCompleted += UpdateDeviceStatus;
                        
            ProgressBarVisibility = Visibility.Collapsed;
            // Newly read labels start selected.
            SelectAllIsChecked = true;
            InitiateGetDeviceStatus();
        }

        /// <summary>
        /// For IDataErrorInfo.
        /// </summary>
        public string Error
        {
            get
            {
                // Empty when both ReceiptLocation and ReceiptDate pass the indexer's checks;
                // otherwise one generic message covers the whole form.
                return (ReceiptInfoIsValid()) ? "" : "This form is missing required information.";
            }
        }

        /// <summary>
        /// For IDataErrorInfo.
        /// </summary>
        public string this[string propertyName]
        {
            get 
            { 
                // Only ReceiptLocation and ReceiptDate are validated; any other property name,
                // including unknown ones, yields an empty string, which WPF treats as no error.
                switch (propertyName)
                {
                    case "ReceiptLocation":
                        // Reads through the property into user settings, so an empty saved
                        // location makes the field invalid as soon as the view opens.
                        if (string.IsNullOrEmpty(this.ReceiptLocation))
                        {
                            return "Location is required.";
                        }
                        break;
                    case "ReceiptDate":
                        if (!this.ReceiptDate.HasValue)
                        {
                            return "Receipt Date is required.";
                        }
                        break;
                    default:
                        break;
                }
                return "";
            }
        }

        #endregion // Public Methods

        #region Private Methods

        #region CanExecute Methods
        /// <summary>
        /// Returns whether the labels are ready to be received, or whether more information needs to be entered before the download.
        /// </summary>
        /// <param name="arg"></param>
        /// <returns></returns>
        private bool OnCanReceive(object arg)
        {
            // Becomes true at the first checked read label; the loop stops there rather than
            // scanning the rest.
            bool downloadReadyToReceiveLabels = false;
            foreach (LabelInformationViewModel labelInfo in LabelsRead)
            {
                if (labelInfo.IsSelected)
                {
                    downloadReadyToReceiveLabels = true;
                    break;
                }
            }
            // Receive needs valid receipt data, no running download and at least one checked
            // label; the receipt data is needed because ReceiveLabels reads ReceiptDate.Value.
            return (this.ReceiptInfoIsValid() && !this.IsLabelDownloadInProgress(arg) && downloadReadyToReceiveLabels);
        }

        /// <summary>
        /// Returns whether the Unreceive button should be enabled.
        /// </summary>
        /// <param name="arg"></param>
        /// <returns></returns>
        private bool OnCanUnreceive(object arg)
        {
            // Unreceive needs at least one received label, and stays disabled during a download
            // because the worker iterates LabelsReceived.
            return (this.LabelsReceived.Count > 0 && !this.IsLabelDownloadInProgress(arg));
        }

        /// <summary>
        /// Returns whether the Select All button can be clicked.
        /// </summary>
        /// <param name="arg"></param>
        /// <returns></returns>
        private bool OnCanSelectAllLabels(object arg)
        {
            // Select All is enabled whenever any read label exists, even while a download runs.
            return LabelsRead.Count > 0;
        }

        /// <summary>
        /// Returns whether a label download process is in progress.
        /// </summary>
        /// <param name="param"></param>
        /// <returns></returns>
        public bool IsLabelDownloadInProgress(object param)
        {            
            // IsBusy is true from RunWorkerAsync until the worker finishes; the commands use it as
            // their CanExecute.
            return _labelDownloadBackgroundWorker.IsBusy;
        }

        /// <summary>
        /// Returns whether the Download button should be enabled.
        /// </summary>
        /// <param name="param"></param>
        /// <returns></returns>
        private bool LabelDownloadEnabled(object param)
        {
            // Downloading needs received labels and no running download; calling RunWorkerAsync
            // again while the worker is busy throws.
            return (this.LabelsReceived.Count > 0 && !this.IsLabelDownloadInProgress(param));
        }
        #endregion // CanExecute Methods

        /// <summary>
        /// Check the selected property of each row in the read label data grid.
        /// </summary>
        /// <param name="selectAllCheckedParam"></param>
        private void SelectAll(object selectAllCheckedParam)
        {
            // The command parameter is expected to be the Select All checkbox state as a bool; a
            // null or non-bool parameter makes the cast throw.
            foreach (LabelInformationViewModel labelInfo in LabelsRead)
            {
                labelInfo.IsSelected = (bool)selectAllCheckedParam;
            }
        }

        /// <summary>
        /// Kicks off the background worker to get the device status.
        /// </summary>
        public void InitiateGetDeviceStatus()
        {
            // Status is set before the busy check, so a request made during a poll still shows
            // this message and relies on the running poll to refresh the lists.
            this.Status = "Getting device status.";
            if (!_deviceStatusBackgroundWorker.IsBusy)
            {
                _deviceStatusBackgroundWorker.RunWorkerAsync();
            }
        }

        /// <summary>
        /// Carries the device interface's return code and the filled device list from the worker
        /// thread to UpdateDeviceStatus through DoWorkEventArgs.Result.
        /// </summary>
        private struct GetDeviceStatusResult
        {
            public uint ReturnCode { get; set; }
            public List<ConnectedDeviceInfo> ConnectedDeviceInfo { get; set; }
        }

        /// <summary>
        /// Queries the status of the WeldaRio device(s), asynchronously.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="eventArgs"></param>
        private void GetDeviceStatus(object sender, DoWorkEventArgs eventArgs)
        {
            // Call into the base class in a separate thread, since it may take a few seconds to execute, and the UI shouldn't be locked up while we wait for the results.
            List<ConnectedDeviceInfo> connectedDeviceInfo = new List<ConnectedDeviceInfo>();
            // The list is passed in empty and filled by GetDeviceStatus, while the return code is
            // kept separately so TooManyReadersDetected can be told apart from a normal result.
            GetDeviceStatusResult result = new GetDeviceStatusResult();
            result.ReturnCode = _deviceInterface.GetDeviceStatus(connectedDeviceInfo);
            result.ConnectedDeviceInfo = connectedDeviceInfo;
            // Setting Result hands the struct to RunWorkerCompleted; an exception thrown in this
            // handler reaches UpdateDeviceStatus as eventArgs.Error instead.
            eventArgs.Result = result;
        }

        /// <summary>
        /// After the worker thread has completed, update the status of any detected device(s) in the read label list.
        /// Also update the UI for any error conditions (more than one device connected) or non-error condition (no device connected).
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="eventArgs"></param>
        private void UpdateDeviceStatus(object sender, RunWorkerCompletedEventArgs eventArgs)
        {
            // Both lists are rebuilt on every poll; the error and too-many-readers paths leave
            // them empty.
            LabelsRead.Clear();
            ConnectedDevices.Clear();

            // Error must be checked before Result, because reading Result after the worker threw
            // would rethrow the exception.
            if (eventArgs.Error != null)
            {
                MessageBox.Show(eventArgs.Error.GetType() == typeof(OutOfMemoryException) ? Resources.OutOfMemoryError : Resources.UnusualError);
                Utility.TraceException("UpdateDeviceStatus: An exception was thrown while getting device status.", eventArgs.Error);
                Status = "An error occurred.";
            }
            else
            {
                // With too many readers, LabelsRead stays empty while LabelsReceived is left
                // unchanged.
                if (((GetDeviceStatusResult)eventArgs.Result).ReturnCode == (uint)ControlCodes.TooManyReadersDetected)
                {
                    MessageBox.Show(Resources.TooManyReadersDetectedError);
                    Status = Resources.TooManyReadersDetectedError;
                }
                else
                {
                    List<ConnectedDeviceInfo> deviceInformation = ((GetDeviceStatusResult)eventArgs.Result).ConnectedDeviceInfo;
                    // A null device list skips every update and leaves Status as
                    // InitiateGetDeviceStatus set it.
                    if (deviceInformation != null)
                    {
                        int totalLabelsRead = 0;
                        // Working copy of the received labels; each one still found on a device is
                        // removed from it, so what remains afterward are received labels no longer
                        // reported by any device.
                        ObservableCollection<LabelInformationViewModel> tempLabelsReceived = new ObservableCollection<LabelInformationViewModel>(LabelsReceived);

                        foreach (var devInfo in deviceInformation)
                        {
                            // Counts every label on every device, including labels already
                            // received, so the reported count can exceed LabelsRead.Count.
                            totalLabelsRead += devInfo.LabelInformation.Length;
                            // Any device type other than Reader gets the second description.
                            string deviceInformationString = (devInfo.DeviceType == DeviceType.Reader) ? "WeldaRio Reader" : "WeldaRio XpressPDF Label";
                            deviceInformationString = string.Format(Resources.ConnectedDeviceInfoFormat, deviceInformationString, devInfo.DeviceVersion.MajorVersion, 
                                devInfo.DeviceVersion.MinorVersion, devInfo.DeviceVersion.BuildNumber);

                            // A nonzero beta build is appended to the description, e.g. beta build
                            // 3 adds " - Beta (3)".
                            if (devInfo.DeviceVersion.BetaBuild > 0)
                            {
                                deviceInformationString = string.Format("{0} - Beta ({1})", deviceInformationString, devInfo.DeviceVersion.BetaBuild);
                            }
                            ConnectedDevices.Add(deviceInformationString);

                            foreach (var labelInfo in devInfo.LabelInformation)
                            {
                                // A view model is built for every label, but it is added only when
                                // the label is not already received.
                                LabelInformationViewModel labelInfoVM = new LabelInformationViewModel(labelInfo, devInfo.DeviceType, deviceInformationString);

                                // Find if the label being processed previously had its data retrieved.  If so, remove it from the list of labels which have not had their data retrieved.
                                if (tempLabelsReceived.Where<LabelInformationViewModel>(label => (label.SerialNumber == labelInfo.SerialNumber) && (label.DeviceType == devInfo.DeviceType)).Count() > 0)
                                {
                                    // Matching uses serial number and device type together; one
                                    // copy entry is removed per matching device label, so two
                                    // received entries with the same key need two matching device
                                    // labels to both survive.
                                    tempLabelsReceived.Remove(tempLabelsReceived.Where<LabelInformationViewModel>(label => (label.SerialNumber == labelInfo.SerialNumber) && (label.DeviceType == devInfo.DeviceType)).First());
                                }
                                else // Assume that it needs to be downloaded, in which case it must be added to the list of unretrieved labels.
                                {
                                    // New labels take the current Select All state.
                                    labelInfoVM.IsSelected = SelectAllIsChecked;
                                    LabelsRead.Add(labelInfoVM);
                                }
                            }
                        }

                        // For any label in the retrieved labels list that is not found as being connected (as a consequence of having removed any found labels above),
                        // remove it from the retrieved labels list.
                        foreach (var labelVM in tempLabelsReceived)
                        {
                            // Removes the first LabelsReceived entry with the same key; First
                            // finds one because every entry in the copy came from LabelsReceived,
                            // and each pass removes only one of any duplicates.
                            IEnumerable<LabelInformationViewModel> foundLabels = LabelsReceived.Where<LabelInformationViewModel>(label => (label.SerialNumber == labelVM.SerialNumber) && (label.DeviceType == labelVM.DeviceType));
                            LabelsReceived.Remove(foundLabels.First());
                        }

                        // For example, two devices holding 1 and 2 labels give the plural device
                        // message followed by "  3 labels found."
                        if (deviceInformation.Count == 0)
                        {
                            Status = Resources.NoWeldaRioDevicesDetectedError;
                        }
                        else
                        {
                            if (deviceInformation.Count == 1)
                            {
                                Status = "1 WeldaRio device connected.";
                            }
                            else
                            {
                                Status = string.Format("{0} WeldaRio devices connected.", deviceInformation.Count);
                            }

                            if (totalLabelsRead == 0)
                            {
                                Status += "  No labels found.";
                            }
                            else if (totalLabelsRead == 1)
                            {
                                Status += "  1 label found.";
                            }
                            else
                            {
                                Status += string.Format("  {0} labels found.", totalLabelsRead);
                            }
                        }
                    }
                }
            }
            // Makes WPF rerun every command's CanExecute now, so buttons reflect the rebuilt lists
            // without waiting for user input.
            CommandManager.InvalidateRequerySuggested();
        }

        /// <summary>
        /// Handle any new devices being connected.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="deviceConnectedEventArgs"></param>
        private void OnDeviceConnected(object sender, DeviceConnectionEventArgs deviceConnectedEventArgs)
        {
            // The event data is not used; a full poll rebuilds both lists instead.
            this.InitiateGetDeviceStatus();
        }

        /// <summary>
        /// After labels have been set as received (ready for download to Excel), add them to the list of labels to receive.
        /// </summary>
        /// <param name="param"></param>
        private void ReceiveLabels(object param)
        {
            // Walks backward so removing the current label does not shift indexes still to be
            // visited; checked labels therefore enter LabelsReceived in reverse of their read
            // order.
            for (int index = LabelsRead.Count - 1; index >= 0; --index)
            {
                LabelInformationViewModel labelInfo = LabelsRead[index];
                if (labelInfo.IsSelected)
                {
                    LabelsRead.Remove(labelInfo);
                    // Joins the date part of ReceiptDate with the time of ReceiptTime, e.g. the
                    // 5th of a month plus 14:30:15 gives the 5th at 14:30:15; OnCanReceive
                    // requires a date, so Value is not null here.
                    labelInfo.ReceiptDateTime = new DateTime(ReceiptDate.Value.Year, ReceiptDate.Value.Month, ReceiptDate.Value.Day, ReceiptTime.Hour, ReceiptTime.Minute, ReceiptTime.Second);
                    labelInfo.ReceiptLocation = ReceiptLocation;
                    // Custom field values are copied from settings at receipt time, so later
                    // settings changes do not alter labels already received.
                    labelInfo.CustomField1 = Settings.Default.CustomField1Value;
                    labelInfo.CustomField2 = Settings.Default.CustomField2Value;
                    labelInfo.CustomField3 = Settings.Default.CustomField3Value;
                    labelInfo.CustomField4 = Settings.Default.CustomField4Value;
                    LabelsReceived.Add(labelInfo);
                }
            }
        }

        /// <summary>
        /// Unreceived labels (remove them from the the ready-for-download-to-Excel list of labels).
        /// </summary>
        /// <param name="param"></param>
        private void UnReceiveLabels(object param)
        {
            // Moves every received label back, walking backward so RemoveAt indexes stay valid;
            // the labels keep their receipt stamps and enter LabelsRead in reverse order.
            for (int index = LabelsReceived.Count - 1; index >= 0; --index)
            {
                LabelsRead.Add(LabelsReceived[index]);
                LabelsReceived.RemoveAt(index);
            }
        }

        /// <summary>
        /// Initiates the download of the labels to Excel.
        /// </summary>
        /// <param name="param"></param>
        private void InitiateLabelDownload(object param)
        {
            // Defaults to OK so the download proceeds without asking; the warning is shown only
            // when unreceived labels remain and the reader is set to be cleared after download.
            MessageBoxResult resultFromUnreadLabelsMessageBox = MessageBoxResult.OK;
            if (LabelsRead.Count > 0 && Settings.Default.IsClearReaderWhenFinishedChecked)
            {
                resultFromUnreadLabelsMessageBox = MessageBox.Show(Resources.SomeLabelsHaveNotBeenReceivedWarning, Resources.ConfirmDownloadTitle, MessageBoxButton.OKCancel, MessageBoxImage.Warning);
            }

            if (resultFromUnreadLabelsMessageBox == MessageBoxResult.OK)
            {
                // The progress bar is shown before the folder is chosen and hidden again if no
                // folder is obtained.
                ProgressBarVisibility = Visibility.Visible;

                string savePath;
                if (GetSavePath(out savePath))
                {
                    // The folder path reaches DownloadLabels as the worker argument.
                    _labelDownloadBackgroundWorker.RunWorkerAsync(savePath);
                }
                else
                {
                    ProgressBarVisibility = Visibility.Collapsed;
                }
            }
        }

        /// <summary>
        /// Cancels the label download process.
        /// </summary>
        /// <param name="param"></param>
        private void CancelLabelDownload(object param)
        {
            // Cancellation is cooperative: CancelAsync only sets CancellationPending, which
            // DownloadSelectedLabels checks before each label, so the label being fetched finishes
            // first.
            if (_labelDownloadBackgroundWorker.WorkerSupportsCancellation)
            {
                _labelDownloadBackgroundWorker.CancelAsync();
            }
        }

        /// <summary>
        /// Downloads labels to Excel files, asynchronously.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="eventArgs"></param>
        private void DownloadLabels(object sender, DoWorkEventArgs eventArgs)
        {
            // The exporter is created on the worker thread on first use; if its constructor
            // throws, a message is shown, the failure is traced and no labels are processed.
            if (_excelExporter == null)
            {
                Status = "Starting Excel.  Please wait a few moments.";
                try
                {
                    _excelExporter = new ExcelExporter();
                }
                catch (Exception e)
                {
                    MessageBox.Show("Could not start Excel.  Please make sure Microsoft Excel is installed and try again.");
                    Utility.TraceException("DownloadLabels: ExcelExporter constructor threw exception.", e);
                    return;
                }
                // Subscribed only when the exporter is created, so later downloads reusing it do
                // not add duplicate handlers.
                _excelExporter.UpdateStatus += this.OnUpdateExcelStatus;
            }
            // Custom field names are reapplied on every download so settings changes since the
            // last download take effect.
            _excelExporter.SetExportParameters(Settings.Default.CustomField1Name, Settings.Default.CustomField2Name, Settings.Default.CustomField3Name, Settings.Default.CustomField4Name);

            this.DownloadSelectedLabels(sender as BackgroundWorker, eventArgs);
        }

        /// <summary>
        /// Get the folder to which to save the files to save.  If the folder cannot be created, the user may choose another location.
        /// </summary>
        /// <param name="savePath"></param>
        /// <returns></returns>
        private static bool GetSavePath(out string savePath)
        {
            // The folder name pads the year to four digits and month, day, hour and minute to two,
            // so 9:02 on the 5th of March gives a name ending "-03-05_0902"; a download in the
            // same minute reuses an existing folder.
            bool retry;
            do
            {
                DateTime currentDateTime = DateTime.Now;
                savePath = Path.Combine(Settings.Default.SaveFolder, string.Format("{0:0000}-{1:00}-{2:00}_{3:00}{4:00}",
                    currentDateTime.Year, currentDateTime.Month, currentDateTime.Day, currentDateTime.Hour, currentDateTime.Minute));

                DirectoryInfo saveFolderInfo = new DirectoryInfo(savePath);
                try
                {
                    if (!saveFolderInfo.Exists)
                    {
                        saveFolderInfo.Create();
                    }
                    return true;
                }
                catch (Exception exception)
                {
                    // When the folder cannot be created, the message is shown with
                    // BrowseForSaveFolder; while it returns true the loop rebuilds the path from
                    // Settings.Default.SaveFolder and tries again, and false ends the loop with no
                    // folder.
                    retry = SettingsViewModel.BrowseForSaveFolder(exception.Message + ", choose another location.");
                }
            } while (retry);
            return false;
        }

        /// <summary>
        /// Performs the actual label download to Excel.
        /// </summary>
        /// <param name="worker"></param>
        /// <param name="eventArgs"></param>
        private void DownloadSelectedLabels(BackgroundWorker worker, DoWorkEventArgs eventArgs)
        {
            // Reassigned by each GetLabel call through its out parameter.
            Label label = new Label();
            CurrentLabel = 0;

            List<DownloadErrorViewModel> labelErrors = new List<DownloadErrorViewModel>();
            List<string> labelsSaved = new List<string>();
            string savePath = (string)eventArgs.Argument;
            // Holds the last label's return code after the loop; only TooManyReadersDetected and
            // NoReadersDetected survive into the result, and any other code is replaced afterward.
            uint retCode = (uint)ControlCodes.OK;
            // LabelsReceived is read on the worker thread, so it must not change while the worker
            // runs; the Receive and Unreceive commands are disabled while it is busy.
            foreach (LabelInformationViewModel labelInfoVM in LabelsReceived)
            {
                if (worker.CancellationPending == true)
                {
                    break;
                }

                CurrentLabel += 1;
                // Set before GetLabel so device progress events raised during the call report this
                // label.
                _currentLabelDownload = labelInfoVM.LabelInformation;
                retCode = _deviceInterface.GetLabel(labelInfoVM.LabelInformation, out label);
                switch (retCode)
                {
                    case (uint)ControlCodes.OK:
                        break;
                    case (uint)ControlCodes.TooManyReadersDetected:
                        // Either reader-count failure abandons the whole download and jumps past
                        // the loop, keeping retCode for the result.
                        goto EndLoop;
                    case (uint)ControlCodes.NoReadersDetected:
                        goto EndLoop;
                    // Any other code is tested as a set of bits: informational and warning bits
                    // are logged per label, and the label is still exported below unless fatal
                    // bits are set.
                    default:
                        // Log non-fatal errors.
                        if ((retCode & (uint)ControlCodes.GetLabelInformationalErrors) != 0)
                        {
                            // Informational errors are recorded as the whole informational mask,
                            // while warnings below keep only the warning bits actually set.
                            RecordError(labelErrors, labelInfoVM.LabelInformation.SerialNumber, (uint)ControlCodes.GetLabelInformationalErrors);
                        }

                        // Log warnings.
                        if ((retCode & (uint)ControlCodes.GetLabelWarnings) != 0)
                        {
                            RecordError(labelErrors, labelInfoVM.LabelInformation.SerialNumber, retCode & (uint)ControlCodes.GetLabelWarnings);
                        }

                        // If a device turn off failed or a label extraction code failed, don't show an Alert Type since it can't be fully trusted.
                        uint ProblemWithLabelExtraction = (uint)ControlCodes.DeviceTurnOffFailed | (uint)ControlCodes.CalculationsFailed;
                        if ((retCode & ProblemWithLabelExtraction) != 0)
                        {
                            // Null in both the top and bottom alert marks the alert type as
                            // unknown for the export.
                            label.Header.TopAlert.IsOverAlertType = label.Header.BottomAlert.IsOverAlertType = null;
                        }
                        break;
                }

                // Fatal bits skip only this label; the loop moves on to the next one.
                if ((retCode & (uint)ControlCodes.FatalErrors) == 0)
                {
                    label.ReceivingInfo.SetReceivingDateTime(TimeZoneInfo.ConvertTimeToUtc(labelInfoVM.ReceiptDateTime, SettingsViewModel.SelectedTimeZone));  // Convert inputted time to UTC based on selected time zone.
                    label.ReceivingInfo.ReceivedLocation = labelInfoVM.ReceiptLocation;
                    label.ReceivingInfo.CustomField1 = labelInfoVM.CustomField1;
                    label.ReceivingInfo.CustomField2 = labelInfoVM.CustomField2;
                    label.ReceivingInfo.CustomField3 = labelInfoVM.CustomField3;
                    label.ReceivingInfo.CustomField4 = labelInfoVM.CustomField4;

                    // Empty data or a receiving time before activation is recorded as an error,
                    // but the label is still exported.
                    if (label.DataPoints.Count == 0)
                    {
                        RecordError(labelErrors, labelInfoVM.LabelInformation.SerialNumber, (uint)ControlCodes.NoDataPointsError);
                    }
                    else if (label.ReceivingInfo.ReceivedDateTime < label.Header.ActivationDate)
                    {
                        RecordError(labelErrors, labelInfoVM.LabelInformation.SerialNumber, (uint)ControlCodes.ReceivingDateBeforeActivationError);
                    }

                    // Statistics are generated after the receiving data is attached and before
                    // export.
                    label.Statistics.GenerateStatisticsAndExcursions(label);
                
                    // Any code other than OK, including warning-only codes, adds the corrupt
                    // marker to the file name.
                    string fileName = GetExcelFileName(savePath, label.SerialNumber, (retCode != (uint)ControlCodes.OK));
                    // The exporter receives true for the temperature flag when the Fahrenheit
                    // display setting is off.
                    _excelExporter.ExportLabel(
                        label, 
                        SettingsViewModel.SelectedTimeZone, 
                        fileName,
                        !Settings.Default.IsApplicationDisplayFahrenheitEnabled,
                        Settings.Default.IsZoomToolEnabled,
                        Settings.Default.IsPQIEnabled,
                        labelInfoVM.DeviceNameAndVersion);
                    // Saved paths are kept so a cancellation can delete them.
                    labelsSaved.Add(fileName);
                }
                else
                {
                    // The label data is useless - it cannot be parsed (or the label was not activated).
                    Utility.TraceWarning(string.Format("DownloadSelectedLabels: Raw data for label that could not be correctly parsed:{0}{1}", Environment.NewLine, BitConverter.ToString(label.RawData)));
                }
            }

            // Reached when the loop ends, when it breaks on cancellation, or through either goto.
            EndLoop:

            if (worker.CancellationPending == true)
            {
                // Setting Cancel makes the completed handler see Cancelled, and files written so
                // far are deleted; no Result is set on this path.
                eventArgs.Cancel = true;
                DeleteGeneratedFiles(labelsSaved, savePath);
                return;
            }

            // After a loop without a reader-count failure, retCode is reset to OK, so per-label
            // errors never reach the result; only ClearReader's code can replace OK, when that
            // setting is on.
            if (retCode != (uint)ControlCodes.TooManyReadersDetected && retCode != (uint)ControlCodes.NoReadersDetected)
            {
                retCode = (uint)ControlCodes.OK;
                if (Settings.Default.IsClearReaderWhenFinishedChecked)
                {
                    retCode = _deviceInterface.ClearReader();
                }
            }

            // The error list and folder go to UpdateStatusAfterLabelDownload for the error dialog
            // and the Explorer window.
            eventArgs.Result = new DownloadLabelsResult() { ReturnCode = retCode, LabelErrors = labelErrors, SaveFolder = savePath };
        }

        private struct DownloadLabelsResult
        {
            public uint ReturnCode { get; set; }
            public List<DownloadErrorViewModel> LabelErrors { get; set; }
            public string SaveFolder { get; set; }
        }

        /// <summary>
        /// Logs whether the code has fatal bits, its hexadecimal value (code 16 is written as "10")
        /// and its converted message, then adds an entry for the error dialog.
        /// </summary>
        private void RecordError(List<DownloadErrorViewModel> labelErrors, string serialNumber, uint retCode)
        {
            ErrorCodeValueConverter ecvc = new ErrorCodeValueConverter();
            Utility.TraceWarning(string.Format("A {0} error occurred while reading Label {1}.  Error code: {2}  Error message: {3}",
                ((retCode & (uint)ControlCodes.FatalErrors) == 0) ? "non-fatal" : "fatal", serialNumber, retCode.ToString("X"), ecvc.Convert(retCode, null, null, null)));
            labelErrors.Add(new DownloadErrorViewModel() { SerialNumber = serialNumber, ErrorCode = retCode});
        }

        /// <summary>
        /// Delete any Excel files that were generated as a part of this process.
        /// </summary>
        /// <param name="labelsSaved"></param>
        /// <param name="savePath"></param>
        private static void DeleteGeneratedFiles(List<string> labelsSaved, string savePath)
        {
            // Each delete failure is ignored so the remaining files are still tried; the folder
            // itself is removed only if no files are left, so a folder reused within the same
            // minute keeps earlier files.
            foreach (string fileName in labelsSaved)
            {
                try
                {
                    File.Delete(fileName);
                }
                catch (Exception)
                {
                }
            }

            try
            {
                if (!Directory.EnumerateFiles(savePath).Any())
                {
                    Directory.Delete(savePath);
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Builds "&lt;serial&gt;.xls" or "&lt;serial&gt;-Corrupt.xls" in savePath, then appends "
        /// -1", " -2" and so on until the name is free; e.g. if "A.xls" and "A -1.xls" exist, the
        /// result is "A -2.xls".
        /// </summary>
        private string GetExcelFileName(string savePath, string labelSerialNumber, bool labelCorruptionDetected)
        {
            string retVal, fileName = labelSerialNumber;
            if (labelCorruptionDetected)
            {
                fileName += "-Corrupt";
            }
            retVal = Path.ChangeExtension(fileName, "xls");
            retVal = Path.Combine(savePath, retVal);

            int extraFileNameNum = 1;
            while (File.Exists(retVal))
            {
                retVal = Path.Combine(savePath, Path.ChangeExtension(fileName + " -" + extraFileNameNum, "xls"));
                extraFileNameNum += 1;
            }

            return retVal;
        }  

        /// <summary>
        /// Updates the status after a label download to Excel.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="eventArgs"></param>
        private void UpdateStatusAfterLabelDownload(object sender, RunWorkerCompletedEventArgs eventArgs)
        {
            // Error is checked first, because reading Result after the worker threw would rethrow
            // the exception.
            if (eventArgs.Error != null)
            {
                MessageBox.Show(eventArgs.Error.GetType() == typeof(OutOfMemoryException) ? Resources.OutOfMemoryError : Resources.UnusualError);
                Utility.TraceException("UpdateStatusAfterLabelDownload: An exception was thrown while downloading labels.", eventArgs.Error);
                Status = "An error occurred.";
            }
            else if (eventArgs.Cancelled)
            {
                // After a cancel, a new poll starts and LabelsReceived is left as it was for that
                // poll to reconcile.
                MessageBox.Show("The download process was cancelled.");
                InitiateGetDeviceStatus();
            }
            else
            {
                DownloadLabelsResult result = (DownloadLabelsResult)eventArgs.Result;
                if (result.ReturnCode == (uint)ControlCodes.TooManyReadersDetected)
                {
                    MessageBox.Show(Resources.TooManyReadersDetectedError);
                    Status = Resources.TooManyReadersDetectedError;
                }
                else if (result.ReturnCode == (uint)ControlCodes.NoReadersDetected)
                {
                    MessageBox.Show(Resources.NoWeldaRioDevicesDetectedError);
                    Status = Resources.NoWeldaRioDevicesDetectedError;
                }
                else
                {
                    // The error dialog, when needed, is shown before the folder opens in Explorer;
                    // clearing LabelsReceived right after starting the poll works because the
                    // poll's completion handler runs later on this UI thread and so sees the
                    // cleared list.
                    List<DownloadErrorViewModel> labelErrors = result.LabelErrors;
                    if (labelErrors.Count > 0)
                    {
                        _downloadErrorDialog.ShowDialog(labelErrors);
                    }
                    Process.Start("explorer", string.Format("/root,{0}", result.SaveFolder));
                    InitiateGetDeviceStatus();
                    LabelsReceived.Clear();
                }
            }
            // Commands are requeried now that the worker is done, and the progress bar is hidden
            // on every path.
            CommandManager.InvalidateRequerySuggested();
            ProgressBarVisibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Status update event for reading labels from the device.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="eventArgs"></param>
        private void OnUpdateLabelStatus(object sender, ZenleZa.UpdateStatusEventArgs eventArgs)
        {
            // Reads _currentLabelDownload, so these events only make sense while a label is being
            // fetched; AdditionalStatus fills the block slot between the serial number and the
            // block count.
            switch (eventArgs.StatusCode)
            {
                case ZenleZa.StatusCode.DownloadingLabelBlock:
                    Status = string.Format(Resources.DownloadingLabelBlock, _currentLabelDownload.SerialNumber, eventArgs.AdditionalStatus, _currentLabelDownload.NumDataBlocks);
                    break;
                default:
                    Status = string.Format(Resources.ReadingLabel, _currentLabelDownload.SerialNumber);
                    break;
            }
        }

        /// <summary>
        /// Status update event for label download to Excel.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="eventArgs"></param>
        private void OnUpdateExcelStatus(object sender, MSExcelExport.UpdateStatusEventArgs eventArgs)
        {
            // Status codes other than these three leave Status unchanged.
            switch (eventArgs.StatusCode)
            {
                case MSExcelExport.StatusCode.OpeningFile:
                    Status = string.Format(Resources.OpeningExcelFile, _currentLabelDownload.SerialNumber);
                    break;
                case MSExcelExport.StatusCode.GraphingData:
                    Status = string.Format(Resources.GraphingTheData, _currentLabelDownload.SerialNumber);
                    break;
                case MSExcelExport.StatusCode.SavingFile:
                    Status = string.Format(Resources.SavingTheFile, _currentLabelDownload.SerialNumber);
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Refreshes the device status after any device has disconnected.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="deviceDisonnectedEventArgs"></param>
        private void OnDeviceDisconnected(object sender, DeviceConnectionEventArgs deviceDisonnectedEventArgs)
        {
            // A disconnect is handled like a connect: a full poll rebuilds both lists.
            this.InitiateGetDeviceStatus();
        }

        /// <summary>
        /// Releases the Excel object.
        /// </summary>
        internal void CleanUp()
        {
            // The exporter exists only if a download was started, while the device interface is
            // disposed in every case.
            if (_excelExporter != null)
            {
                _excelExporter.Dispose();
            }
            _deviceInterface.Dispose();
        }

        /// <summary>
        /// Indicates whether the receipt information is valid.
        /// </summary>
        /// <returns></returns>
        private bool ReceiptInfoIsValid()
        {
            // Valid only when the indexer returns empty text for both fields; Error and
            // OnCanReceive both rely on this.
            return string.IsNullOrEmpty(this["ReceiptLocation"]) && string.IsNullOrEmpty(this["ReceiptDate"]);
        }
        #endregion
    }
}
