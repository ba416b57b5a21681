/*
 * Backs the tray icon with commands that show the main window, close the app or refresh both
 * commands' CanExecute state, each delegating to the WindowManager singleton. It follows the
 * adapter device obtained through MainWindowViewModel and subscribes again whenever the main view
 * model reports a new device. Each IsConnected change is passed to WindowManager as the connection
 * status.
 */
using Live.Stand.Common;
using Live.Stand.Hardware.Devices.Interfaces;
using Live.Stand.ViewModel.Managers;
using Live.Stand.ViewModel.Utils;
using Serilog;

namespace Live.Stand.ViewModel.ViewModels
{
    public class TrayIconViewModel : InpcBaseClass
    {
        private readonly ILogger logger;
        private readonly MainWindowViewModel mainWindowViewModel;

        public TrayIconViewModel() : this(new MainWindowViewModel())
        {
        }

        /// <summary>
        /// The logger is optional and may be null.
        /// </summary>
        public TrayIconViewModel(MainWindowViewModel mainWindowViewModel, ILogger logger = null)
        {
            this.logger = logger;
            this.mainWindowViewModel = mainWindowViewModel;

            this.mainWindowViewModel.PropertyChanged += MainWindowViewModelOnPropertyChanged;

            // Commands are created in the constructor so the bound properties are set before any
            // view reads them; RaiseCanExecuteChanged relies on both existing.
            WireCommands();

            // The device may not exist yet; the AdapterDevice case of the main view model handler
            // subscribes once it is assigned.
            if (AdapterDevice != null)
                AdapterDevice.PropertyChanged += AdapterDeviceOnPropertyChanged;
        }

        private IAdapterDevice AdapterDevice => mainWindowViewModel.AdapterDevice;

        /**************************** COMMANDS ****************************/

        public RelayCommand ShowWindowCommand { get; set; }
        public RelayCommand CloseAppCommand { get; set; }
        public RelayCommand RaiseCanExecuteChangedCommand { get; set; }

        /************************ BASIC FUNCTIONALITIES ***********************/

        private void MainWindowViewModelOnPropertyChanged(object sender,
            System.ComponentModel.PropertyChangedEventArgs eventArgs)
        {
            switch (eventArgs.PropertyName)
            {
                case nameof(MainWindowViewModel.AdapterDevice):
                    if (AdapterDevice != null)
                        AdapterDevice.PropertyChanged += AdapterDeviceOnPropertyChanged;
                    break;
            }
        }

        private void AdapterDeviceOnPropertyChanged(
            object sender, System.ComponentModel.PropertyChangedEventArgs eventArgs
        )
        {
            switch (eventArgs.PropertyName)
            {
                case nameof(IAdapterDevice.IsConnected):
                    // Reads IsConnected from the device currently held by the main view model
                    // rather than from the event sender.
                    WindowManager.Instance.SetConnectionStatus(AdapterDevice.IsConnected);
                    break;
            }
        }

        private static void ShowWindow() => WindowManager.Instance.ShowWindow();

        private static void CloseApp() => WindowManager.Instance.CloseApp();

        private void RaiseCanExecuteChanged()
        {
            // Re-queries both commands' CanExecute; this is exposed as
            // RaiseCanExecuteChangedCommand so the view can request a refresh.
            ShowWindowCommand.RaiseCanExecuteChanged();
            CloseAppCommand.RaiseCanExecuteChanged();
        }

        private void WireCommands()
        {
            // Built without a canExecute predicate.
            ShowWindowCommand = new RelayCommand(ShowWindow);
            CloseAppCommand = new RelayCommand(CloseApp);

            RaiseCanExecuteChangedCommand = new RelayCommand(RaiseCanExecuteChanged);
        }
    }
}
