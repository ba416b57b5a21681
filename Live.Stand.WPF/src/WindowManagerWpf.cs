/*
 * WPF implementation of the window manager. It keeps the app's view models as static singletons,
 * most created lazily, and it shows message boxes, balloons and the main window and switches the
 * tray icon for the connection state. Its other role is global hot keys that drive the desk.
 * ReadyHotKeyManager must run once the main window exists, because it creates the hot key manager
 * and the timed-drive timer that the hot key methods use. A press starts a drive and arms a 1010
 * ms one-shot timer; repeated presses restart it, and key-up or the timeout ends the drive, with
 * the shared firstDrive flag telling a new drive from a continuing one.
 */
#region
using System;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Threading;
using BondTech.HotKeyManagement.WPF._4;
using Hardcodet.Wpf.TaskbarNotification;
using Live.Stand.ViewModel.Managers;
using Live.Stand.ViewModel.ViewModels;
using Application = System.Windows.Application;
using Keys = BondTech.HotKeyManagement.WPF._4.Keys;
using MessageBox = System.Windows.MessageBox;
using ModifierKeys = System.Windows.Input.ModifierKeys;
using Timer = System.Timers.Timer;
#endregion

namespace Live.Stand.WPF
{
    public class WindowManagerWpf : WindowManager
    {
        /// <summary>
        /// Timeout for a hot-key drive: if no further press arrives within 1010 ms of the last one,
        /// the drive is ended.
        /// </summary>
        private const int TimerInterval = 1010;

        /// <summary>
        /// Set by ShowBalloon to the view model of the most recently shown balloon.
        /// CloseSitStandNotificationBalloon reads it.
        /// </summary>
        public static BalloonViewModel BalloonViewModel { get; private set; }

        /// <summary>
        /// Taken from the assembly that contains this class.
        /// </summary>
        public override Version Version => Assembly.GetExecutingAssembly().GetName().Version;

        private static MainWindowViewModel _mainWindowViewModel;
        public static MainWindowViewModel MainWindowViewModel
        {
            // Created on first read. Assigning replaces the instance, and a later read creates a
            // fresh one if null was assigned.
            get => _mainWindowViewModel ?? (_mainWindowViewModel = new MainWindowViewModel());
            set => _mainWindowViewModel = value;
        }

        private static MoveDeskViewModel _moveDeskViewModel;
        public static MoveDeskViewModel MoveDeskViewModel
        {
            get => _moveDeskViewModel ?? (_moveDeskViewModel = new MoveDeskViewModel());
            set => _moveDeskViewModel = value;
        }

        private static SettingsViewModel _settingsViewModel;
        public static SettingsViewModel SettingsViewModel
        {
            get => _settingsViewModel ?? (_settingsViewModel = new SettingsViewModel());
            set => _settingsViewModel = value;
        }

        /// <summary>
        /// Unlike the lazily created properties around it, this one and the agreement and login
        /// view models stay null until they are assigned.
        /// </summary>
        public static TrayIconViewModel TrayIconViewModel { get; set; }

        private static StatsViewModel _statsViewModel;
        public static StatsViewModel StatsViewModel
        {
            get => _statsViewModel ?? (_statsViewModel = new StatsViewModel());
            set => _statsViewModel = value;
        }

        public static AgreementViewModel AgreementViewModel { get; set; }

        public static LoginViewModel LoginViewModel { get; set; }

        /// <summary>
        /// Null until ReadyHotKeyManager runs, and every hot key method here dereferences it.
        /// </summary>
        private BondTech.HotKeyManagement.WPF._4.HotKeyManager hotKeyManager;

        /// <summary>
        /// Defaults are Ctrl+Shift with Up, Down, PageUp or PageDown. RegisterHotKeys replaces each
        /// one whose saved setting has both a non-zero modifier and a non-zero key; otherwise the
        /// default object stays in the field but is unregistered.
        /// </summary>
        private GlobalHotKey moveUp = new GlobalHotKey("MoveUp", ModifierKeys.Control | ModifierKeys.Shift, Keys.Up, true);
        private GlobalHotKey moveDown = new GlobalHotKey("MoveDown", ModifierKeys.Control | ModifierKeys.Shift, Keys.Down, true);
        private GlobalHotKey moveToStandPosition = new GlobalHotKey("MoveToStandPosition", ModifierKeys.Control | ModifierKeys.Shift, Keys.PageUp, true);
        private GlobalHotKey moveToSitPosition = new GlobalHotKey("MoveToSitPosition", ModifierKeys.Control | ModifierKeys.Shift, Keys.PageDown, true);
        /// <summary>
        /// Supplies the key-up event that ends a hot-key drive.
        /// </summary>
        private readonly GlobalKeyboardHook globalKeyboardHook = new GlobalKeyboardHook();
        /// <summary>
        /// True when no hot-key drive is running. Both drive kinds share it, so pressing any hot
        /// key during a drive only extends the running one. For example, MoveDown pressed during a
        /// MoveUp drive issues no downward move.
        /// </summary>
        private bool firstDrive = true;

        public override void RegisterHotKeys()
        {
            hotKeyManager.RemoveGlobalHotKey(moveUp);
            hotKeyManager.RemoveGlobalHotKey(moveDown);
            hotKeyManager.RemoveGlobalHotKey(moveToStandPosition);
            hotKeyManager.RemoveGlobalHotKey(moveToSitPosition);

            // May be null before the main window exists. In that case the settings text boxes are
            // left unchanged.
            var mainWindow = (MainWindow)Application.Current.MainWindow;

            // Example: a saved ModifiersId of 6 (Control|Shift in WPF's ModifierKeys) with a
            // non-zero KeyId registers that combination and copies its display text to the
            // settings control. A zero in either value leaves this action without a hot key.
            if (SettingsViewModel.MoveUpHotKey.ModifiersId != 0 && SettingsViewModel.MoveUpHotKey.KeyId != 0)
            {
                moveUp = new GlobalHotKey("MoveUp", (ModifierKeys)SettingsViewModel.MoveUpHotKey.ModifiersId, SettingsViewModel.MoveUpHotKey.KeyId);
                hotKeyManager.AddGlobalHotKey(moveUp);
                if (mainWindow != null)
                {
                    mainWindow.MySettingsControl.MoveUpHotKeyControl.Text = SettingsViewModel.MoveUpHotKey.Text;
                }
            }

            if (SettingsViewModel.MoveDownHotKey.ModifiersId != 0 && SettingsViewModel.MoveDownHotKey.KeyId != 0)
            {
                moveDown = new GlobalHotKey("MoveDown", (ModifierKeys)SettingsViewModel.MoveDownHotKey.ModifiersId, SettingsViewModel.MoveDownHotKey.KeyId);
                hotKeyManager.AddGlobalHotKey(moveDown);
                if (mainWindow != null)
                {
                    mainWindow.MySettingsControl.MoveDownHotKeyControl.Text = SettingsViewModel.MoveDownHotKey.Text;
                }
            }

            if (SettingsViewModel.MoveToStandPositionHotKey.ModifiersId != 0 && SettingsViewModel.MoveToStandPositionHotKey.KeyId != 0)
            {
                moveToStandPosition = new GlobalHotKey("MoveToStandPosition", (ModifierKeys)SettingsViewModel.MoveToStandPositionHotKey.ModifiersId, SettingsViewModel.MoveToStandPositionHotKey.KeyId);
                hotKeyManager.AddGlobalHotKey(moveToStandPosition);
                if (mainWindow != null)
                {
                    mainWindow.MySettingsControl.MoveToStandPositionHotKeyControl.Text = SettingsViewModel.MoveToStandPositionHotKey.Text;
                }
            }

            if (SettingsViewModel.MoveToSitPositionHotKey.ModifiersId != 0 && SettingsViewModel.MoveToSitPositionHotKey.KeyId != 0)
            {
                moveToSitPosition = new GlobalHotKey("MoveToSitPosition", (ModifierKeys)SettingsViewModel.MoveToSitPositionHotKey.ModifiersId, SettingsViewModel.MoveToSitPositionHotKey.KeyId);
                hotKeyManager.AddGlobalHotKey(moveToSitPosition);
                if (mainWindow != null)
                {
                    mainWindow.MySettingsControl.MoveToSitPositionHotKeyControl.Text = SettingsViewModel.MoveToSitPositionHotKey.Text;
                }
            }

            // Removed first, so a repeated call keeps a single subscription.
            hotKeyManager.GlobalHotKeyPressed -= hotKeyManager_GlobalHotKeyPressed;
            hotKeyManager.GlobalHotKeyPressed += hotKeyManager_GlobalHotKeyPressed;
        }

        /// <summary>
        /// Removes the four current keys but keeps the fields, so ReRegisterHotKeys can add the
        /// same objects back.
        /// </summary>
        public override void UnRegisterHotKeys()
        {
            hotKeyManager.RemoveGlobalHotKey(moveUp);
            hotKeyManager.RemoveGlobalHotKey(moveDown);
            hotKeyManager.RemoveGlobalHotKey(moveToStandPosition);
            hotKeyManager.RemoveGlobalHotKey(moveToSitPosition);
        }

        public override void ReRegisterHotKeys()
        {
            hotKeyManager.AddGlobalHotKey(moveUp);
            hotKeyManager.AddGlobalHotKey(moveDown);
            hotKeyManager.AddGlobalHotKey(moveToStandPosition);
            hotKeyManager.AddGlobalHotKey(moveToSitPosition);
        }

        public void ReadyHotKeyManager()
        {
            // The timed-drive timer is created before RegisterHotKeys subscribes the press
            // handler, because that handler's drive methods use the timer.
            hotKeyManager = new BondTech.HotKeyManagement.WPF._4.HotKeyManager(Application.Current.MainWindow)
            {
                SuppressException = true,
                HotKeyInUseWarning = ViewModel.Resources.Resources.StringHotKeyInUse,

            };
            RegisterTimedDriveTimer();
            RegisterHotKeys();
        }

        public override void ShowMessageBox(string text)
        {
            // Uses the localized error header as the caption.
            MessageBox.Show(text, ViewModel.Resources.Resources.ErrorWindowHeader);
        }

        public override void ShowMessageBox(string header, string text)
        {
            MessageBox.Show(text, header);
        }

        public override bool ShowOkCancelMessageBox(string header, string text)
        {
            // True only when the user picks OK. Cancel, or closing the box, returns false.
            if (MessageBox.Show(text, header, MessageBoxButton.OKCancel) == MessageBoxResult.OK)
            {
                return true;
            }

            return false;
        }

        public override void ShowWindow()
        {
            if (Application.Current.MainWindow != null)
            {
                Application.Current.MainWindow.Show();
                // Turning Topmost on and then off brings the window to the front without leaving
                // it above other windows.
                Application.Current.MainWindow.Topmost = true;
                Application.Current.MainWindow.Topmost = false;
            }

            // Cleared even when there is no main window to show.
            MainWindowViewModel.StartHidden = false;
        }

        public override async void CloseApp()
        {
            // First checks out the current desk under the stored user email. Shutdown is queued
            // only after that task completes.
            await MainWindowViewModel.DeeskManager.CheckOutFromDesk(
                MainWindowViewModel.DeeskDeskSerialNumber,
                MainWindowViewModel.DatabaseModel.ReadSetting(Core.DatabaseModel.DeeskUserEmailSettingName));

            // Shutdown is posted to the dispatcher so it runs on the UI thread, whichever thread
            // the await resumed on.
            if (Application.Current.Dispatcher != null) await Application.Current.Dispatcher.BeginInvoke(new Action(() => { Application.Current.Shutdown(); }));
        }

        /// <summary>
        /// balloonControl is the most recently shown balloon of any mode. drivingBalloonControl is
        /// the current StayOpen balloon, which CloseDrivingBalloonAsync closes.
        /// </summary>
        private BalloonControl balloonControl;
        private BalloonControl drivingBalloonControl;

        /// <summary>
        /// All the work is queued on the dispatcher, so callers on any thread return before the
        /// balloon appears.
        /// </summary>
        public override void ShowBalloon(BalloonViewModel balloonViewModel, int height = 160, int width = 280)
        {
            if (Application.Current.Dispatcher != null)
            {
                Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    BalloonViewModel = balloonViewModel;

                    Window mainWindow = Application.Current.MainWindow;

                    // TransformToDevice M11 and M22 are the scale factors, for example 1.25 at 120
                    // DPI. Dividing the working area by them converts device pixels into WPF
                    // units. If no composition target exists yet (the window has never been shown)
                    // they stay 1.0, as at 96 DPI.
                    var presentationSource = PresentationSource.FromVisual(mainWindow ?? throw new InvalidOperationException());
                    double dpiXDevice = 1.0, dpiYDevice = 1.0;
                    if (presentationSource?.CompositionTarget != null)
                    {
                        dpiXDevice = presentationSource.CompositionTarget.TransformToDevice.M11;
                        dpiYDevice = presentationSource.CompositionTarget.TransformToDevice.M22;
                    }

                    Screen screen = Screen.FromHandle(new System.Windows.Interop.WindowInteropHelper(mainWindow).Handle);

                    // Working area edges in WPF units. Example at 96 DPI with a 1920x1040 working
                    // area and the default 280x160 size: the balloon goes to Left 1640, Top 880,
                    // the bottom-right corner.
                    var screenWidth = screen.WorkingArea.Right / dpiXDevice;
                    var screenHeight = screen.WorkingArea.Bottom / dpiYDevice;

                    balloonControl = new BalloonControl
                    {
                        Height = height * dpiXDevice,
                        Width = width * dpiYDevice,
                    };

                    balloonControl.Left = screenWidth - balloonControl.Width;
                    balloonControl.Top = screenHeight - balloonControl.Height;

                    // If the visible main window overlaps that corner rectangle, the balloon moves
                    // to the window's left side, bottom-aligned with it but kept inside the
                    // working area. Continuing the example, a window at Left 1700 and Top 800, 200
                    // wide and 300 high, overlaps, so Left = 1700 - 280 = 1420 and Top = min(800 +
                    // 300 - 160, 880) = 880.
                    if (mainWindow.IsVisible && mainWindow.Left + mainWindow.ActualWidth > screenWidth - balloonControl.Width
                        && mainWindow.Left < screenWidth
                        && mainWindow.Top + mainWindow.ActualHeight > screenHeight - balloonControl.Height
                        && mainWindow.Top < screenHeight)
                    {
                        balloonControl.Left = mainWindow.Left - balloonControl.Width;
                        balloonControl.Top = Math.Min(mainWindow.Top + mainWindow.ActualHeight - balloonControl.Height,
                            screenHeight - balloonControl.Height);
                    }

                    balloonControl.Show();
                    balloonControl.Topmost = false;

                    // A StayOpen balloon closes and replaces the previous driving balloon.
                    // AutoClose balloons are only raised to topmost, and any other mode stays
                    // non-topmost.
                    if (BalloonViewModel.DisplayMode == BalloonViewModel.DisplayModes.StayOpen)
                    {
                        drivingBalloonControl?.Close();
                        drivingBalloonControl = balloonControl;
                        balloonControl.Topmost = true;
                    }
                    else if (BalloonViewModel.DisplayMode == BalloonViewModel.DisplayModes.AutoClose)
                    {
                        balloonControl.Topmost = true;
                    }
                }));
            }
        }

        public override void CloseSitStandNotificationBalloon()
        {
            // Acts only when the last shown balloon's mode is StayOpenAndWait, and closes
            // balloonControl, the most recently shown window. Invoke blocks the caller until the
            // close has run on the UI thread.
            if (BalloonViewModel != null && BalloonViewModel.DisplayMode == BalloonViewModel.DisplayModes.StayOpenAndWait)
            {
                if (Application.Current.Dispatcher != null)
                    Application.Current.Dispatcher.Invoke(() => { balloonControl.Close(); });
            }
        }

        public override async Task CloseDrivingBalloonAsync()
        {
            // The driving balloon is read on the dispatcher, behind a show that is still queued, and
            // before the delay, so the one open now is closed even if another balloon is shown
            // during the 1.5 s wait.
            var currentDrivingBalloon = await Application.Current.Dispatcher.InvokeAsync(() => drivingBalloonControl);
            await Task.Delay(1500);

            if (Application.Current.Dispatcher != null)
            {
                // On the UI thread the balloon is closed directly. From any other thread the close
                // is queued and awaited.
                if (Application.Current.Dispatcher.CheckAccess())
                {
                    currentDrivingBalloon?.Close();
                }
                else
                {
                    await Application.Current.Dispatcher.BeginInvoke(new Action(() => { currentDrivingBalloon?.Close(); }));
                }
            }
        }

        public override void SetConnectionStatus(bool connected)
        {
            try
            {
                // FindResource throws when the key is missing. The catch below keeps that failure,
                // and any other, from reaching the caller, and the icon stays as it was.
                var taskbarIcon = Application.Current.FindResource("TrayIcon") as TaskbarIcon;
                if (connected)
                {
                    if (taskbarIcon != null)
                    {
                        taskbarIcon.Icon = Properties.Resources.connectedIcon;
                    }
                }
                else
                {
                    if (taskbarIcon != null)
                    {
                        taskbarIcon.Icon = Properties.Resources.disconnectedIcon;
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Returns true only when a new non-zero combination was registered under name. If that
        /// registration fails, the old key is added back and false is returned. A zero modifier or
        /// key clears the action's hot key and also returns false. The old key is removed first, so
        /// the same combination can be chosen again.
        /// </summary>
        public override bool SetHotKey(string name, int modifierKey, int key)
        {
            GlobalHotKey oldKey = null;
            switch (name)
            {
                case "MoveDown":
                    oldKey = moveDown;
                    break;

                case "MoveUp":
                    oldKey = moveUp;
                    break;

                case "MoveToStandPosition":
                    oldKey = moveToStandPosition;
                    break;

                case "MoveToSitPosition":
                    oldKey = moveToSitPosition;
                    break;
            }

            hotKeyManager.RemoveGlobalHotKey(oldKey);
            if (modifierKey != 0 && key != 0)
            {
                var newKey = new GlobalHotKey(name, (ModifierKeys)modifierKey, key);
                if (!hotKeyManager.AddGlobalHotKey(newKey))
                {
                    hotKeyManager.AddGlobalHotKey(oldKey);
                    return false;
                }

                // The field changes only after a successful add, so a failed add leaves it on the
                // old key.
                switch (name)
                {
                    case "MoveDown":
                        moveDown = newKey;
                        break;

                    case "MoveUp":
                        moveUp = newKey;
                        break;

                    case "MoveToStandPosition":
                        moveToStandPosition = newKey;
                        break;

                    case "MoveToSitPosition":
                        moveToSitPosition = newKey;
                        break;

                    default:
                        break;
                }
            }
            else
            {
                // A null field here means the action has no hot key.
                switch (name)
                {
                    case "MoveDown":
                        moveDown = null;
                        break;

                    case "MoveUp":
                        moveUp = null;
                        break;

                    case "MoveToStandPosition":
                        moveToStandPosition = null;
                        break;

                    case "MoveToSitPosition":
                        moveToSitPosition = null;
                        break;
                }

                return false;
            }

            return true;
        }

        private System.Timers.Timer driveDelayTimer;

        public override void StartDriveDelayTimer()
        {
            // One-shot, 10 s. If StopDriveDelayTimer is not called within that time, the
            // desk-not-reacting message is shown. Each start creates a new timer and disposes an
            // earlier one.
            driveDelayTimer?.Dispose();
            driveDelayTimer = new Timer
            {
                Interval = 10000,
                AutoReset = false,
            };
            driveDelayTimer.Elapsed += (sender, e) => { ShowMessageBox(ViewModel.Resources.Resources.DeskDoesNotReactInTime); };
            driveDelayTimer.Start();
        }

        public override void StopDriveDelayTimer()
        {
            // Nothing to do when no timer was started, or when it already fired or was stopped.
            // Enabled turns false after a one-shot Elapsed.
            if (driveDelayTimer == null || !driveDelayTimer.Enabled)
            {
                return;
            }

            driveDelayTimer.Stop();
        }

        private System.Timers.Timer timedDriveTimer;
        /// <summary>
        /// The timeout delegate of the current drive, kept so the stop methods can unsubscribe
        /// exactly the delegate that was added.
        /// </summary>
        private ElapsedEventHandler timedTimeoutHandler;

        private void RegisterTimedDriveTimer()
        {
            // One-shot timer. Its interval is set on each press, and its Elapsed handler is
            // attached per drive rather than here.
            timedDriveTimer = new Timer
            {
                AutoReset = false,
            };
        }

        private void hotKeyManager_GlobalHotKeyPressed(object sender, GlobalHotKeyEventArgs e)
        {
            // Presses are ignored while the move buttons are disabled. Reading MoveDeskViewModel
            // here also creates it, so the _moveDeskViewModel field used by the lambdas and stop
            // methods is set.
            if (!MoveDeskViewModel.MoveDeskButtonsEnabled)
            {
                return;
            }

            switch (e.HotKey.Name)
            {
                case "MoveUp":
                    // Up and down go through StartOrUpdateTimedMovement. The position keys use the
                    // ToPosition variant, whose key-up stop can end the move with
                    // AutoEndMoveCommand.
                    StartOrUpdateTimedMovement(() => { _moveDeskViewModel.MoveUpwardsCommand.Execute(null); });
                    break;

                case "MoveDown":
                    StartOrUpdateTimedMovement(() => { _moveDeskViewModel.MoveDownwardsCommand.Execute(null); });
                    break;

                case "MoveToStandPosition":
                    StartOrUpdateTimedMovementToPosition(() => { _moveDeskViewModel.MoveToStandPositionCommand.Execute(null); });
                    break;

                case "MoveToSitPosition":
                    StartOrUpdateTimedMovementToPosition(() => { _moveDeskViewModel.MoveToSitPositionCommand.Execute(null); });
                    break;
            }
        }

        /// <summary>
        /// On the first press of a drive, it attaches the timeout and key-up handlers and issues
        /// the movement once. Later presses, while firstDrive is false, only set the interval and
        /// start the timer again. A stream of presses keeps the desk moving, and the timeout fires
        /// 1010 ms after the last one.
        /// </summary>
        private void StartOrUpdateTimedMovement(Action movement)
        {
            if (firstDrive)
            {
                timedTimeoutHandler = (sender, e) => { StopTimedDrive(); };
                timedDriveTimer.Elapsed += timedTimeoutHandler;
                globalKeyboardHook.KeyUp += StopTimedDrive;

                timedDriveTimer.Interval = TimerInterval;

                movement.Invoke();
            }
            else
            {
                timedDriveTimer.Interval = TimerInterval;
            }

            timedDriveTimer.Start();
            firstDrive = false;
        }

        /// <summary>
        /// Reached from key-up or from the timer's timeout. It detaches the handlers, ends the move
        /// and resets firstDrive, so the next press starts a new drive.
        /// </summary>
        private void StopTimedDrive()
        {
            timedDriveTimer.Stop();
            timedDriveTimer.Elapsed -= timedTimeoutHandler;
            globalKeyboardHook.KeyUp -= StopTimedDrive;
            // The timeout of a drive to a position ends here too, so its key-up handler goes as well.
            globalKeyboardHook.KeyUp -= StopTimedDriveToPosition;

            _moveDeskViewModel.EndMoveCommand.Execute(null);

            firstDrive = true;
        }

        /// <summary>
        /// Same as StartOrUpdateTimedMovement, except that key-up ends the drive through
        /// StopTimedDriveToPosition. The timeout still goes through StopTimedDrive.
        /// </summary>
        private void StartOrUpdateTimedMovementToPosition(Action movement)
        {
            if (firstDrive)
            {
                timedTimeoutHandler = (sender, e) => { StopTimedDrive(); };
                timedDriveTimer.Elapsed += timedTimeoutHandler;
                globalKeyboardHook.KeyUp += StopTimedDriveToPosition;

                timedDriveTimer.Interval = TimerInterval;

                movement.Invoke();
            }
            else
            {
                timedDriveTimer.Interval = TimerInterval;
            }

            timedDriveTimer.Start();
            firstDrive = false;
        }

        private void StopTimedDriveToPosition()
        {
            timedDriveTimer.Stop();
            timedDriveTimer.Elapsed -= timedTimeoutHandler;
            globalKeyboardHook.KeyUp -= StopTimedDriveToPosition;

            // A move still running on its own is ended with AutoEndMoveCommand, and any other with
            // EndMoveCommand. Either way, only the handlers added by
            // StartOrUpdateTimedMovementToPosition are detached.
            if (_moveDeskViewModel.AdapterDevice.IsAutomaticMoving)
            {
                _moveDeskViewModel.AutoEndMoveCommand.Execute(null);
            }
            else
            {
                _moveDeskViewModel.EndMoveCommand.Execute(null);
            }

            firstDrive = true;
        }

        public override void OpenUrl(string url)
        {
            try
            {
                // Any exception from Process.Start is swallowed, so a URL that cannot be opened
                // fails silently.
                Process.Start(url);
            }
            catch
            {
                // ignored
            }
        }

        public override void ShowFaq()
        {
            // Each call opens a new, non-modal FAQ window.
            var faqWindow = new FaqWindow();
            faqWindow.Show();
        }
    }
}
