/*
 * Main window state: it builds the download and settings tabs, composes the download view model's
 * imports, and exposes the menu commands. Clear Reader asks for confirmation and runs the device
 * call on a background worker. The completion handler reports failures or asks the download view
 * model to refresh device status. Closing runs PrepareForShutdown before RequestClose is raised.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;
using System.ComponentModel.Composition.Primitives;
using System.Diagnostics;
using System.IO;
using System.Windows;
using System.Windows.Input;
using ZenleZa.Communication;

namespace MiviTix.ViewModel
{
    internal class MainWindowViewModel : ViewModelBase
    {
        /// <summary>
        /// Tabs in display order: download first, then settings.
        /// </summary>
        private ObservableCollection<ViewModelBase> _tabItems = new ObservableCollection<ViewModelBase>();

        DownloadViewModel _downloadViewModel;

        /// <summary>
        /// Set once in the constructor; no change notification is raised.
        /// </summary>
        public System.Windows.Visibility PEMenuItemVisibility { get; private set; }

        ICommand _deleteRecordsCommand;
        public ICommand DeleteRecordsCommand
        {
            get { return _deleteRecordsCommand; }
        }

        ICommand _clearReaderCommand;
        public ICommand ClearReaderCommand
        {
            get { return _clearReaderCommand; }
        }
        ICommand _contactWeldaRioCommand;
        public ICommand ContactWeldaRioCommand
        {
            get { return _contactWeldaRioCommand; }
        }

        ICommand _closeCommand;
        public ICommand CloseCommand
        {
            get { return _closeCommand; }
        }

        ICommand _openLogFileFolderCommand;
        public ICommand OpenLogFileFolderCommand
        {
            get { return _openLogFileFolderCommand; }
        }
        /// <summary>
        /// One worker is reused for every clear; its completion handler runs GetDeviceStatus.
        /// </summary>
        BackgroundWorker _backgroundWorker = new BackgroundWorker();

        /// <summary>
        /// Kept so PrepareForShutdown can dispose it.
        /// </summary>
        CompositionContainer _compositionContainer;

        public MainWindowViewModel()
        {
            PEMenuItemVisibility = System.Windows.Visibility.Collapsed;

            _downloadViewModel = new DownloadViewModel();
            // Parts come from the assembly that defines IDialogService. ComposeParts fills the
            // download view model's imports before it is added as a tab.
            using (var catalog = new AssemblyCatalog(typeof(IDialogService).Assembly))
            {
                _compositionContainer = new CompositionContainer(catalog);
                _compositionContainer.ComposeParts(_downloadViewModel);
            }

            _tabItems.Add(_downloadViewModel);

            var settingsViewModel = new SettingsViewModel();
            _tabItems.Add(settingsViewModel);

            _deleteRecordsCommand = new RelayCommand((param) => this.DeleteRecords(param));

            // DoWork runs ClearReader off the UI thread; RunWorkerCompleted reports back on the
            // thread that started the worker.
            _backgroundWorker.DoWork += ClearReader;
            _backgroundWorker.RunWorkerCompleted += GetDeviceStatus;
            // The command is disabled while the download view model reports a label download in
            // progress.
            _clearReaderCommand = new RelayCommand((param) => this.InitiateClearReader(param),
                                                    (param) => !this._downloadViewModel.IsLabelDownloadInProgress(param));

            _contactWeldaRioCommand = new RelayCommand((param) => this.ContactWeldaRio(param));

            _closeCommand = new RelayCommand((param) => this.OnRequestClose());

            _openLogFileFolderCommand = new RelayCommand((param) => this.OpenLogFileFolder(param));
        }

        public ObservableCollection<ViewModelBase> TabItems
        {
            get { return _tabItems; }
        }

        private void DeleteRecords(object param)
        {
        }


        private void InitiateClearReader(object param)
        {
            // Only Yes starts the clear; any other answer leaves the reader untouched.
            MessageBoxResult result = System.Windows.MessageBox.Show("All labels will be erased from the reader and no data will be downloaded.  Continue clearing the reader?", "Clear Reader Now?", MessageBoxButton.YesNo, MessageBoxImage.Exclamation);
            if (result == MessageBoxResult.Yes)
            {
                // Status is set before the worker starts, so it shows while the clear runs.
                _downloadViewModel.Status = "Clearing Reader";

                _backgroundWorker.RunWorkerAsync();
            }
        }
        private void ClearReader(object sender, DoWorkEventArgs eventArgs)
        {
            // The return code travels in Result and is cast to uint in GetDeviceStatus, so this
            // call must yield a uint.
            eventArgs.Result = CalnoTor.WeldaRioDeviceInterface.Instance.ClearReader();
        }

        // This event handler deals with the results of the
        // background operation.
        private void GetDeviceStatus(object sender, RunWorkerCompletedEventArgs eventArgs)
        {
            // On error Result is not read, because reading it would rethrow the worker's
            // exception.
            if (eventArgs.Error != null)
            {
                System.Windows.MessageBox.Show(MiviTix.Properties.Resources.UnusualError);
                ZenleZa.Utility.TraceException("GetDeviceStatus: An exception was thrown while clearing the reader.", eventArgs.Error, false);
                _downloadViewModel.Status = "An error occurred.";
                return;
            }

            uint returnCode = (uint)eventArgs.Result;
            // These two codes stop here with a message. Every other code falls through to a device
            // status refresh.
            if (returnCode == (uint)CalnoTor.ControlCodes.TooManyReadersDetected)
            {
                System.Windows.MessageBox.Show(MiviTix.Properties.Resources.TooManyReadersDetectedError);
                _downloadViewModel.Status = MiviTix.Properties.Resources.TooManyReadersDetectedError;
                return;                
            }
            else if (returnCode == (uint)CalnoTor.ControlCodes.NoReadersDetected)
            {
                System.Windows.MessageBox.Show(MiviTix.Properties.Resources.NoWeldaRioDevicesDetectedError);
                _downloadViewModel.Status = MiviTix.Properties.Resources.NoWeldaRioDevicesDetectedError;
                return;
            }

            _downloadViewModel.InitiateGetDeviceStatus();
        }

        private void ContactWeldaRio(object param)
        {
            // Opens the default mail client with a prefilled subject and body; %0D breaks the body
            // into separate lines.
            Process.Start("mailto:support@vendor.example?subject="
                    + "Contact Support at WeldaRio SE"
                    + "&body=" + "Name: "
                    + "%0D" + "Company Name: "
                    + "%0D" + "WeldaRio Software revision from setting tab: "
                    + "%0D" + "How Can We Help: ");
        }
        
        private void OpenLogFileFolder(object param)
        {
            // The value is treated as a file path: its parent directory is opened as Explorer's
            // root. A null or empty value opens nothing.
            string fileFullPath = ZenleZa.Utility.GetLogFileFolder();
            if (!String.IsNullOrEmpty(fileFullPath))
            {
                Process.Start("explorer", String.Format("/root,{0}", Path.GetDirectoryName(fileFullPath)));
            }
        }

        /// <summary>
        /// Settings are saved first, then the download view model is cleaned up and the container
        /// is disposed last.
        /// </summary>
        internal void PrepareForShutdown()
        {
            Properties.Settings.Default.Save();

            _downloadViewModel.CleanUp();

            _compositionContainer.Dispose();
        }
        #region RequestClose [event]

        /// <summary>
        /// Raised when this workspace should be removed from the UI.
        /// </summary>
        public event EventHandler RequestClose;

        #endregion // RequestClose [event]

        void OnRequestClose()
        {
            // Shutdown finishes before listeners hear RequestClose. The handler is copied to a
            // local so it cannot change between the null check and the call.
            this.PrepareForShutdown();

            EventHandler handler = this.RequestClose;
            if (handler != null)
            {
                handler(this, EventArgs.Empty);
            }
        }
    }
}
