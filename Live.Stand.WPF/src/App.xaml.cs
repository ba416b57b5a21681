using System;
using System.IO;
using System.Windows;
using System.Windows.Media.Imaging;
using Hardcodet.Wpf.TaskbarNotification;
using Live.Stand.Core;
using Live.Stand.ViewModel.Managers;
using Live.Stand.ViewModel.ViewModels;
using PCL2PlatformLibrary;
using Serilog;

namespace Live.Stand.WPF
{
    /// <summary>
    /// The program's start: the settings database with its defaults, the logger when
    /// IS_LOGGING_ENABLED is set, the window manager, the view models, the tray icon and the main
    /// window. The program runs until CloseApp shuts it down.
    /// </summary>
    public partial class App
    {
        private MainWindowViewModel mainWindowViewModel;
        private TaskbarIcon trayIcon;

        /// <summary>
        /// Puts the deeSK state images that StateToDeeskImageConverter looks up into the application
        /// resources. MainWindow calls this before InitializeComponent; a later call changes nothing.
        /// </summary>
        public static void LoadResources()
        {
            foreach (var name in new[] { "ImageDeeskOffline", "ImageDeeskOnline", "ImageDeeskCheckedIn" })
            {
                if (!Current.Resources.Contains(name))
                {
                    Current.Resources[name] = new BitmapImage(new Uri("pack://application:,,,/src/Resources/" + name + ".png"));
                }
            }
        }

        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);

            // Opening the database writes the missing settings' defaults before anything reads them.
            var databaseModel = new DatabaseModel();

            ILogger logger = null;
            if (databaseModel.ReadSetting(DatabaseModel.IsLoggingEnabledSettingName) == "True")
            {
                logger = new LoggerConfiguration()
                    .MinimumLevel.Debug()
                    .WriteTo.File(Path.Combine(new PlatformFetcher().FetchPlatformUnique.UserSpecificAppDir, "log.txt"))
                    .CreateLogger();
            }

            WindowManager.Instance = new WindowManagerWpf();

            // The main view model connects the preferred desk once this method has returned, so the
            // other view models exist by then. Settings, MoveDesk and Login register themselves
            // with it.
            mainWindowViewModel = new MainWindowViewModel(logger);
            WindowManagerWpf.MainWindowViewModel = mainWindowViewModel;
            WindowManagerWpf.SettingsViewModel = new SettingsViewModel(mainWindowViewModel, logger);
            WindowManagerWpf.MoveDeskViewModel = new MoveDeskViewModel(mainWindowViewModel, logger);
            WindowManagerWpf.StatsViewModel = new StatsViewModel(mainWindowViewModel);
            WindowManagerWpf.LoginViewModel = new LoginViewModel(mainWindowViewModel, logger);
            WindowManagerWpf.AgreementViewModel = new AgreementViewModel();
            WindowManagerWpf.TrayIconViewModel = new TrayIconViewModel(mainWindowViewModel, logger);

            // Resources are created on their first lookup, so this shows the tray icon.
            trayIcon = (TaskbarIcon)FindResource("TrayIcon");
            WindowManager.Instance.SetConnectionStatus(false);

            var mainWindow = new MainWindow { DataContext = mainWindowViewModel };
            if (!string.IsNullOrEmpty(databaseModel.ReadSetting(DatabaseModel.StartPositionLeftSettingName)))
            {
                mainWindow.Left = mainWindowViewModel.StartPositionLeft;
                mainWindow.Top = mainWindowViewModel.StartPositionTop;
            }

            MainWindow = mainWindow;

            // A hidden start still shows the window once, so that its Loaded handlers register the
            // hotkeys and sign in; it then waits in the tray.
            if (mainWindowViewModel.StartHidden)
            {
                mainWindow.Loaded += (sender, args) => mainWindow.Hide();
            }

            mainWindow.Show();
        }

        protected override void OnExit(ExitEventArgs e)
        {
            // Removes the icon from the tray at once rather than when the mouse next passes it, and
            // lets go of the desk.
            trayIcon?.Dispose();
            mainWindowViewModel?.Dispose();
            base.OnExit(e);
        }
    }
}
