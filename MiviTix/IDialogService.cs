/*
 * Contract for showing a dialog that lists download errors as view models.
 */
using MiviTix.ViewModel;
using System.Collections.Generic;

namespace MiviTix
{
    interface IDialogService
    {
        void ShowDialog(List<DownloadErrorViewModel> errorList);
    }
}
