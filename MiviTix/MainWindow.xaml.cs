/*
 * Code-behind for the main window. Focus on the label comparison tab enables the open and save
 * overlay menu items, and losing focus disables them again; those items open standard file
 * dialogs. The alternate limits check box routes its checked state to the upper limit graph method
 * and its unchecked state to the lower one. When the window closes, the view model held in
 * DataContext is told to prepare for shutdown.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using MiviTix.View;
using System.Collections.ObjectModel;
using MiviTix.ViewModel;
using Microsoft.Win32;
using ZenleZa;
using System.Windows.Threading;

namespace MiviTix
{
    /// <summary>
    /// This class is the main window the application for the user
    /// </summary>
    public partial class MainWindow : Window
    {
        #region properties
        public ObservableCollection<ZenleZa.Label> SelectedLabels { get { return _selectedLabels; } }
        /// <summary>
        /// The collection is created with the window and the getter returns this same instance, so
        /// bindings see additions and removals through its change notifications.
        /// </summary>
        ObservableCollection<ZenleZa.Label> _selectedLabels = new ObservableCollection<ZenleZa.Label>();
        #endregion

        #region Constructor
        public MainWindow()
        {
            InitializeComponent();            
        }
        #endregion

        #region event handlers
        private void button1_Click(object sender, RoutedEventArgs e)
        {
            
        }

        private void button2_Click(object sender, RoutedEventArgs e)
        {
            
        }

        private void UpdateGroupViewChart()
        {
            
        }

        void LabelComparisonTabItem_GotFocus(object sender, RoutedEventArgs e)
        {
            OpenOverlayMenuItem.IsEnabled = true;
            SaveOverlayMenuItem.IsEnabled = true;
        }

        void LabelComparisonTabItem_LostFocus(object sender, RoutedEventArgs e)
        {
            OpenOverlayMenuItem.IsEnabled = false;
            SaveOverlayMenuItem.IsEnabled = false;
        }

        void OpenOverlayMenuItem_Click(object sender, RoutedEventArgs e)
        {
            Microsoft.Win32.OpenFileDialog openFileDialog = new Microsoft.Win32.OpenFileDialog();
            openFileDialog.ShowDialog();
        }

        void SaveOverlayMenuItem_Click(object sender, RoutedEventArgs e)
        {
            Microsoft.Win32.SaveFileDialog saveFileDialog = new Microsoft.Win32.SaveFileDialog();
            saveFileDialog.ShowDialog();

        }

        private void AlternateLimitsCheckBox_Checked(object sender, RoutedEventArgs e)
        {
            DisplayAlternativeUpperLimitGraph();
        }

        private void AlternateLimitsCheckBox_Unchecked(object sender, RoutedEventArgs e)
        {
            DisplayAlernativeLowerLimitGraph();
        }

        private void DisplayAlternativeUpperLimitGraph()
        {
        }

        private void DisplayAlernativeLowerLimitGraph()
        {

        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // DataContext stays null if the window closes before App assigns the view model.
            // Otherwise the cast expects a MainWindowViewModel and throws InvalidCastException for
            // any other type.
            if(DataContext != null)
                ((MainWindowViewModel)DataContext).PrepareForShutdown();
        }
        #endregion
    }
}
