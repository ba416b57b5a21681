/*
 * Drives a desk's sit/stand timer dial and its movement commands for a bound view. Each displayed
 * value is computed on demand from the session model, settings view model and adapter device that
 * the main window view model holds. Three PropertyChanged handlers turn changes on those objects
 * into change notifications for the derived properties here. Elapsed minutes map to 6 degrees each
 * on a 60-minute dial, split into pieces for the elapsed arc, the goal and overtime past the goal.
 * Move sets a lock that disables the move commands until CompleteEndMove runs, either from EndMove
 * or when an automatic move stops.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Live.Stand.Common;
using Live.Stand.Core;
using Live.Stand.Hardware.Devices.Interfaces;
using Live.Stand.ViewModel.Managers;
using Live.Stand.ViewModel.Utils;

namespace Live.Stand.ViewModel.ViewModels
{
    using System.Globalization;
    using System.Runtime.CompilerServices;

    using Serilog;

    public partial class MoveDeskViewModel : InpcBaseClass
    {
        public const int CaloriesPerCandy = 10;
        /// <summary>
        /// May be null; every log call uses the null-conditional operator, so passing no logger
        /// turns logging off.
        /// </summary>
        private readonly ILogger logger;
        /// <summary>
        /// Holds the session model, settings and adapter device; this class reads them through it
        /// on every access instead of caching them, so a replaced instance is seen at once.
        /// </summary>
        private readonly MainWindowViewModel mainWindowViewModel;
        /// <summary>
        /// Set by Move and cleared by CompleteEndMove or by a failed command in Move.
        /// </summary>
        private bool isLocked;

        /// <summary>
        /// Builds its own MainWindowViewModel, so this instance is linked to a fresh main view
        /// model rather than to an existing one.
        /// </summary>
        public MoveDeskViewModel()
            : this(new MainWindowViewModel())
        {
        }

        public MoveDeskViewModel(MainWindowViewModel mainWindowViewModel, ILogger logger = null)
        {
            this.logger = logger;
            this.mainWindowViewModel = mainWindowViewModel;
            this.mainWindowViewModel.MoveDeskViewModel = this;
            this.mainWindowViewModel.PropertyChanged += this.MainWindowViewModelOnPropertyChanged;
            this.WireCommands();

            // The subscription to the main view model comes first, so a session model, settings
            // view model or adapter device assigned later is picked up by
            // MainWindowViewModelOnPropertyChanged; these null checks cover the ones that already
            // exist.
            if (this.SessionModel != null)
            {
                this.SessionModel.PropertyChanged += this.SessionModelOnPropertyChanged;
            }

            if (this.SettingsViewModel != null)
            {
                this.SettingsViewModel.PropertyChanged += this.SettingsViewModelOnPropertyChanged;
            }

            if (this.AdapterDevice != null)
            {
                this.AdapterDevice.PropertyChanged += this.AdapterDeviceOnPropertyChanged;
            }
        }

        // Properties
        public int MinutesPassed
        {
            get
            {
                // Whole minutes since the last position change, truncated: 12.9 minutes gives 12.
                // It stays 0 without a session or when the proposed interval is exactly zero.
                return this.SessionModel != null ? this.SessionModel.TimeToNextProposedPositionChange.Ticks != 0 ? (int)this.SessionModel.TimeSinceLastPositionChange.TotalMinutes : 0 : 0;
            }
        }

        /// <summary>
        /// Pieces one to three draw the elapsed arc below the goal at 6 degrees per minute, capped
        /// at 354 (59 minutes) and at the goal angle. With 12 minutes passed and a 30-minute goal
        /// (180): first piece 72 to 78, second 66 to 72, third 0 to 66.
        /// </summary>
        public double StartAngleFirstPiece
        {
            get
            {
                return Math.Min(Math.Min(this.MinutesPassed * 6, 354), this.EndAngleGoal);
            }
        }

        public double EndAngleFirstPiece
        {
            get
            {
                return Math.Min(Math.Min(this.MinutesPassed * 6, 354) + 6, this.EndAngleGoal);
            }
        }

        public double StartAngleSecondPiece
        {
            get
            {
                // One minute behind the first piece and floored at 0, so at 0 minutes the second
                // piece collapses to 0 to 0.
                return Math.Min(Math.Max(Math.Min(this.MinutesPassed * 6, 354) - 6, 0), this.EndAngleGoal);
            }
        }
        public double EndAngleSecondPiece
        {
            get
            {
                return Math.Min(Math.Max(Math.Min(this.MinutesPassed * 6, 354), 0), this.EndAngleGoal);
            }
        }

        public double StartAngleThirdPiece
        {
            get
            {
                return 0;
            }
        }

        public double EndAngleThirdPiece
        {
            get
            {
                // The third piece fills from 0 up to where the second piece starts.
                return Math.Min(Math.Max(Math.Min(this.MinutesPassed * 6, 354) - 6, 0), this.EndAngleGoal); 
            } 
        }

        public double EndAngleGoal
        {
            get
            {
                // The proposed interval rounded to whole minutes, times 6: 30 minutes gives 180.
                // There is no cap, so an interval over 60 minutes gives more than 360.
                return this.SessionModel != null ? Math.Round(this.SessionModel.TimeToNextProposedPositionChange.TotalMinutes) * 6 : 0;
            }
        }

        public double StartAngleGrayPiece
        {
            get
            {
                // From 60 minutes on, the gray remainder starts at 0.
                if (this.MinutesPassed > 59)
                {
                    return 0;
                }

                // Otherwise it starts where the first overtime piece ends, or at 0.001 when there
                // is no session or the interval is effectively zero.
                return this.SessionModel != null && Math.Abs(this.SessionModel.TimeToNextProposedPositionChange.TotalMinutes) >= 0.001 ? this.EndAngleOvertimeFirstPiece : 0.001;
            }
        }

        /// <summary>
        /// Overtime pieces mirror the elapsed pieces but are floored at the goal angle instead of
        /// capped by it. Goal 180 with 40 minutes passed: first 240 to 246, second 234 to 240,
        /// third 180 to 234. Below the goal, all of them collapse to the goal angle.
        /// </summary>
        public double StartAngleOvertimeFirstPiece
        {
            get
            {
                return Math.Max(this.MinutesPassed * 6, this.EndAngleGoal);
            }
        }

        public double EndAngleOvertimeFirstPiece
        {
            get
            {
                // Reads 0 when the adapter is missing or not connected.
                return this.AdapterDevice == null || !this.AdapterDevice.IsConnected ? 0 : Math.Max((this.MinutesPassed * 6) + 6, this.StartAngleOvertimeFirstPiece);
            }
        }

        public double StartAngleOvertimeSecondPiece
        {
            get
            {
                return Math.Max((this.MinutesPassed * 6) - 6, this.EndAngleGoal);
            }
        }

        public double EndAngleOvertimeSecondPiece
        {
            get
            {
                return Math.Max(this.MinutesPassed * 6, this.EndAngleGoal);
            }
        }
   
        public double StartAngleOvertimeThirdPiece
        {
            get
            {
                // Keeps the third overtime piece at most 348 degrees long: goal 180 and 100
                // minutes give an end of 594, which is 414 past the goal, so the start becomes 594
                // - 348 = 246 instead of 180.
                return this.EndAngleOvertimeThirdPiece - this.EndAngleGoal > 354
                           ? this.EndAngleOvertimeThirdPiece - 348
                           : this.EndAngleGoal;
            }
        }

        public double EndAngleOvertimeThirdPiece
        {
            get
            {
                return Math.Max((this.MinutesPassed * 6) - 6, this.EndAngleGoal);
            }
        }

        // properties for graphical view
        public string TwelveOClockVisible
        {
            get
            {
                // Returns visibility names as strings; from 59 minutes on the mark is hidden, the
                // same point where the elapsed pieces stop growing at 354 degrees.
                return this.MinutesPassed > 58 ? "Hidden" : "Visible";
            }
        }

        public string TimerText
        {
            get
            {
                // The disconnected text is shown unless a connected adapter and a session both
                // exist.
                if (this.AdapterDevice != null && this.AdapterDevice.IsConnected)
                {
                    if (this.SessionModel != null)
                    {
                        // Sitting or standing wording follows IsWaitingForStandUp. In either
                        // branch, once the time since the last change exceeds the interval, #time#
                        // holds the rounded excess: 47 minutes against 30 gives 17. Before that it
                        // holds WaitTime.
                        if (this.SessionModel.IsWaitingForStandUp)
                        {
                            if (this.SessionModel.TimeSinceLastPositionChange > this.SessionModel.TimeToNextProposedPositionChange)
                            {
                                return Resources.Resources.StringOvertimeSitting.Replace(
                                    "#time#",
                                    Math.Round(this.SessionModel.TimeSinceLastPositionChange.TotalMinutes - this.SessionModel.TimeToNextProposedPositionChange.TotalMinutes)
                                        .ToString(CultureInfo.CurrentCulture));
                            }

                            return Resources.Resources.StringTimeRemainingSitting.Replace(
                                "#time#",
                                this.WaitTime.ToString(CultureInfo.CurrentCulture));
                        }

                        if (this.SessionModel.TimeSinceLastPositionChange > this.SessionModel.TimeToNextProposedPositionChange)
                        {
                            return Resources.Resources.StringOvertimeStanding.Replace(
                                "#time#",
                                Math.Round(this.SessionModel.TimeSinceLastPositionChange.TotalMinutes - this.SessionModel.TimeToNextProposedPositionChange.TotalMinutes)
                                    .ToString(CultureInfo.CurrentCulture));
                        }

                        return Resources.Resources.StringTimeRemainingStanding.Replace(
                            "#time#",
                            this.WaitTime.ToString(CultureInfo.CurrentCulture));
                    }
                }

                return Resources.Resources.StringDisconnected;
            }
        }

        public double StartAngleInnerGoal
        {
            get
            {
                // The inner goal band is inset 1.5 degrees at each end: goal 180 gives 1.5 to
                // 178.5.
                return this.StartAngleThirdPiece + 1.5;
            }
        }

        public double EndAngleInnerGoal
        {
            get
            {
                return this.EndAngleGoal - 1.5;
            }
        }
        
        public bool MoveDeskButtonsEnabled
        {
            get
            {
                // A null adapter gives false, the same as a disconnected one.
                return this.AdapterDevice?.IsConnected ?? false;
            }
        }

        public double BurnedCalories
        {
            get
            {
                return this.SessionModel?.BurnedCalories ?? 0;
            }
        }

        public double WaitTime
        {
            get
            {
                // Minutes left, rounded up and counted from ElapsedWaitTime rather than
                // TimeSinceLastPositionChange: an interval of 30 with 12 min 10 s elapsed leaves
                // 17.83, shown as 18. It is 0 once elapsed reaches the interval, or when there is
                // no session.
                if (this.SessionModel != null && this.SessionModel.ElapsedWaitTime < this.SessionModel.TimeToNextProposedPositionChange)
                {
                    return
                        Math.Ceiling(
                            (this.SessionModel.TimeToNextProposedPositionChange - this.SessionModel.ElapsedWaitTime)
                                .TotalMinutes);
                }

                return 0;
            }
        }

        public string WaitTimeText
        {
            get
            {
                // Without a session the sit-down label is used.
                if (this.SessionModel != null && this.SessionModel.IsWaitingForStandUp)
                {
                    return Resources.Resources.StringMinutesTillStandUp;
                }

                return Resources.Resources.StringMinutesTillSitDown;
            }
        }

        // Commands
        public ICommand MoveUpwardsCommand { get; private set; }

        public ICommand MoveDownwardsCommand { get; private set; }

        public ICommand MoveToSitPositionCommand { get; private set; }

        public ICommand MoveToStandPositionCommand { get; private set; }

        public ICommand EndMoveCommand { get; private set; }

        /// <summary>
        /// Stops a manual move but leaves an automatic move running; see AutoEndMove.
        /// </summary>
        public ICommand AutoEndMoveCommand { get; private set; }

        // Public methods
        public static Point CalculatePointOnTheCircle(double angle)
        {
            // Point on the unit circle for an angle in degrees, measured from the positive x axis:
            // 0 gives (1, 0) and 90 gives about (0, 1).
            var x = Math.Cos(DegreeToRadian(angle));
            var y = Math.Sin(DegreeToRadian(angle));
            return new Point(x, y);
        }

        public static double DegreeToRadian(double angle)
        {
            // 180 degrees gives π.
            return Math.PI * angle / 180;
        }

        public IAdapterDevice AdapterDevice
        {
            // Read live from the main view model and may be null; the constructor and handlers
            // check it before subscribing.
            get { return this.mainWindowViewModel.AdapterDevice; }
        }

        #region private methods
       private SessionModel SessionModel
        {
            get { return this.mainWindowViewModel.SessionModel; }
        }

        private SettingsViewModel SettingsViewModel
        {
            get { return this.mainWindowViewModel.SettingsViewModel; }
        }

        private void MainWindowViewModelOnPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs eventArgs)
        {
            // When the main view model reports a new session model, settings view model or adapter
            // device, this subscribes to it so notifications keep flowing after the swap; other
            // property names are ignored.
            switch (eventArgs.PropertyName)
            {
                case "SessionModel":
                {
                    if (this.SessionModel != null)
                    {
                        this.SessionModel.PropertyChanged += this.SessionModelOnPropertyChanged;
                    }
                }

                    break;
                case "SettingsViewModel":
                    {
                        if (this.SettingsViewModel != null)
                        {
                            this.SettingsViewModel.PropertyChanged += this.SettingsViewModelOnPropertyChanged;
                        }
                    }

                    break;

                case "AdapterDevice":
                    {
                        if (this.AdapterDevice != null)
                        {
                            this.AdapterDevice.PropertyChanged += this.AdapterDeviceOnPropertyChanged;
                        }
                    }

                    break;
            }
        }

        private void SessionModelOnPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs eventArgs)
        {
            switch (eventArgs.PropertyName)
            {
                case "BurnedCalories":
                    this.RaisePropertyChanged("BurnedCalories");
                    break;
                // Every dial and timer property derives from the elapsed time, so one session
                // change raises all of them. A new derived property has to be added here, or the
                // view will not refresh it.
                case "TimeSinceLastPositionChange":
                    this.RaisePropertyChanged("MinutesPassed");
                    this.RaisePropertyChanged("EndAngleGoal");
                    this.RaisePropertyChanged("StartAngleFirstPiece");
                    this.RaisePropertyChanged("StartAngleInnerGoal");
                    this.RaisePropertyChanged("StartAngleSecondPiece");
                    this.RaisePropertyChanged("StartAngleThirdPiece");
                    this.RaisePropertyChanged("StartAngleOvertimeFirstPiece");
                    this.RaisePropertyChanged("StartAngleOvertimeSecondPiece");
                    this.RaisePropertyChanged("StartAngleOvertimeThirdPiece");
                    this.RaisePropertyChanged("StartAngleInnerGoal");
                    this.RaisePropertyChanged("EndAngleInnerGoal");
                    this.RaisePropertyChanged("EndAngleFirstPiece");
                    this.RaisePropertyChanged("EndAngleSecondPiece");
                    this.RaisePropertyChanged("EndAngleThirdPiece");
                    this.RaisePropertyChanged("EndAngleOvertimeFirstPiece");
                    this.RaisePropertyChanged("EndAngleOvertimeSecondPiece");
                    this.RaisePropertyChanged("EndAngleOvertimeThirdPiece");
                    this.RaisePropertyChanged("WaitTime");
                    this.RaisePropertyChanged("TwelveOClockVisible");
                    this.RaisePropertyChanged("StartAngleGrayPiece");
                    this.RaisePropertyChanged("TimerText");
                    break;
                // Only the label depends on this flag here.
                case "IsWaitingForStandUp":
                    this.RaisePropertyChanged("WaitTimeText");
                    break;
                default:
                    // Names not handled above are forwarded unchanged, for bindings to same-named
                    // properties on this view model.
                    this.RaisePropertyChanged(eventArgs.PropertyName);
                    break;
            }
        }

        private void SettingsViewModelOnPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs eventArgs)
        {
            // Every settings change is forwarded under its own name.
            this.RaisePropertyChanged(eventArgs.PropertyName);
        }

        private void AdapterDeviceOnPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs eventArgs)
        {
            switch (eventArgs.PropertyName)
            {
                case "IsConnected":
                    // A change in connection state refreshes only the button state here.
                    this.RaisePropertyChanged("MoveDeskButtonsEnabled");
                    break;
                case "IsMoving":
                    // An automatic move that has just stopped is completed here, which clears the
                    // lock and closes the balloon. Automatic moves end on this path, since
                    // AutoEndMove leaves them running.
                    if (this.AdapterDevice.IsAutomaticMoving && !this.AdapterDevice.IsMoving)
                    {
                        this.CompleteEndMove();
                    }

                    // The drive delay timer is stopped for any automatic move and whenever the
                    // device reports an error code.
                    if (this.AdapterDevice.IsAutomaticMoving || this.AdapterDevice.ErrorCode != null)
                    {
                        WindowManager.Instance.StopDriveDelayTimer();
                    }

                    break;
                default:
                    // Other device properties are forwarded under their own names.
                    this.RaisePropertyChanged(eventArgs.PropertyName);
                    break;
            }
        }

        /// <summary>
        /// Used as the can-execute check of the move commands. CompleteEndMove, or a move command
        /// that throws, clears the lock that Move sets.
        /// </summary>
        private bool IsUnLocked()
        {
            return !this.isLocked;
        }

        private void MoveToSitPosition()
        {
            this.logger?.ForContext(this.GetType()).Debug("MoveToSitPosition");

            // Works as a toggle: while the desk moves, the same command stops it. Otherwise it
            // drives to memory position 0 through Move, which shows the sit balloon.
            if (this.AdapterDevice.IsMoving)
            {
                this.AdapterDevice.EndMove();
            }
            else
            {
                this.Move(Resources.Resources.StringDriveToSitPosition, new RelayCommand(() => this.AdapterDevice.MoveToMemoryPosition(0)));
            }
        }

        private void MoveToStandPosition()
        {
            this.logger?.ForContext(this.GetType()).Debug("MoveToStandPosition");

            if (this.AdapterDevice.IsMoving)
            {
                this.AdapterDevice.EndMove();
            }
            else
            {
                // The stand position is memory position 1.
                this.Move(Resources.Resources.StringDriveToStandPosition, new RelayCommand(() => this.AdapterDevice.MoveToMemoryPosition(1)));
            }
        }

        private void Move(string driveMode, ICommand command, object parameter = null)
        {
            // The lock is set before the command runs, which disables the move commands until
            // CompleteEndMove, or until the command throws.
            WindowManager.Instance.StartDriveDelayTimer();
            // Runs the device command under the drive delay timer and the lock. The balloon naming
            // driveMode appears only if the command returns normally.
            this.isLocked = true;
            try
            {
                command.Execute(parameter);
                BalloonViewModel balloonViewModel = new BalloonViewModel(this.mainWindowViewModel);
                balloonViewModel.DriveMode = driveMode;
                WindowManager.Instance.ShowBalloon(balloonViewModel, 160, 280);
            }
            catch
            {
                // Any exception is handled here rather than passed on: the timer stops, the move
                // commands unlock and a could-not-move message is shown.
                WindowManager.Instance.StopDriveDelayTimer();
                this.isLocked = false;
                WindowManager.Instance.ShowMessageBox(Resources.Resources.StringCouldNotMoveTable);
            }
        }

        private async void EndMove()
        {
            this.logger?.ForContext(this.GetType()).Debug("EndMove");

            // If the device does not report motion yet, this waits 500 ms before stopping it.
            // Being async void, the command returns at the await and the rest runs later.
            if (!this.AdapterDevice.IsMoving)
            {
                await Task.Delay(500);
            }

            // EndMove is sent here and again in CompleteEndMove, after the drive delay timer
            // stops.
            this.AdapterDevice.EndMove();
            WindowManager.Instance.StopDriveDelayTimer();
            this.CompleteEndMove();
        }

        private void AutoEndMove()
        {
            // During an automatic move this does nothing, and the IsMoving handler completes the
            // move when the device stops. Any other move ends through EndMove.
            if (this.AdapterDevice.IsAutomaticMoving)
            {
                this.logger?.ForContext(this.GetType()).Debug("Do Nothing");
            }
            else
            {
                this.EndMove();
            }
        }

        private void CompleteEndMove()
        {
            this.logger?.ForContext(this.GetType()).Debug("CompleteEndMove");
            // Shared end of every move path. The balloon starts closing without being awaited and
            // the lock is cleared right after, so the move commands can run again even while
            // closing is still pending or has failed.
            this.AdapterDevice.EndMove();
            CloseDrivingBalloon();
            this.isLocked = false;
        }

        private void CloseDrivingBalloon()
        {
            // The continuation runs only if closing fails, and logs why.
            WindowManager.Instance.CloseDrivingBalloonAsync().ContinueWith(
                t =>
                {
                    if (t.Exception != null)
                    {
                        this.logger?.ForContext(this.GetType()).Error(t.Exception, "Could not close the driving balloon.");
                    }
                },
                TaskContinuationOptions.OnlyOnFaulted);
        }

        private void WireCommands()
        {
            // Only the four move commands are gated by the lock. The two end commands have no
            // can-execute check, so a move can always be stopped.
            this.MoveUpwardsCommand = new RelayCommand(this.MoveUpwards, this.IsUnLocked);
            this.MoveDownwardsCommand = new RelayCommand(this.MoveDownwards, this.IsUnLocked);
            this.MoveToStandPositionCommand = new RelayCommand(this.MoveToStandPosition,  this.IsUnLocked);
            this.MoveToSitPositionCommand = new RelayCommand(this.MoveToSitPosition,  this.IsUnLocked);
            this.EndMoveCommand = new RelayCommand(this.EndMove);
            this.AutoEndMoveCommand = new RelayCommand(this.AutoEndMove);
        }
        #endregion
    }
}
