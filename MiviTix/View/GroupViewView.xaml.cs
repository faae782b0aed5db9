using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Shapes;
using MiviTix.ViewModel;
using System.IO;
using Microsoft.Win32;
using System.Windows.Controls.Primitives;
using System.Windows.Threading;
using System.Windows.Forms.DataVisualization.Charting;
using System.Windows.Media.Effects;
using System.Windows.Forms.Integration;

namespace MiviTix.View
{
    /// <summary>
    /// Interaction logic for GroupViewView.xaml
    /// </summary>
    public partial class GroupViewView : UserControl
    {
        //Keeps track of the active column header.
        private GridViewColumnHeader _lastHeaderClicked = null;
        private ListSortDirection _lastDirection = ListSortDirection.Ascending;


        /// <summary>
        /// Constructor
        /// </summary>
        public GroupViewView()
        {
            //Standard function call to setup the XAML object.
            InitializeComponent();
        }

        private void ApplyButton_Click(object sender, RoutedEventArgs e)
        {

        }
        
        /// <summary>
        /// Called whenever the user selects something in the list.
        /// </summary>
        private void groupViewListView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
        }

        /// <summary>
        /// Called when the user clicks the header view.  This is handled to support column sorting.
        /// </summary>
        private void labelsListView_Click(object sender, RoutedEventArgs e)
        {
            GridViewColumnHeader headerClicked = e.OriginalSource as GridViewColumnHeader;

            //Column header was clicked and not padding.
            if (headerClicked != null && headerClicked.Role != GridViewColumnHeaderRole.Padding)
            {
                ListSortDirection direction;

                //Flip the sorting direction if the column was already selected.
                if (headerClicked != _lastHeaderClicked)
                {
                    direction = ListSortDirection.Ascending;
                }
                else
                {
                    direction = _lastDirection == ListSortDirection.Ascending ? ListSortDirection.Descending : ListSortDirection.Ascending;
                }

                //Based on the column binding, perform a sorted set of the label view model structures.
                string sortBy = ((Binding)headerClicked.Column.DisplayMemberBinding).Path.Path;
                Sort(sortBy, direction);

                //Based on the selected sort direction, alter the GridView Column header template.
                if (direction == ListSortDirection.Ascending)
                {
                    headerClicked.Column.HeaderTemplate = Resources["HeaderTemplateArrowUp"] as DataTemplate;
                }
                else
                {
                    headerClicked.Column.HeaderTemplate = Resources["HeaderTemplateArrowDown"] as DataTemplate;
                }

                //Remove the arrow from the previously sorted column.
                if (_lastHeaderClicked != null && _lastHeaderClicked != headerClicked)
                {
                    _lastHeaderClicked.Column.HeaderTemplate = null;
                }

                _lastHeaderClicked = headerClicked;
                _lastDirection = direction;
            }
        }

        /// <summary>
        /// Sort hook for the labels view; no sorting is performed here.
        /// </summary>
        private void Sort(string sortBy, ListSortDirection direction)
        {
        }

        /// <summary>
        /// Called when the graph axis view changes (zoom, scroll, etc).
        /// </summary>
        private void groupViewChart_CursorPositionChanged(object sender, ViewEventArgs e)
        {
            
        }

        /// <summary>
        /// Called when the Fahrenheit option on the graph is checked.
        /// </summary>
        private void groupViewGraphFahrenheitRadioButton_Checked(object sender, RoutedEventArgs e)
        {
            
        }

        /// <summary>
        /// Called when the Fahrenheit option on the graph is unchecked.
        /// </summary>
        private void groupViewGraphFahrenheitRadioButton_Unchecked(object sender, RoutedEventArgs e)
        {
            
        }

        private void GraphTemperatureLimitsCheckBox_Unchecked(object sender, RoutedEventArgs e)
        {
            
        }

        private void GraphTemperatureLimitsCheckBox_Checked(object sender, RoutedEventArgs e)
        {
            
        }
    }
}
