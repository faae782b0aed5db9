using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Windows;
using MiviTix.ViewModel;

namespace MiviTix
{
    /// <summary>
    /// Lists each label's serial number and error message after a download.
    /// </summary>
    public partial class DownloadErrorDialog : Window
    {
        public DownloadErrorDialog()
        {
            InitializeComponent();
            Title = Properties.Resources.DownloadError;
        }
    }

    /// <summary>
    /// The dialog service that the download view model imports.
    /// </summary>
    [Export(typeof(IDialogService))]
    internal class DownloadErrorDialogService : IDialogService
    {
        public void ShowDialog(List<DownloadErrorViewModel> errorList)
        {
            DownloadErrorDialog dialog = new DownloadErrorDialog();
            dialog.Owner = Application.Current.MainWindow;
            dialog.DataContext = errorList;
            dialog.ShowDialog();
        }
    }
}
