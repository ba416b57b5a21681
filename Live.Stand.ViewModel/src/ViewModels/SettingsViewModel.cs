/*
 * Settings screen model for a sit-stand desk: it exposes height, weight, calorie, hotkey,
 * connection and Deesk-account settings for data binding, persists most changes through the
 * DatabaseModel owned by the MainWindowViewModel, and forwards device-related ones to the current
 * adapter device. The constructor registers itself on the MainWindowViewModel, subscribes to its
 * changes and to those of the current DeeskManager and AdapterDevice, then loads the stored
 * settings. Heights are kept in inches internally and converted with AdapterDevice.ToUnit for
 * display, so changing the unit only raises notifications. WritePropertiesToControlBox pushes the
 * stored settings and memory positions to a newly connected control box, and ResetConfig reloads
 * defaults and rebuilds the adapter device.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Deesk.Domain.Entities;
using Live.Stand.Common;
using Live.Stand.Core;
using Live.Stand.Hardware.Devices.Interfaces;
using Live.Stand.Hardware.Devices.Seldelia;
using Live.Stand.ViewModel.Managers;
using Live.Stand.ViewModel.Utils;
using SelleVex;
using PCL2PlatformLibrary;
using Serilog;
using Math = System.Math;

namespace Live.Stand.ViewModel.ViewModels
{
    // Inside the namespace, so that it is found before the namespace Live.Stand.ViewModel.Resources.
    using Resources = Live.Stand.ViewModel.Resources.Resources;

    /// <summary>
    /// Holds no session or device state of its own beyond cached settings; SessionModel,
    /// AdapterDevice, DatabaseModel and DeeskManager are all read through mainWindowViewModel on
    /// each access, so replacing them there is seen here at once.
    /// </summary>
    public class SettingsViewModel : InpcBaseClass
    {
        /// <summary>
        /// Starting values in these fields are replaced by LoadSettingsFromDatabase before the
        /// constructor returns.
        /// </summary>
        private int calorieDayGoal = 80;
        private List<string> connectionOptions = new List<string>();
        private bool isWeightInKg = true;
        private HotKey moveDownHotKey = new HotKey(40, 6, "DummyDown");
        private HotKey moveToSitPositionHotKey = new HotKey(34, 6, "DummySit");
        private HotKey moveToStandPositionHotKey = new HotKey(33, 6, "DummyStand");
        private HotKey moveUpHotKey = new HotKey(38, 6, "DummyUp");
        private bool showSitStandMessages = true;
        private bool unitIsCm = true;

        #region Constructors

        /// <summary>
        /// Builds its own MainWindowViewModel, so this instance shares no device or database with
        /// any other one.
        /// </summary>
        public SettingsViewModel()
            : this(new MainWindowViewModel())
        {
        }

        /// <summary>
        /// Order matters: the main view model must know this instance and be observed before the
        /// device and database are touched, and LoadSettingsFromDatabase runs last because it reads
        /// DatabaseModel through mainWindowViewModel. The logger may be null; every log call uses
        /// the null-conditional operator.
        /// </summary>
        public SettingsViewModel(MainWindowViewModel mainWindowViewModel, ILogger logger = null)
        {
            this.logger = logger;
            mainWindowViewModel.SettingsViewModel = this;
            this.mainWindowViewModel = mainWindowViewModel;
            this.mainWindowViewModel.PropertyChanged += MainWindowViewModelOnPropertyChanged;
            WireCommands();

            // Only the DeeskManager and AdapterDevice present now are subscribed here; later
            // replacements are subscribed in MainWindowViewModelOnPropertyChanged.
            if (DeeskManager != null)
                DeeskManager.PropertyChanged += DeeskManagerOnPropertyChanged;

            if (AdapterDevice != null)
                AdapterDevice.PropertyChanged += AdapterDeviceOnPropertyChanged;

            LoadSettingsFromDatabase();
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// False when there is no adapter device.
        /// </summary>
        public bool AdapterDeviceIsConnected => AdapterDevice?.IsConnected ?? false;

        /// <summary>
        /// The getter reads the cached field, but the setter does not change it: it only asks the
        /// device to switch units. The field and the stored setting follow when the device reports
        /// IsUnitCm in AdapterDeviceOnPropertyChanged.
        /// </summary>
        public bool UnitIsCm
        {
            get => unitIsCm;
            set
            {
                try
                {
                    logger?.ForContext(GetType()).Debug($"UnitIsCm = {value}");
                    SetUnitIsCm(value);
                }
                catch
                {
                    WindowManager.Instance.ShowMessageBox(Resources.StringCouldNotChangeHeightUnit);
                }
            }
        }

        public bool DeeskIsSupported => mainWindowViewModel.DeeskIsSupported;

        /// <summary>
        /// Setting the same goal again writes nothing; otherwise the database is written before the
        /// field, so a failing write leaves the old goal in place.
        /// </summary>
        public int CalorieDayGoal
        {
            get => calorieDayGoal;
            set
            {
                if (value == calorieDayGoal)
                    return;

                DatabaseModel.WriteSetting(DatabaseModel.CalorieGoalSettingName, value.ToString());
                calorieDayGoal = value;
                RaisePropertyChanged("CalorieDayGoal");
            }
        }

        /// <summary>
        /// The field holds inches and the getter converts it for display; with no adapter device
        /// the getter returns 0. The setter stores the value as given, so callers pass inches, as
        /// AdapterDeviceOnPropertyChanged does with MemoryPositionsInInch.
        /// </summary>
        public float SitPosition
        {
            get => AdapterDevice?.ToUnit(sitPosition) ?? 0;
            set
            {
                // Changes below 0.001 are treated as equal to avoid float noise rewriting the
                // setting.
                if (Math.Abs(value - sitPosition) < 0.001)
                    return;

                logger?.ForContext(GetType()).Debug($"Set sit position to {value} in");
                // Invariant culture keeps the decimal point independent of the user's locale,
                // matching the invariant parse in LoadSettingsFromDatabase.
                DatabaseModel.WriteSetting(DatabaseModel.SitPositionSettingName,
                    value.ToString(CultureInfo.InvariantCulture));
                sitPosition = value;
                RaisePropertyChanged("SitPosition");
            }
        }

        /// <summary>
        /// Same rules as SitPosition: inches stored, converted on read, 0 without a device.
        /// </summary>
        public float StandPosition
        {
            get => AdapterDevice?.ToUnit(standPosition) ?? 0;
            set
            {
                if (Math.Abs(value - standPosition) < 0.001)
                    return;

                logger?.ForContext(GetType()).Debug($"Set stand position to {value} in");
                DatabaseModel.WriteSetting(DatabaseModel.StandPositionSettingName,
                    value.ToString(CultureInfo.InvariantCulture));
                standPosition = value;
                RaisePropertyChanged("StandPosition");
            }
        }

        /// <summary>
        /// Turning it on goes through a confirmation dialog and may end with no change; turning it
        /// off takes effect directly. Either way the backing field only changes inside
        /// SetAutomaticMovement.
        /// </summary>
        public bool IsAutomaticMoving
        {
            get => isAutomaticMoving;
            set
            {
                if (value == true)
                {
                    EnableAutomaticMovementAndShowWarning();
                }
                else
                {
                    SetAutomaticMovement(false);
                }
            }
        }

        /// <summary>
        /// Each hotkey setter registers the new combination with the WindowManager, stores modifier
        /// and key as separate settings, and only then replaces the field and notifies. The name
        /// string passed to SetHotKey identifies which action the key triggers.
        /// </summary>
        public HotKey MoveDownHotKey
        {
            get => moveDownHotKey;
            set
            {
                if (value == moveDownHotKey)
                    return;

                WindowManager.Instance.SetHotKey("MoveDown", value.ModifiersId, value.KeyId);
                DatabaseModel.WriteSetting(DatabaseModel.MoveDownHotKeyModifierSettingName, value.ModifiersId.ToString());
                DatabaseModel.WriteSetting(DatabaseModel.MoveDownHotKeySettingName, value.KeyId.ToString());
                moveDownHotKey = value;
                RaisePropertyChanged("MoveDownHotKey");
            }
        }

        public HotKey MoveUpHotKey
        {
            get => moveUpHotKey;
            set
            {
                if (value == moveUpHotKey)
                    return;

                WindowManager.Instance.SetHotKey("MoveUp", value.ModifiersId, value.KeyId);
                DatabaseModel.WriteSetting(DatabaseModel.MoveUpHotKeyModifierSettingName, value.ModifiersId.ToString());
                DatabaseModel.WriteSetting(DatabaseModel.MoveUpHotKeySettingName, value.KeyId.ToString());
                moveUpHotKey = value;
                RaisePropertyChanged("MoveUpHotKey");
            }
        }

        public HotKey MoveToSitPositionHotKey
        {
            get => moveToSitPositionHotKey;
            set
            {
                if (value == moveToSitPositionHotKey)
                    return;

                WindowManager.Instance.SetHotKey("MoveToSitPosition", value.ModifiersId, value.KeyId);
                DatabaseModel.WriteSetting(DatabaseModel.MoveToSitPositionHotKeyModifierSettingName,
                    value.ModifiersId.ToString());
                DatabaseModel.WriteSetting(DatabaseModel.MoveToSitPositionHotKeySettingName, value.KeyId.ToString());
                moveToSitPositionHotKey = value;
                RaisePropertyChanged("MoveToSitPositionHotKey");
            }
        }

        public HotKey MoveToStandPositionHotKey
        {
            get => moveToStandPositionHotKey;
            set
            {
                if (value == moveToStandPositionHotKey)
                    return;

                WindowManager.Instance.SetHotKey("MoveToStandPosition", value.ModifiersId, value.KeyId);
                DatabaseModel.WriteSetting(DatabaseModel.MoveToStandPositionHotKeyModifierSettingName,
                    value.ModifiersId.ToString());
                DatabaseModel.WriteSetting(DatabaseModel.MoveToStandPositionHotKeySettingName, value.KeyId.ToString());
                moveToStandPositionHotKey = value;
                RaisePropertyChanged("MoveToStandPositionHotKey");
            }
        }

        /// <summary>
        /// The getter reports false whenever Deesk is not supported, while the setter compares
        /// against the raw field, so the stored login state survives a switch to an unsupported
        /// device. DeeskUserLoggedOut is derived from this value, hence both notifications.
        /// </summary>
        public bool DeeskUserLoggedIn
        {
            get => deeskUserLoggedIn && DeeskIsSupported;
            set
            {
                if (value == deeskUserLoggedIn)
                    return;

                deeskUserLoggedIn = value;
                RaisePropertyChanged("DeeskUserLoggedIn");
                RaisePropertyChanged("DeeskUserLoggedOut");
            }
        }

        /// <summary>
        /// Not simply the negation of DeeskUserLoggedIn: with Deesk unsupported, both report false.
        /// </summary>
        public bool DeeskUserLoggedOut => !DeeskUserLoggedIn && DeeskIsSupported;

        public string DeeskUser
        {
            get => deeskUser;
            set
            {
                if (value == deeskUser)
                    return;

                deeskUser = value;
                RaisePropertyChanged("DeeskUser");
            }
        }

        /// <summary>
        /// &amp;&amp; binds tighter than ||, so this is true with no device, with a disconnected
        /// device, or with a connected one whose selected option differs from the option the main
        /// view model is using.
        /// </summary>
        public bool ConnectionButtonIsEnabled =>
            AdapterDevice == null || !AdapterDevice.IsConnected || AdapterDevice.IsConnected &&
            mainWindowViewModel.SelectedConnectionOption != SelectedConnectionOption;

        #endregion

        #region Commands

        public ICommand SaveSitPositionCommand { get; private set; }
        public ICommand SaveStandPositionCommand { get; private set; }
        public ICommand ConnectCommand { get; private set; }
        public ICommand ResetConfigCommand { get; private set; }
        public ICommand ShowDeeskLoginControlCommand { get; private set; }
        public ICommand DeeskLogoutCommand { get; private set; }
        public ICommand GetAvailableConnectionOptionsCommand { get; private set; }

        #endregion

        /// <summary>
        /// Set to true only by WritePropertiesToControlBox after the adapter cable accepted
        /// automatic movement.
        /// </summary>
        public bool AutomaticMovementSettingIsVisible
        {
            get => automaticMovementSettingIsVisible;
            set
            {
                if (value == automaticMovementSettingIsVisible)
                    return;

                automaticMovementSettingIsVisible = value;
                RaisePropertyChanged("AutomaticMovementSettingIsVisible");
            }
        }

        #region Non-Public Properties

        private DatabaseModel DatabaseModel => mainWindowViewModel.DatabaseModel;

        private SessionModel SessionModel => mainWindowViewModel.SessionModel;

        /// <summary>
        /// Writes go to the main view model, which owns the device; only ResetConfig assigns it
        /// from here.
        /// </summary>
        public IAdapterDevice AdapterDevice
        {
            get => mainWindowViewModel.AdapterDevice;
            private set => mainWindowViewModel.AdapterDevice = value;
        }

        private LoginViewModel LoginViewModel => mainWindowViewModel.LoginViewModel;

        private DeeskManager DeeskManager => mainWindowViewModel.DeeskManager;

        /// <summary>
        /// Both unit labels follow the cached unitIsCm field, so they change when the device
        /// reports IsUnitCm, not when UnitIsCm is set.
        /// </summary>
        public string LengthUnitLc => unitIsCm ? "cm" : "inch";

        public string LengthUnitUc => unitIsCm ? "CM" : "INCH";

        public string WeightUnitLc => IsWeightInKg ? "kg" : "lbs";

        /// <summary>
        /// SessionModel.Threshold is kept in inches. The setter converts the entered value with
        /// ToInch, so with cm active an entry of 100 becomes 39.4 in; the setter needs a
        /// SessionModel, whereas the getter falls back to 0.
        /// </summary>
        public float Threshold
        {
            get => AdapterDevice?.ToUnit(SessionModel?.Threshold ?? 0) ?? 0;
            set
            {
                var valueInInch = ToInch(value);
                if (Math.Abs(valueInInch - SessionModel.Threshold) < 0.001)
                    return;

                logger?.ForContext(GetType()).Debug($"Set threshold to {valueInInch} in");
                SessionModel.Threshold = valueInInch;
                RaisePropertyChanged("Threshold");
            }
        }

        /// <summary>
        /// Weight and MaxWeight are computed from this flag, so they are notified together with the
        /// unit label.
        /// </summary>
        public bool IsWeightInKg
        {
            get => isWeightInKg;
            set
            {
                if (value == isWeightInKg)
                    return;

                DatabaseModel.WriteSetting(DatabaseModel.IsWeightInKgSettingName, value.ToString());
                isWeightInKg = value;
                RaisePropertyChanged("IsWeightInKg");
                RaisePropertyChanged("WeightUnitLc");
                RaisePropertyChanged("Weight");
                RaisePropertyChanged("MaxWeight");
            }
        }

        /// <summary>
        /// 440 is 200 multiplied by 2.2, the same factor Weight uses, so both units allow the same
        /// limit.
        /// </summary>
        public int MaxWeight => IsWeightInKg ? 200 : 440;

        /// <summary>
        /// SessionModel.Weight is kept in pounds; in kg mode the getter divides by 2.2 and rounds.
        /// Example: 154 stored reads as 70 kg, and entering 71 kg stores round(156.2) = 156, which
        /// reads back as round(70.9) = 71. Without a SessionModel the getter returns 1 and the
        /// setter cannot be used.
        /// </summary>
        public int Weight
        {
            get
            {
                if (SessionModel == null)
                    return 1;

                return IsWeightInKg ? (int) Math.Round(SessionModel.Weight / 2.2) : SessionModel.Weight;
            }
            set
            {
                var newValue = value;
                if (IsWeightInKg)
                {
                    newValue = (int) Math.Round(newValue * 2.2);
                }

                if (newValue == SessionModel.Weight)
                    return;

                SessionModel.Weight = newValue;
                RaisePropertyChanged("Weight");
                // CaloriesPerHour is derived from session values, so it is notified here as well.
                RaisePropertyChanged("CaloriesPerHour");
            }
        }

        /// <summary>
        /// Getter falls back to 1 without a SessionModel; the setter requires one.
        /// </summary>
        public int StandUpPerHour
        {
            get => SessionModel?.StandUpPerHour ?? 1;
            set
            {
                if (value == SessionModel.StandUpPerHour)
                    return;

                SessionModel.StandUpPerHour = value;
                RaisePropertyChanged("StandUpPerHour");
            }
        }

        public int StandTimePerHour
        {
            get => SessionModel?.StandTimePerHour ?? 1;
            set
            {
                if (value == SessionModel.StandTimePerHour)
                    return;

                SessionModel.StandTimePerHour = value;
                RaisePropertyChanged("StandTimePerHour");
                RaisePropertyChanged("CaloriesPerHour");
            }
        }

        /// <summary>
        /// Calorie rate per minute times standing minutes per hour; the cast to int drops any
        /// fraction, and with no SessionModel the result is 0.
        /// </summary>
        public int CaloriesPerHour => SessionModel != null
            ? (int) (SessionModel.CalorieConsumptionPerMinute * StandTimePerHour)
            : 0;

        public bool ShowSitStandMessages
        {
            get => showSitStandMessages;
            set
            {
                if (value == showSitStandMessages)
                    return;

                DatabaseModel.WriteSetting(DatabaseModel.ShowSitStandMessagesSettingName, value.ToString());
                showSitStandMessages = value;
                RaisePropertyChanged("ShowSitStandMessages");
            }
        }

        /// <summary>
        /// SequenceEqual compares contents, so a new list with the same entries in the same order
        /// is ignored; value must not be null.
        /// </summary>
        public List<string> ConnectionOptions
        {
            get => connectionOptions;
            private set
            {
                if (connectionOptions.SequenceEqual(value))
                    return;

                connectionOptions = value;
                RaisePropertyChanged("ConnectionOptions");
            }
        }

        /// <summary>
        /// ConnectionButtonIsEnabled depends on this selection, so it is notified too.
        /// </summary>
        public string SelectedConnectionOption
        {
            get => selectedConnectionOption;
            set
            {
                if (value == selectedConnectionOption)
                    return;

                selectedConnectionOption = value;
                RaisePropertyChanged("SelectedConnectionOption");
                RaisePropertyChanged("ConnectionButtonIsEnabled");
            }
        }

        /// <summary>
        /// Shows "change" only while a device is connected; with no device or a disconnected one it
        /// shows "connect".
        /// </summary>
        public string ConnectButtonText =>
            AdapterDevice != null ? (AdapterDevice.IsConnected ? Resources.StringChange : Resources.StringConnect) : Resources.StringConnect;

        /// <summary>
        /// Not cached: every read and write asks the platform layer through a new PlatformFetcher.
        /// When the platform refuses for lack of rights, the user is told and no change
        /// notification is raised.
        /// </summary>
        public bool AutoStartEnabled
        {
            get
            {
                IBaseFunctionality platformUnique = new PlatformFetcher().FetchPlatformUnique;
                return platformUnique.GetAutoStartEnabled();
            }
            set
            {
                IBaseFunctionality platformUnique = new PlatformFetcher().FetchPlatformUnique;
                try
                {
                    platformUnique.SetAutoStartEnabled(value);
                    RaisePropertyChanged("AutoStartEnabled");
                }
                catch (UnauthorizedAccessException)
                {
                    WindowManager.Instance.ShowMessageBox(Resources.ErrorNoAdminRights);
                }
            }
        }

        /// <summary>
        /// Enabling needs the user to confirm a warning. Cancelling that warning, like passing
        /// false, takes the else branch and writes false to the device and database. In both
        /// branches the device is set before the database and the field, so a device failure leaves
        /// everything unchanged and only shows a message.
        /// </summary>
        public bool KeepAwake
        {
            get => keepAwake;
            set
            {
                if (value &&
                    WindowManager.Instance.ShowOkCancelMessageBox(Resources.StringKeepDeskAwakeWarningHeader,
                        Resources.StringKeepDeskAwakeWarning))
                {
                    try
                    {
                        AdapterDevice.ControlBoxKeepAwakeIsEnabled = true;
                        DatabaseModel.WriteSetting(DatabaseModel.KeepAwakeSettingName, true.ToString());
                        keepAwake = true;
                        RaisePropertyChanged("KeepAwake");
                    }
                    catch
                    {
                        WindowManager.Instance.ShowMessageBox(Resources.StringCouldNotSaveEnergySetting);
                    }
                }
                else
                {
                    try
                    {
                        AdapterDevice.ControlBoxKeepAwakeIsEnabled = false;
                        DatabaseModel.WriteSetting(DatabaseModel.KeepAwakeSettingName, false.ToString());
                        keepAwake = false;
                        RaisePropertyChanged("KeepAwake");
                    }
                    catch
                    {
                        WindowManager.Instance.ShowMessageBox(Resources.StringCouldNotSaveEnergySetting);
                    }
                }
            }
        }

        /// <summary>
        /// Getter falls back to 1 without a SessionModel; the setter requires one.
        /// </summary>
        public int IdleTime
        {
            get => SessionModel?.IdleTime ?? 1;
            set
            {
                if (value == SessionModel.IdleTime)
                    return;

                SessionModel.IdleTime = value;
                RaisePropertyChanged("IdleTime");
            }
        }

        /// <summary>
        /// Always notifies, even for an unchanged value; WritePropertiesToControlBox sets it
        /// through this property only at the end of a successful write.
        /// </summary>
        public bool PropertiesAreWrittenToControlBox
        {
            get => propertiesAreWrittenToControlBox;
            set
            {
                propertiesAreWrittenToControlBox = value;
                RaisePropertyChanged("PropertiesAreWrittenToControlBox");
            }
        }

        #endregion

        /// <summary>
        /// Event handler method for mainWindowViewModel.PropertyChanged.
        /// </summary>
        private void MainWindowViewModelOnPropertyChanged(object sender, PropertyChangedEventArgs eventArgs)
        {
            // Names not listed here are ignored.
            switch (eventArgs.PropertyName)
            {
                case "DeeskManager":
                    if (DeeskManager != null)
                        DeeskManager.PropertyChanged += DeeskManagerOnPropertyChanged;
                    break;

                // DeeskIsSupported is read from the main view model and may differ for the new
                // device, so all three Deesk-dependent properties are refreshed.
                case "AdapterDevice":
                    RaisePropertyChanged("DeeskIsSupported");
                    RaisePropertyChanged("DeeskUserLoggedIn");
                    RaisePropertyChanged("DeeskUserLoggedOut");

                    if (AdapterDevice != null)
                        AdapterDevice.PropertyChanged += AdapterDeviceOnPropertyChanged;
                    break;

                // Every session-based property reads through the new SessionModel, so all of them
                // are re-announced.
                case "SessionModel":
                    UpdateSessionProperties();
                    break;
            }
        }

        private void AdapterDeviceOnPropertyChanged(object sender, PropertyChangedEventArgs eventArgs)
        {
            switch (eventArgs.PropertyName)
            {
                // SelectedConnectionOption itself does not change here; it is raised so bound
                // views re-read it along with the connection-dependent texts.
                case "IsConnected":
                    RaisePropertyChanged("SelectedConnectionOption");
                    RaisePropertyChanged("ConnectButtonText");
                    RaisePropertyChanged("AdapterDeviceIsConnected");
                    break;

                // The device reports the unit as a nullable bool; null means no answer yet and is
                // ignored. A real value is persisted and cached, which is how the UnitIsCm setter
                // takes effect.
                case "IsUnitCm":
                    if (AdapterDevice.IsUnitCm == null)
                        return;

                    DatabaseModel.WriteSetting(DatabaseModel.IsHeightInCmSettingName,
                        AdapterDevice.IsUnitCm.ToString());
                    unitIsCm = (bool) AdapterDevice.IsUnitCm;
                    RaisePropertyChanged("UnitIsCm");
                    UpdateUiUnits();
                    break;

                // Index 0 is the sit position and index 1 the stand position, both in inches;
                // going through the setters also persists them to the database.
                case "MemoryPositionsInInch":
                    logger?.ForContext(GetType())
                        .Debug(
                            $"Get memory positions from adapter device = ({AdapterDevice.MemoryPositionsInInch[0]} in, {AdapterDevice.MemoryPositionsInInch[1]} in)");

                    SitPosition = AdapterDevice.MemoryPositionsInInch[0];
                    StandPosition = AdapterDevice.MemoryPositionsInInch[1];
                    UpdateUiUnits();
                    break;

                // Any other device property is relayed under the same name, so bindings to
                // same-named properties here are refreshed.
                default:
                    RaisePropertyChanged(eventArgs.PropertyName);
                    break;
            }
        }

        private void DeeskManagerOnPropertyChanged(object sender, PropertyChangedEventArgs eventArgs)
        {
            // Only JsonWebToken is handled: a non-empty token means logged in, with the user name
            // taken from the login form's e-mail; an empty or null token clears both.
            switch (eventArgs.PropertyName)
            {
                case "JsonWebToken":
                    if (!string.IsNullOrEmpty(DeeskManager.JsonWebToken))
                    {
                        DeeskUserLoggedIn = true;
                        DeeskUser = LoginViewModel.Email;
                    }
                    else
                    {
                        DeeskUserLoggedIn = false;
                        DeeskUser = string.Empty;
                    }
                    break;
            }
        }

        /// <summary>
        /// Ensures the entered settings are written into the connected control box.
        /// </summary>
        /// <param name="fromNewDataSource">True if the application starts/reconnects with a new adapter device/data source location.</param>
        public async Task WritePropertiesToControlBox(bool fromNewDataSource)
        {
            // Set through the field so no notification is raised yet; the property is set to true
            // at the end only when no step failed. AdapterDevice must not be null here.
            propertiesAreWrittenToControlBox = false;
            bool writingFailed = false;

            // This is an exact type match, so a subclass of SeldeliaAdapterCable takes the generic
            // branch below and does not get the config-mode sequence.
            if (AdapterDevice.GetType() == typeof(SeldeliaAdapterCable))
            {
                // For this cable, settings are written inside a config-mode session: wake the box,
                // enter config mode, request its serial number and its offset and pitch values for
                // both units with 20 ms pauses, write keep-awake and automatic movement, leave
                // config mode, wait 250 ms, then request the display parameters. Any failure skips
                // the remaining steps and marks the write as failed.
                var seldeliaAdapterCable = (SeldeliaAdapterCable) AdapterDevice;

                try
                {
                    await seldeliaAdapterCable.WakeUpControlBox();
                    await seldeliaAdapterCable.StartConfigMode();
                    await seldeliaAdapterCable.RequestControlBoxSerialNumber();
                    await Task.Delay(20);

                    seldeliaAdapterCable.GetOffsetForCm();
                    await Task.Delay(20);

                    seldeliaAdapterCable.GetPitchForCm();
                    await Task.Delay(20);

                    seldeliaAdapterCable.GetOffsetForInch();
                    await Task.Delay(20);

                    seldeliaAdapterCable.GetPitchForInch();
                    await Task.Delay(20);
                    
                    await seldeliaAdapterCable.SetKeepControlBoxAwake(KeepAwake);

                    if (isAutomaticMoving)
                    {
                        await seldeliaAdapterCable.EnableAutomaticMovement();
                        AutomaticMovementSettingIsVisible = true;
                    }
                    else
                    {
                        await seldeliaAdapterCable.DisableAutomaticMovement();
                    }

                    await seldeliaAdapterCable.StopConfigMode();
                    await Task.Delay(250);
                    await seldeliaAdapterCable.RequestDisplayParameter();
                }
                catch
                {
                    WindowManager.Instance.ShowMessageBox(Resources.StringCouldNotWriteParameter);
                    writingFailed = true;
                }
            }
            else
            {
                // Other device types take the cached values directly through their properties;
                // exceptions here are not caught and leave the method.
                AdapterDevice.ControlBoxKeepAwakeIsEnabled = keepAwake;
                AdapterDevice.IsAutomaticMoving = isAutomaticMoving;
                AdapterDevice.IsUnitCm = unitIsCm;
            }

            // A new data source means the box's own memory positions are taken as given and only
            // the threshold is derived from them; otherwise the positions stored in the database
            // are written to the box.
            if (fromNewDataSource)
            {
                try
                {
                    var memoryPositions = await AdapterDevice.ReadMemoryPositionsInInch();
                    short i = 0;
                    foreach (var memoryPosition in memoryPositions)
                    {
                        logger?.ForContext(GetType()).Debug($"Memory position {++i}: {memoryPosition} in");
                    }

                    // Threshold is the midpoint of sit (index 0) and stand (index 1): 28 in and 44
                    // in give 28 + 16 / 2 = 36 in. It is converted to display units here because
                    // the Threshold setter converts back to inches with ToInch.
                    var threshold = memoryPositions[0] + (memoryPositions[1] - memoryPositions[0]) / 2;
                    logger?.ForContext(GetType()).Debug($"Calculated threshold: {threshold} in");
                    Threshold = AdapterDevice.ToUnit(threshold);
                }
                catch (Exception exception)
                {
                    // A read failure is only logged and does not mark the write as failed.
                    logger?.ForContext(GetType())
                        .Error(exception, "Could not read memory positions from the control box.");
                }
            }
            else
            {
                try
                {
                    // Slot 0 receives the sit position and slot 1 the stand position; each is
                    // converted from inches to a motor position by the device. The two writes are
                    // tried separately, so one failing does not skip the other.
                    var motorPosition = AdapterDevice.ConvertToMotorPosition(sitPositionFromDataBase);
                    logger?.ForContext(GetType())
                        .Debug(
                            $"Write sit position from data source to control box: {sitPositionFromDataBase} in");
                    await AdapterDevice.WriteMemoryPosition(0, 0, motorPosition);
                }
                catch
                {
                    WindowManager.Instance.ShowMessageBox(Resources.StringCouldNotSaveSitPosition);
                    writingFailed = true;
                }

                try
                {
                    var motorPosition = AdapterDevice.ConvertToMotorPosition(standPositionFromDataBase);
                    await AdapterDevice.WriteMemoryPosition(0, 1, motorPosition);
                }
                catch
                {
                    WindowManager.Instance.ShowMessageBox(Resources.StringCouldNotSaveStandPosition);
                    writingFailed = true;
                }
            }

            // Only a complete write raises PropertiesAreWrittenToControlBox, which also notifies
            // listeners.
            if (!writingFailed)
                PropertiesAreWrittenToControlBox = true;
        }
        #region Private Methods

        private void WireCommands()
        {
            // Commands are created once, here in the constructor, before any property can be
            // bound.
            SaveSitPositionCommand = new RelayAsyncCommand(SaveSitPosition);
            SaveStandPositionCommand = new RelayAsyncCommand(SaveStandPosition);
            ResetConfigCommand = new RelayCommand(async () => await ResetConfig());
            ShowDeeskLoginControlCommand =
                new RelayCommand(() => mainWindowViewModel.DeeskLoginControlIsVisible = true);
            // Checks out of the desk with the stored e-mail, then clears the token; the
            // JsonWebToken handler above reacts to that if DeeskManager reports the change.
            // Automatic login is switched off so the next start asks again.
            DeeskLogoutCommand = new RelayCommand(async () =>
            {
                await DeeskManager.CheckOutFromDesk(mainWindowViewModel.DeeskDeskSerialNumber,
                    DatabaseModel.ReadSetting(DatabaseModel.DeeskUserEmailSettingName));
                DeeskManager.JsonWebToken = string.Empty;
                mainWindowViewModel.DeeskAutomaticLogin = false;
                mainWindowViewModel.DeeskLoginFirstTimeIgnored = false;
            });
            // Refreshes the list and mirrors the selection the main view model is using, which
            // makes ConnectionButtonIsEnabled false again while connected.
            GetAvailableConnectionOptionsCommand = new RelayCommand(async () =>
            {
                ConnectionOptions = await mainWindowViewModel.GetAvailableConnectionOptions();
                SelectedConnectionOption = mainWindowViewModel.SelectedConnectionOption;
                RaisePropertyChanged("ConnectionButtonIsEnabled");
            });
            // Connect is available as the button is: without a connected device, or while the
            // selection differs from the option in use.
            ConnectCommand = new RelayCommand(ConnectAdapterDevice, () => ConnectionButtonIsEnabled);
        }

        /// <summary>
        /// With no connected device, the special option "AUTO" lets the main view model pick the
        /// preferred device; any other option initializes that device and then connects to it. With
        /// a connected device the main view model switches connections instead.
        /// </summary>
        public void ConnectAdapterDevice()
        {
            if (AdapterDevice == null || !AdapterDevice.IsConnected)
            {
                if (SelectedConnectionOption == "AUTO")
                {
                    mainWindowViewModel.ConnectPreferredAdapterDevice();
                }
                else
                {
                    mainWindowViewModel.InitializeAdapterDevice(SelectedConnectionOption);
                    mainWindowViewModel.EstablishConnection(SelectedConnectionOption);
                }
            }
            else
            {
                mainWindowViewModel.ChangeConnection(SelectedConnectionOption);
            }
        }

        /// <summary>
        /// Saves the box's current height into slot 0. Deesk is only updated when a token exists,
        /// with the height converted to centimeters and floored, for example 72.9 cm to 72, under
        /// Deesk index 1. As an async void method it catches its own failures and reports them to
        /// the user.
        /// </summary>
        private async void SaveSitPosition()
        {
            try
            {
                var sitPositionUnit = await AdapterDevice.SaveMemoryPosition(0);
                //deesk
                if (string.IsNullOrEmpty(DeeskManager.JsonWebToken))
                    return;

                double sitPostionCm = AdapterDevice.ConvertToCentimeter(sitPositionUnit);
                var sitPositionDeesk = new MemoryPosition
                {
                    Index = 1,
                    HeightInCentimeter = (int) Math.Floor(sitPostionCm)
                };
                await DeeskManager.SetMemoryPosition(sitPositionDeesk);
            }
            catch
            {
                WindowManager.Instance.ShowMessageBox(Resources.StringCouldNotSaveSitPosition);
            }
        }

        /// <summary>
        /// Same as SaveSitPosition for slot 1, which Deesk calls index 2.
        /// </summary>
        private async void SaveStandPosition()
        {
            try
            {
                var standPositionUnit = await AdapterDevice.SaveMemoryPosition(1);
                //deesk
                if (string.IsNullOrEmpty(DeeskManager.JsonWebToken))
                    return;

                double standPostionCm = AdapterDevice.ConvertToCentimeter(standPositionUnit);
                var standPositionDeesk = new MemoryPosition
                {
                    Index = 2,
                    HeightInCentimeter = (int) Math.Floor(standPostionCm)
                };
                await DeeskManager.SetMemoryPosition(standPositionDeesk);
            }
            catch
            {
                WindowManager.Instance.ShowMessageBox(Resources.StringCouldNotSaveStandPosition);
            }
        }

        /// <summary>
        /// Converts from the displayed unit to inches and rounds to one decimal: 100 cm gives 39.37
        /// and then 39.4; inch values are only rounded.
        /// </summary>
        private float ToInch(float value)
        {
            if (UnitIsCm)
            {
                value /= 2.54f;
            }

            return (float) Math.Round(value, 1);
        }

        /// <summary>
        /// Boolean settings are true only when the stored text equals "True", which is what
        /// bool.ToString writes; a missing or other value reads as false.
        /// </summary>
        public void LoadSettingsFromDatabase()
        {
            keepAwake = DatabaseModel.ReadSetting(DatabaseModel.KeepAwakeSettingName) == "True";
            RaisePropertyChanged("KeepAwake");
            isAutomaticMoving = DatabaseModel.ReadSetting(DatabaseModel.AutoMovementSettingName) == "True";
            RaisePropertyChanged("IsAutomaticMoving");
            unitIsCm = DatabaseModel.ReadSetting(DatabaseModel.IsHeightInCmSettingName) == "True";
            RaisePropertyChanged("UnitIsCm");
            isWeightInKg = DatabaseModel.ReadSetting(DatabaseModel.IsWeightInKgSettingName) == "True";
            RaisePropertyChanged("IsWeightInKg");
            showSitStandMessages = DatabaseModel.ReadSetting(DatabaseModel.ShowSitStandMessagesSettingName) == "True";
            RaisePropertyChanged("ShowSitStandMessages");

            // store data from database in temporary fields to write them to the control box on start
            float.TryParse(DatabaseModel.ReadSetting(DatabaseModel.SitPositionSettingName), NumberStyles.Float,
                CultureInfo.InvariantCulture, out var sitPositionFloat);
            logger?.ForContext(GetType())
                .Debug($"Sit position from data source: {sitPositionFloat} in");
            sitPositionFromDataBase = sitPositionFloat;

            float.TryParse(DatabaseModel.ReadSetting(DatabaseModel.StandPositionSettingName), NumberStyles.Float,
                CultureInfo.InvariantCulture, out var standPositionFloat);
            standPositionFromDataBase = standPositionFloat;

            // A missing or unparsable goal becomes 0, replacing the field's starting value of 80.
            int.TryParse(DatabaseModel.ReadSetting(DatabaseModel.CalorieGoalSettingName), out int calorieGoal);
            calorieDayGoal = calorieGoal;
            RaisePropertyChanged("CalorieDayGoal");

            IBaseFunctionality platformUnique = new PlatformFetcher().FetchPlatformUnique;

            // keyId and modifierId are reused for all four hotkeys; TryParse always assigns its
            // out value, 0 on failure, so nothing carries over from the previous pair. The display
            // text comes from the platform layer.
            int.TryParse(DatabaseModel.ReadSetting(DatabaseModel.MoveDownHotKeySettingName), out int keyId);
            int.TryParse(DatabaseModel.ReadSetting(DatabaseModel.MoveDownHotKeyModifierSettingName), out int modifierId);
            moveDownHotKey = new HotKey(keyId, modifierId, platformUnique.GetHotKeyText(modifierId, keyId));
            RaisePropertyChanged("MoveDownHotKey");

            int.TryParse(DatabaseModel.ReadSetting(DatabaseModel.MoveUpHotKeySettingName), out keyId);
            int.TryParse(DatabaseModel.ReadSetting(DatabaseModel.MoveUpHotKeyModifierSettingName), out modifierId);
            moveUpHotKey = new HotKey(keyId, modifierId, platformUnique.GetHotKeyText(modifierId, keyId));
            RaisePropertyChanged("MoveUpHotKey");

            int.TryParse(DatabaseModel.ReadSetting(DatabaseModel.MoveToSitPositionHotKeySettingName), out keyId);
            int.TryParse(DatabaseModel.ReadSetting(DatabaseModel.MoveToSitPositionHotKeyModifierSettingName),
                out modifierId);
            moveToSitPositionHotKey = new HotKey(keyId, modifierId, platformUnique.GetHotKeyText(modifierId, keyId));
            RaisePropertyChanged("MoveToSitPositionHotKey");

            int.TryParse(DatabaseModel.ReadSetting(DatabaseModel.MoveToStandPositionHotKeySettingName), out keyId);
            int.TryParse(DatabaseModel.ReadSetting(DatabaseModel.MoveToStandPositionHotKeyModifierSettingName),
                out modifierId);
            moveToStandPositionHotKey = new HotKey(keyId, modifierId, platformUnique.GetHotKeyText(modifierId, keyId));
            RaisePropertyChanged("MoveToStandPositionHotKey");

            // Session properties are not stored by this method but are re-announced so bindings
            // read the current SessionModel.
            UpdateSessionProperties();
        }

        /// <summary>
        /// All of these read through SessionModel, so they are raised together whenever it or the
        /// stored settings change.
        /// </summary>
        private void UpdateSessionProperties()
        {
            RaisePropertyChanged("Threshold");
            RaisePropertyChanged("Weight");
            RaisePropertyChanged("StandUpPerHour");
            RaisePropertyChanged("IdleTime");
            RaisePropertyChanged("StandTimePerHour");
            RaisePropertyChanged("CaloriesPerHour");
        }

        private void EnableAutomaticMovementAndShowWarning()
        {
            // Only confirmation of the warning enables the feature; cancelling leaves the setting
            // as it was.
            if (WindowManager.Instance.ShowOkCancelMessageBox(Resources.StringSitStandOneClickWarningHeader,
                Resources.StringSitStandOneClickWarning))
            {
                SetAutomaticMovement(true);
            }
        }

        private void SetAutomaticMovement(bool isEnabled)
        {
            try
            {
                // Unchanged requests return early, so no device or database write happens. The
                // device is changed before the database and field, so a device failure leaves both
                // untouched.
                if (isEnabled == isAutomaticMoving)
                    return;

                AdapterDevice.IsAutomaticMoving = isEnabled;
                DatabaseModel.WriteSetting(DatabaseModel.AutoMovementSettingName, isEnabled.ToString());
                isAutomaticMoving = isEnabled;
                RaisePropertyChanged("IsAutomaticMoving");
            }
            catch
            {
                WindowManager.Instance.ShowMessageBox(Resources.StringCouldNotSaveAutomaticMovement);
            }
        }

        /// <summary>
        /// Only forwards the request to the device; the cached unit and stored setting change when
        /// the device reports IsUnitCm.
        /// </summary>
        private void SetUnitIsCm(bool unitIsInCm)
        {
            try
            {
                logger?.ForContext(GetType()).Debug($"SetUnitIsCm = {unitIsInCm}");
                AdapterDevice.SetUnitIsCm(unitIsInCm);
            }
            catch
            {
                WindowManager.Instance.ShowMessageBox(Resources.StringCouldNotChangeHeightUnit);
            }
        }

        /// <summary>
        /// Order matters: log out, write default settings, reload them, re-register hotkeys and
        /// push the defaults to the control box while the old device is still connected, then
        /// disconnect, stop the session and create a fresh automatically chosen device.
        /// </summary>
        private async Task ResetConfig()
        {
            DeeskLogoutCommand.Execute(null);
            DatabaseModel.WriteDefaults(true);
            LoadSettingsFromDatabase();
            WindowManager.Instance.RegisterHotKeys();
            await WritePropertiesToControlBox(false);
            AdapterDevice.Disconnect();
            SessionModel.Stop();

            AdapterDevice = mainWindowViewModel.CreateAdapterDevice(AdapterDeviceFactory.AdapterDeviceType.Auto);

            // The selection is cleared and everything is re-announced explicitly, since the
            // ConnectionOptions setter stays silent when the new list has the same entries.
            ConnectionOptions = await AdapterDevice.GetConnectionOptions();
            SelectedConnectionOption = null;
            RaisePropertyChanged("ConnectionOptions");
            RaisePropertyChanged("SelectedConnectionOption");
            RaisePropertyChanged("ConnectButtonText");
            RaisePropertyChanged("AdapterDeviceIsConnected");
            UpdateUiUnits();
        }

        /// <summary>
        /// These values depend on the length unit, so they are refreshed together after a unit or
        /// position change.
        /// </summary>
        private void UpdateUiUnits()
        {
            RaisePropertyChanged("SitPosition");
            RaisePropertyChanged("StandPosition");
            RaisePropertyChanged("Threshold");
            RaisePropertyChanged("LengthUnitLc");
            RaisePropertyChanged("LengthUnitUc");
        }

        private readonly ILogger logger;
        private readonly MainWindowViewModel mainWindowViewModel;
        private bool automaticMovementSettingIsVisible;
        private string deeskUser;
        private bool deeskUserLoggedIn;
        private bool isAutomaticMoving;
        private bool keepAwake;
        private bool propertiesAreWrittenToControlBox;
        private string selectedConnectionOption;
        /// <summary>
        /// Sit and stand positions in inches, as last reported by the device or set through the
        /// properties.
        /// </summary>
        private float sitPosition;
        /// <summary>
        /// Positions read from the database, in inches, kept only for writing to the control box.
        /// </summary>
        private float sitPositionFromDataBase;
        private float standPosition;
        private float standPositionFromDataBase;

        #endregion
    }
}
