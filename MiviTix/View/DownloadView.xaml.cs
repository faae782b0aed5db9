/*
 * Hosts the download screen and, once loaded, binds the ReceiptTime control's Value to the data
 * context's ReceiptTime.
 */
using System.ComponentModel.Composition;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using ZenleZa;
using ZenleZa.Communication;
using System.Windows.Forms;

namespace MiviTix.View
{
    public partial class DownloadView : System.Windows.Controls.UserControl
    {

        public DownloadView()
        {
            this.InitializeComponent();
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Uses the DataContext present at Loaded; formatting is on and the source updates
            // whenever Value changes.
            ReceiptTime.DataBindings.Add("Value", this.DataContext, "ReceiptTime", true,  DataSourceUpdateMode.OnPropertyChanged);
        }

        
        
    }
}
