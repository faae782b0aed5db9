/*
 * Starts the application by creating the main window and its view model. If the view model
 * constructor throws OutOfMemoryException or TypeInitializationException, the exception is traced,
 * a message from the resources is shown, and the window is closed without ever being displayed.
 * Otherwise the view model's RequestClose event is wired to close the window. The view model then
 * becomes the window's DataContext and the window is shown.
 */
using System;
using System.Windows;
using MiviTix.ViewModel;

namespace MiviTix
{
    public partial class App : Application
    {
        #region Methods
        public void OnAppStartup(object sender, StartupEventArgs eventArgs)
        {
            // The window is created before the view model so that both failure branches have a
            // window to close.
            MainWindow window = new MainWindow();
            MainWindowViewModel viewModel;

            try
            {
                viewModel = new MainWindowViewModel();
            }
            catch (OutOfMemoryException outOfMemory)
            {
                ZenleZa.Utility.TraceException("OnAppStartup: An OutOfMemoryException was thrown while creating the application view model.", outOfMemory, true);

                MessageBox.Show(MiviTix.Properties.Resources.OutOfMemoryError);

                // Gracefully close without displaying window.
                window.Close();
                return;
            }
            catch (TypeInitializationException typeInitialization)
            {
                ZenleZa.Utility.TraceException("OnAppStartup: A TypeInitializationException was thrown while creating application view model.", typeInitialization, true);

                MessageBox.Show(MiviTix.Properties.Resources.UnusualError);

                // Gracefully close without displaying window.
                window.Close();
                return;
            }

            // Allow the view model to signal to the OS that it wants to close.
            EventHandler handler = null;
            // The handler is declared as null first so that the delegate can refer to itself and
            // unsubscribe, which makes the close run only once.
            handler = delegate
            {
                viewModel.RequestClose -= handler;
                window.Close();
            };
            viewModel.RequestClose += handler;

            window.DataContext = viewModel;
            window.Show();
        }
        #endregion Methods
    }
}
