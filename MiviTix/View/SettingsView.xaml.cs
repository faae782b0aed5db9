/*
 * User control for the settings view; its constructor only builds the layout declared in XAML, and
 * its list box selection handler performs no work.
 */
using MiviTix.ViewModel;
using System.Windows;
using System.Windows.Controls;

namespace MiviTix.View
{
    /// <summary>
    /// Interaction logic for SettingsView.xaml
    /// </summary>
    public partial class SettingsView : UserControl
    {
        // ======================== Constructor ========================

        public SettingsView()
        {
            InitializeComponent();
        }

        private void listBox1_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

        }
    }
}
