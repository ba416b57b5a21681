using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using Live.Stand.Common;
using Live.Stand.Core;
using Live.Stand.Hardware.Devices;
using Live.Stand.Hardware.Devices.GarroVik;
using Live.Stand.Hardware.Devices.Interfaces;
using Live.Stand.Hardware.Devices.Seldelia;
using Live.Stand.ViewModel.Managers;
using Newtonsoft.Json.Linq;
using PCL2PlatformLibrary;
using Serilog;

namespace Live.Stand.ViewModel.ViewModels
{
    using Resources = Live.Stand.ViewModel.Resources.Resources;

    /// <summary>
    /// The hub every view model reads: the database, the session, the adapter device and its
    /// connection, the desk-sharing login and the start options. It listens for the black cable
    /// being plugged in and out; MainWindow reports the COM ports.
    /// </summary>
    public class MainWindowViewModel : InpcBaseClass, IDisposable
    {
        private const string AutoConnectionOption = "AUTO";

        #region Constructors

        public MainWindowViewModel()
            : this(null)
        {
        }

        /// <summary>
        /// Opens the database (a file in the user's application folder, or a full path) and starts
        /// the session; then connects the preferred adapter device and listens for the black cable.
        /// </summary>
        public MainWindowViewModel(ILogger logger, string databaseFile = "handset.db")
        {
            this.logger = logger;
            DatabaseModel = new DatabaseModel(logger, databaseFile);
            DeeskManager = new DeeskManager(logger);
            SessionModel = new SessionModel(DatabaseModel, null, logger);

            // Auto resolves to the black cable once it is present; a removal only disconnects
            // while the black cable is the connection in use.
            adapterDeviceManager.AdapterDeviceInitialized += (sender, args) => AdapterDeviceInserted(AutoConnectionOption);
            adapterDeviceManager.AdapterDeviceDisconnected += (sender, args) =>
            {
                if (AdapterDevice is SeldeliaAdapterCable)
                    AdapterDeviceRemoved(SelectedConnectionOption);
            };

            // Starts once the caller has created the other view models: on the UI thread's next
            // turn, or on the pool where there is no UI thread.
            var synchronizationContext = SynchronizationContext.Current;
            if (synchronizationContext != null)
                synchronizationContext.Post(state => Start(), null);
            else
                Task.Run(Start);
        }

        #endregion

        #region Public Properties

        public DatabaseModel DatabaseModel
        {
            get => databaseModel;
            set => ChangeProperty(ref databaseModel, value);
        }

        public SessionModel SessionModel
        {
            get => sessionModel;
            set
            {
                if (value == sessionModel)
                    return;

                if (sessionModel != null)
                {
                    sessionModel.PeriodIsOver -= SessionModelOnPeriodIsOver;
                    sessionModel.PropertyChanged -= SessionModelOnPropertyChanged;
                }

                sessionModel = value;
                if (sessionModel != null)
                {
                    sessionModel.PeriodIsOver += SessionModelOnPeriodIsOver;
                    sessionModel.PropertyChanged += SessionModelOnPropertyChanged;
                }

                RaisePropertyChanged(nameof(SessionModel));
            }
        }

        /// <summary>
        /// A new device gets a new session on it, paused like the old one while Windows is locked;
        /// the old session is stopped.
        /// </summary>
        public IAdapterDevice AdapterDevice
        {
            get => adapterDevice;
            set
            {
                if (value == adapterDevice)
                    return;

                adapterDevice = value;
                var windowsSessionIsOff = SessionModel?.WindowsSessionIsOff == true;
                SessionModel?.Stop();
                SessionModel = new SessionModel(DatabaseModel, value, logger) { WindowsSessionIsOff = windowsSessionIsOff };
                RaisePropertyChanged(nameof(AdapterDevice));
            }
        }

        public SettingsViewModel SettingsViewModel
        {
            get => settingsViewModel;
            set => ChangeProperty(ref settingsViewModel, value);
        }

        public MoveDeskViewModel MoveDeskViewModel
        {
            get => moveDeskViewModel;
            set => ChangeProperty(ref moveDeskViewModel, value);
        }

        public LoginViewModel LoginViewModel
        {
            get => loginViewModel;
            set => ChangeProperty(ref loginViewModel, value);
        }

        public DeeskManager DeeskManager
        {
            get => deeskManager;
            set => ChangeProperty(ref deeskManager, value);
        }

        public int CalorieDayGoal => ReadIntSetting(DatabaseModel.CalorieGoalSettingName);

        /// <summary>
        /// The desk's serial number at the desk-sharing service: the custom desk when one is set
        /// (DEESK_CUSTOM_DESK_SERIAL_NUMBER), otherwise the control box's.
        /// </summary>
        public string DeeskDeskSerialNumber
        {
            get
            {
                var customDeskSerialNumber = DatabaseModel.ReadSetting(DatabaseModel.DeeskCustomDeskSerialNumberSettingName);
                return string.IsNullOrEmpty(customDeskSerialNumber) ? ControlBoxSerialNumber : customDeskSerialNumber;
            }
        }

        /// <summary>
        /// The connection in use: the black cable's adapter or a COM port, empty before the first
        /// connection.
        /// </summary>
        public string SelectedConnectionOption
        {
            get => DatabaseModel.ReadSetting(DatabaseModel.SelectedConnectionOptionSettingName);
            set
            {
                DatabaseModel.WriteSetting(DatabaseModel.SelectedConnectionOptionSettingName, value);
                RaisePropertyChanged(nameof(SelectedConnectionOption));
            }
        }

        public string ControlBoxSerialNumber => (AdapterDevice as SeldeliaAdapterCable)?.ControlBoxSerialNumber ?? string.Empty;

        public int StartPositionLeft
        {
            get => ReadIntSetting(DatabaseModel.StartPositionLeftSettingName);
            set => DatabaseModel.WriteSetting(DatabaseModel.StartPositionLeftSettingName, value.ToString());
        }

        public int StartPositionTop
        {
            get => ReadIntSetting(DatabaseModel.StartPositionTopSettingName);
            set => DatabaseModel.WriteSetting(DatabaseModel.StartPositionTopSettingName, value.ToString());
        }

        public bool StartHidden
        {
            get => DatabaseModel.ReadSetting(DatabaseModel.StartHiddenSettingName) == "True";
            set => DatabaseModel.WriteSetting(DatabaseModel.StartHiddenSettingName, value.ToString());
        }

        /// <summary>
        /// The desk-sharing service knows the black cable's control boxes only.
        /// </summary>
        public bool DeeskIsSupported => AdapterDevice is SeldeliaAdapterCable;

        public bool DeeskAutomaticLogin
        {
            get => DatabaseModel.ReadSetting(DatabaseModel.DeeskAutomaticLoginSettingName) == "True";
            set
            {
                DatabaseModel.WriteSetting(DatabaseModel.DeeskAutomaticLoginSettingName, value.ToString());
                RaisePropertyChanged(nameof(DeeskAutomaticLogin));
            }
        }

        public bool DeeskLoginFirstTimeIgnored
        {
            get => DatabaseModel.ReadSetting(DatabaseModel.DeeskLoginFirstTimeIgnoredSettingName) == "True";
            set
            {
                DatabaseModel.WriteSetting(DatabaseModel.DeeskLoginFirstTimeIgnoredSettingName, value.ToString());
                RaisePropertyChanged(nameof(DeeskLoginFirstTimeIgnored));
            }
        }

        public bool DeeskLoginControlIsVisible
        {
            get => deeskLoginControlIsVisible;
            set => ChangeProperty(ref deeskLoginControlIsVisible, value);
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// "AUTO", the black cable's adapters when present, then the COM ports.
        /// </summary>
        public async Task<List<string>> GetAvailableConnectionOptions()
        {
            var connectionOptions = new List<string> { AutoConnectionOption };
            connectionOptions.AddRange(await GetBlackCableConnectionOptions());
            connectionOptions.AddRange(GarroVikAdapterCable.GetAvailableConnectionOptions());
            return connectionOptions;
        }

        /// <summary>
        /// Connects the last connection when it is there, otherwise the cable that is present.
        /// Does nothing while a device is connected.
        /// </summary>
        public async Task ConnectPreferredAdapterDevice()
        {
            var lastConnectionOption = SelectedConnectionOption;
            var connectionOption = (await GetAvailableConnectionOptions()).Skip(1).Contains(lastConnectionOption)
                ? lastConnectionOption
                : AutoConnectionOption;
            await Connect(connectionOption, true);
        }

        /// <summary>
        /// Creates the device for the option: a COM port is the blue cable, "AUTO" the cable that
        /// is present, anything else the black cable.
        /// </summary>
        public void InitializeAdapterDevice(string connectionOption)
        {
            AdapterDevice = CreateAdapterDevice(connectionOption == AutoConnectionOption
                ? AdapterDeviceFactory.AdapterDeviceType.Auto
                : connectionOption.StartsWith("COM")
                    ? AdapterDeviceFactory.AdapterDeviceType.BlueCable
                    : AdapterDeviceFactory.AdapterDeviceType.BlackCable);
        }

        /// <summary>
        /// Connects the device to the option ("AUTO": its first one) and writes the properties to
        /// the box; a connection other than the last one reads the positions from the box instead.
        /// While signed in to the desk-sharing service, the desk is then checked in.
        /// </summary>
        public async Task EstablishConnection(string connectionOption)
        {
            try
            {
                if (connectionOption == AutoConnectionOption)
                    connectionOption = (await AdapterDevice.GetConnectionOptions()).FirstOrDefault();

                if (connectionOption == null || !await AdapterDevice.Connect(connectionOption))
                    throw new InvalidOperationException($"No control box at {connectionOption ?? "any connection"}.");
            }
            catch (Exception exception)
            {
                logger?.ForContext(GetType()).Error(exception, "Could not establish connection.");
                WindowManager.Instance.ShowMessageBox(Resources.StringCouldNotEstablishConnection);
                return;
            }

            var isNewDataSource = connectionOption != SelectedConnectionOption;
            SelectedConnectionOption = connectionOption;
            if (SettingsViewModel != null)
                await SettingsViewModel.WritePropertiesToControlBox(isNewDataSource);

            // A sign-in that came before the serial number was read checks the desk in now.
            await DeeskManager.CheckInToDesk(DeeskDeskSerialNumber);
        }

        /// <summary>
        /// Disconnects the device in use and connects the option.
        /// </summary>
        public Task ChangeConnection(string connectionOption) => Connect(connectionOption, false);

        /// <summary>
        /// Auto is resolved to the black cable when it is present, otherwise the blue cable.
        /// </summary>
        public IAdapterDevice CreateAdapterDevice(AdapterDeviceFactory.AdapterDeviceType adapterDeviceType)
        {
            // Run on the pool, so that waiting here cannot block a continuation on the UI thread.
            if (adapterDeviceType == AdapterDeviceFactory.AdapterDeviceType.Auto)
                adapterDeviceType = Task.Run(GetBlackCableConnectionOptions).Result.Any()
                    ? AdapterDeviceFactory.AdapterDeviceType.BlackCable
                    : AdapterDeviceFactory.AdapterDeviceType.BlueCable;

            return AdapterDeviceFactory.CreateAdapterDevice(adapterDeviceType, logger);
        }

        /// <summary>
        /// A plugged-in cable is connected unless a device is connected already.
        /// </summary>
        public Task AdapterDeviceInserted(string port) => Connect(port, true);

        /// <summary>
        /// Disconnects when the removed port is the connection in use.
        /// </summary>
        public void AdapterDeviceRemoved(string port)
        {
            if (port == SelectedConnectionOption)
                AdapterDevice?.Disconnect();
        }

        public void WindowsSessionOff()
        {
            SessionModel.WindowsSessionIsOff = true;
        }

        public void WindowsSessionOn()
        {
            SessionModel.WindowsSessionIsOff = false;
        }

        /// <summary>
        /// MainWindow reports the milliseconds since the user's last input every second.
        /// </summary>
        public void UpdateUserIsActive(uint idleTicks)
        {
            SessionModel.UpdateIdleTime(TimeSpan.FromMilliseconds(idleTicks));
        }

        /// <summary>
        /// Reads the desk's status at the desk-sharing service (MainWindow: every five minutes), for
        /// the desk LoginViewModel checks in.
        /// </summary>
        public Task UpdateDeskStatusModel()
        {
            return DeeskManager.UpdateDeskStatus(DeeskDeskSerialNumber);
        }

        /// <summary>
        /// Looks for a newer version once the main window is loaded: reads the version list at
        /// Resources.UpdateURL ([{"Version", "File", "Signature"}], file names beside the list) and
        /// offers the newest version above the running one; the installer is downloaded with its
        /// signature, verified, written to the user's application folder and started.
        /// </summary>
        public async Task CheckForUpdate()
        {
            try
            {
                var updateUrl = new Uri(Resources.UpdateURL);
                JArray versions;
                using (var client = new WebClient())
                    versions = JArray.Parse(await client.DownloadStringTaskAsync(updateUrl));

                var newest = versions.OrderByDescending(entry => new Version((string) entry["Version"])).FirstOrDefault();
                if (newest == null || new Version((string) newest["Version"]) <= WindowManager.Instance.Version)
                    return;

                if (!WindowManager.Instance.ShowOkCancelMessageBox(Resources.StringUpdateAvailable, Resources.StringDownloadNewVersion))
                    return;

                var platformUnique = new PlatformFetcher().FetchPlatformUnique;
                platformUnique.DownloadProgressChanged += (sender, args) =>
                    logger?.ForContext(GetType()).Debug($"{Resources.StringDownloadingUpdate}: {args.ProgressPercentage} %");
                var fileUrl = new Uri(updateUrl, (string) newest["File"]);
                var installer = await platformUnique.GetVerifiedFile(fileUrl.AbsoluteUri,
                    new Uri(updateUrl, (string) newest["Signature"]).AbsoluteUri, null);

                // An empty result is a failed download or a refused signature.
                var path = installer.Length == 0 ? null : Path.Combine(platformUnique.UserSpecificAppDir, Path.GetFileName(fileUrl.LocalPath));
                if (path == null || !platformUnique.WriteFile(path, installer) || !platformUnique.ExecuteFile(path))
                    WindowManager.Instance.ShowMessageBox(Resources.StringDownloadError);
            }
            catch (Exception exception)
            {
                logger?.ForContext(GetType()).Error(exception, "Update check failed.");
            }
        }

        /// <summary>
        /// Stops listening for the black cable, the session and the device.
        /// </summary>
        public void Dispose()
        {
            lock (adapterDeviceManager)
            {
                isDisposed = true;
                adapterDeviceManager.StopListeningForDevices();
                adapterDeviceManager.Dispose();
            }

            SessionModel.Stop();
            AdapterDevice?.Disconnect();
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// The preferred device first, so that the listener's first report finds it connected.
        /// </summary>
        private async Task Start()
        {
            await ConnectPreferredAdapterDevice();
            lock (adapterDeviceManager)
            {
                if (!isDisposed)
                    adapterDeviceManager.StartListeningForDevices();
            }
        }

        /// <summary>
        /// One connection change at a time, so that the start, the listener and the user do not
        /// connect two devices at once.
        /// </summary>
        private async Task Connect(string connectionOption, bool onlyWhenDisconnected)
        {
            await connectionGate.WaitAsync();
            try
            {
                if (isDisposed || onlyWhenDisconnected && AdapterDevice?.IsConnected == true)
                    return;

                AdapterDevice?.Disconnect();
                InitializeAdapterDevice(connectionOption);
                await EstablishConnection(connectionOption);
            }
            finally
            {
                connectionGate.Release();
            }
        }

        private Task<List<string>> GetBlackCableConnectionOptions()
        {
            return (AdapterDevice as SeldeliaAdapterCable ?? new SeldeliaAdapterCable(logger)).GetConnectionOptions();
        }

        private int ReadIntSetting(string settingName)
        {
            int.TryParse(DatabaseModel.ReadSetting(settingName), out var value);
            return value;
        }

        private void SessionModelOnPeriodIsOver(object sender, EventArgs eventArgs)
        {
            WindowManager.Instance.ShowBalloon(new BalloonViewModel(this)
            {
                DriveMode = SessionModel.IsWaitingForStandUp ? Resources.StringYouCanStandUp : Resources.StringYouCanSitDown,
                DisplayMode = BalloonViewModel.DisplayModes.StayOpenAndWait
            });
        }

        private void SessionModelOnPropertyChanged(object sender, PropertyChangedEventArgs eventArgs)
        {
            // A change of position answers the sit or stand message.
            if (eventArgs.PropertyName == nameof(Core.SessionModel.IsWaitingForStandUp))
                WindowManager.Instance.CloseSitStandNotificationBalloon();
        }

        #endregion

        private readonly AdapterDeviceManager adapterDeviceManager = new AdapterDeviceManager();
        private readonly SemaphoreSlim connectionGate = new SemaphoreSlim(1, 1);
        private readonly ILogger logger;
        private IAdapterDevice adapterDevice;
        private DatabaseModel databaseModel;
        private bool deeskLoginControlIsVisible;
        private DeeskManager deeskManager;
        private LoginViewModel loginViewModel;
        private MoveDeskViewModel moveDeskViewModel;
        private SessionModel sessionModel;
        private SettingsViewModel settingsViewModel;
        private bool isDisposed;
    }
}
