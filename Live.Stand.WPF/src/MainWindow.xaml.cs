/*
 * Code-behind for the main window that connects its lifetime, Windows session events, two polling
 * timers and a native message hook to the MainWindowViewModel held in DataContext. The constructor
 * starts both timers and, on Loaded, reads the saved login and connection settings to either log
 * in or show the login control. WindowLoaded attaches WndProc to the window handle and prepares
 * the global hot keys. Timer callbacks arrive off the UI thread, so each one passes its view-model
 * call through the Dispatcher. Closing is turned into hiding, and WndProc turns serial-port
 * arrival and removal notices into adapter calls on the view model.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Runtime.InteropServices;
using System.Timers;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using Microsoft.Win32;
using System.Windows.Controls;
using System.Windows.Threading;
using Live.Stand.Core;
using Live.Stand.Hardware.Devices.GarroVik;
using Live.Stand.ViewModel.Managers;
using Live.Stand.ViewModel.Resources;
using Live.Stand.ViewModel.ViewModels;

namespace Live.Stand.WPF
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow
    {
        /// <summary>
        /// Windows message and wParam codes for device changes. WndProc matches only these three
        /// values.
        /// </summary>
        private const int WmDeviceChange = 0x0219;
        private const int DbtDeviceArrival = 0x8000;
        private const int DbtDeviceRemoveComplete = 0x8004;

        private Timer timer;

        #region Constructors

        public MainWindow()
        {
            App.LoadResources();
            InitializeComponent();
            StartTimer();
            StartUpdateDeskStatusModelUpdateTimer();

            Loaded += (sender, e) =>
            {
                var email = ViewModel.DatabaseModel.ReadSetting(DatabaseModel.DeeskUserEmailSettingName);
                var password = ViewModel.DatabaseModel.ReadSetting(DatabaseModel.DeeskUserPasswordSettingName);
                var lastConnection = ViewModel.DatabaseModel.ReadSetting(DatabaseModel.SelectedConnectionOptionSettingName);

                var automaticLogin = ViewModel.DeeskAutomaticLogin;
                var deeskLoginFirstTimeIgnored = ViewModel.DeeskLoginFirstTimeIgnored;
                
                var loginViewModel = WindowManagerWpf.LoginViewModel;
                loginViewModel.Email = email;

                // A saved connection starting with "COM", such as "COM3", skips the login flow
                // entirely. Any other value leads either to an automatic login, which needs the
                // flag plus a non-empty email and password, or to showing the login control unless
                // DeeskLoginFirstTimeIgnored is set.
                if (!lastConnection.StartsWith("COM"))
                {
                    if (automaticLogin && !String.IsNullOrEmpty(email) && !String.IsNullOrEmpty(password))
                    {
                        loginViewModel.Login(password);
                    }
                    else if (!deeskLoginFirstTimeIgnored)
                    {
                        ViewModel.DeeskLoginControlIsVisible = true;
                    }
                }
            };

            // Stores the window position in the view model, truncating it: a Left of 812.6 becomes
            // 812.
            Closed += (sender, args) =>
            {
                ViewModel.StartPositionLeft = (int) Left;
                ViewModel.StartPositionTop = (int) Top;
            };
            
            // Register for session changing events
            SystemEvents.SessionSwitch += (sessionSender, eventArgs) =>
            {
                // Only lock and unlock are acted on. Other reasons, such as remote connect or
                // logoff, fall through without effect.
                switch (eventArgs.Reason)
                {
                    case SessionSwitchReason.SessionLock:
                        ViewModel.WindowsSessionOff();
                        break;
                    case SessionSwitchReason.SessionUnlock:
                        ViewModel.WindowsSessionOn();
                        break;
                }
            };

            // Treat the end of the Windows session like a session lock
            SystemEvents.SessionEnding += (sender, e) =>
            {
                ViewModel.WindowsSessionOff();
            };
        }

        #endregion

        #region Properties

        /// <summary>
        /// Resolved from DataContext on each access. It is null when DataContext is not a
        /// MainWindowViewModel, and the handlers in this class call it directly.
        /// </summary>
        private MainWindowViewModel ViewModel => DataContext as MainWindowViewModel;

        #endregion     

        #region Overridden Methods

        /// <summary>
        /// Every close is cancelled, so the window object stays alive and is only hidden. The app
        /// keeps running.
        /// </summary>
        protected override void OnClosing(CancelEventArgs e)
        {
            e.Cancel = true;
            CloseWindow();
        }

        #endregion Overridden Methods

        #region Event Handling

        /// <summary>
        /// DragMove needs the left button to be held down, which this event guarantees.
        /// </summary>
        private void WindowDragOnMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            OnMouseLeftButtonDown(e);
            DragMove();
        }

        private void CloseButtonClick(object sender, RoutedEventArgs e)
        {
            CloseWindow();
        }

        /// <summary>
        /// Shared by the close button and OnClosing. StartHidden records that the window is now
        /// hidden.
        /// </summary>
        private void CloseWindow()
        {
            Hide();
            ViewModel.StartHidden = true;
        }

        private void WindowLoaded(object sender, RoutedEventArgs e)
        {
            // EnsureHandle creates the HWND if it does not exist yet, so the hook can be attached.
            // The hook is how WndProc below receives WM_DEVICECHANGE.
            var source = HwndSource.FromHwnd(new WindowInteropHelper(this).EnsureHandle());
            source?.AddHook(WndProc);

            ((WindowManagerWpf)WindowManager.Instance).ReadyHotKeyManager();

            // Background priority queues the update check behind pending higher-priority work such
            // as layout and rendering.
            Dispatcher?.BeginInvoke(DispatcherPriority.Background, new Action(() => { ViewModel.CheckForUpdate(); }));
        }

        private void StartTimer()
        {
            // System.Timers.Timer raises Elapsed on a thread-pool thread. That is why
            // UpdateLastUserInput hops to the Dispatcher before it touches the view model.
            timer = new Timer(1000) {AutoReset = true};
            timer.Elapsed += UpdateLastUserInput;
            timer.Enabled = true;
        }

        private void UpdateLastUserInput(object sender, ElapsedEventArgs e)
        {
            Dispatcher?.BeginInvoke(new Action(() => ViewModel.UpdateUserIsActive(LastUserInput.GetIdleTickCount())));
        }

        private Timer updateDeskStatusModelUpdateTimer;

        private void StartUpdateDeskStatusModelUpdateTimer()
        {
            // 300000 ms is five minutes between desk status refreshes, repeating because AutoReset
            // is set.
            updateDeskStatusModelUpdateTimer = new Timer(300000) {AutoReset = true};
            updateDeskStatusModelUpdateTimer.Elapsed += UpdateDeskStatusModelUpdateTimer_Elapsed;
            updateDeskStatusModelUpdateTimer.Enabled = true;
        }

        private void UpdateDeskStatusModelUpdateTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            Dispatcher?.BeginInvoke(new Action(() => { ViewModel.UpdateDeskStatusModel(); }));
        }

        /// <summary>
        /// Returns IntPtr.Zero and never sets handled, so WPF keeps processing every message,
        /// including the ones acted on here.
        /// </summary>
        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            switch (msg)
            {
                case WmDeviceChange:
                    // Indicates a change has occurred in the device list.
                    // The message indicates that a device or piece of media has been inserted and is now available.
                    if ((int) wParam == DbtDeviceArrival)
                    {
                        // WParam == DeviceArrival
                        if (Marshal.ReadInt32(lParam, 4) == 3) // DeviceType == Virtual Serial port
                        {
                            // On any port arrival, the first of the available connection options
                            // is passed, whichever port actually arrived.
                            ViewModel.AdapterDeviceInserted(GarroVikAdapterCable.GetAvailableConnectionOptions().First());
                        }
                    }
                    // Indicates that a device or piece of media has been removed.
                    else if ((int) wParam == DbtDeviceRemoveComplete)
                    {
                        // WParam == DeviceRemoveComplete
                        int deviceType = Marshal.ReadInt32(lParam, 4);

                        // Removal is reported only when all three checks hold: the selected option
                        // starts with "COM", the removed device is a port, and the selected option
                        // has left the available list. Unplugging some other COM port while the
                        // selected one remains does nothing.
                        if (!GarroVikAdapterCable.GetAvailableConnectionOptions().Contains(ViewModel.SelectedConnectionOption) && deviceType == 3 && ViewModel.SelectedConnectionOption.StartsWith("COM"))
                        {
                            ViewModel.AdapterDeviceRemoved(ViewModel.SelectedConnectionOption);
                        }
                    }
                    break;
            }

            return IntPtr.Zero;
        }
    }

    #endregion
}
