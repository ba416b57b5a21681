/*
 * Starts the view models as the app would, but under a window manager that records each request as
 * text instead of showing anything. Start points the simulated port at COM7 through an environment
 * variable and installs the recorder as the window manager instance. It then builds the five view
 * models on one database while a holding synchronization context keeps their posted work, and runs
 * that work once all exist. It waits until the device is connected and the settings are written.
 * Dispose releases the main view model and deletes the database only when Start created it.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using Live.Stand.ViewModel.Managers;
using Live.Stand.ViewModel.ViewModels;
using SELDELIA.Utilities;
using StandConnectSimulator;

namespace LiveStand.Tests.ViewModels
{
    /// <summary>
    /// Records what the view models ask of the windows, one text a call; OK/Cancel answers Confirm.
    /// </summary>
    internal sealed class RecordingWindowManager : WindowManager
    {
        /// <summary>
        /// Concurrent, so calls can be recorded and searched from different threads without a lock.
        /// </summary>
        public readonly ConcurrentQueue<string> Calls = new ConcurrentQueue<string>();

        public readonly ConcurrentQueue<BalloonViewModel> Balloons = new ConcurrentQueue<BalloonViewModel>();

        public bool Confirm { get; set; } = true;

        public override Version Version { get; } = new Version(1, 0);

        /// <summary>
        /// Matches a whole recorded text, not a prefix.
        /// </summary>
        public bool Has(string call) => Calls.Contains(call);

        public override void RegisterHotKeys() => Calls.Enqueue("RegisterHotKeys");

        public override void UnRegisterHotKeys() => Calls.Enqueue("UnRegisterHotKeys");

        public override void ReRegisterHotKeys() => Calls.Enqueue("ReRegisterHotKeys");

        public override void ShowMessageBox(string text) => Calls.Enqueue("Message " + text);

        /// <summary>
        /// The header is dropped, so both overloads record the same text.
        /// </summary>
        public override void ShowMessageBox(string header, string text) => Calls.Enqueue("Message " + text);

        public override bool ShowOkCancelMessageBox(string header, string text)
        {
            Calls.Enqueue("OkCancel " + text);
            // True by default, so a confirm dialog counts as OK unless a test sets it otherwise.
            return Confirm;
        }

        public override void ShowWindow() => Calls.Enqueue("ShowWindow");

        public override void CloseApp() => Calls.Enqueue("CloseApp");

        /// <summary>
        /// Balloons are kept as objects, not text, so Has never finds them.
        /// </summary>
        public override void ShowBalloon(BalloonViewModel balloonViewModel, int height = 160, int width = 280) => Balloons.Enqueue(balloonViewModel);

        public override void CloseSitStandNotificationBalloon() => Calls.Enqueue("CloseSitStandNotificationBalloon");

        public override Task CloseDrivingBalloonAsync()
        {
            Calls.Enqueue("CloseDrivingBalloon");
            // An already completed task lets awaiting callers continue at once.
            return Task.CompletedTask;
        }

        public override void SetConnectionStatus(bool connected) => Calls.Enqueue("Connected " + connected);

        public override bool SetHotKey(string name, int modifierKey, int key)
        {
            Calls.Enqueue($"SetHotKey {name} {modifierKey} {key}");
            // Always reports the hot key as set.
            return true;
        }

        public override void StartDriveDelayTimer() => Calls.Enqueue("StartDriveDelayTimer");

        public override void StopDriveDelayTimer() => Calls.Enqueue("StopDriveDelayTimer");

        public override void OpenUrl(string url) => Calls.Enqueue("OpenUrl " + url);

        public override void ShowFaq() => Calls.Enqueue("ShowFaq");
    }

    /// <summary>
    /// The program below its views, started as App starts it: the view models on one database, then
    /// the main view model's start on the UI thread's next turn. The blue cable's simulated box is on
    /// ComPort; PlugBlackCable plugs a simulated STAND.CONNECT CC with a fast box.
    /// </summary>
    internal sealed class TheProgram : IDisposable
    {
        public const string ComPort = "COM7";

        private bool ownsDatabaseFile;

        public RecordingWindowManager Windows { get; } = new RecordingWindowManager();

        public string DatabaseFile { get; private set; }

        public MainWindowViewModel Main { get; private set; }

        public SettingsViewModel Settings { get; private set; }

        public MoveDeskViewModel MoveDesk { get; private set; }

        public StatsViewModel Stats { get; private set; }

        public TrayIconViewModel Tray { get; private set; }

        /// <summary>
        /// False while no adapter exists.
        /// </summary>
        public bool IsConnected => Main.AdapterDevice?.IsConnected == true;

        public static SimulatedStandConnectCc PlugBlackCable()
        {
            var adapter = new SimulatedStandConnectCc { DisplayWriteMs = 50 };
            adapter.ControlBox.SpeedTicksPerSecond = 10000;
            // Plugged only after its timing and speed are set.
            adapter.Plug();
            return adapter;
        }

        /// <summary>
        /// Starts on the database file (a new one when null), with or without the blue cable's box,
        /// and waits until the start has connected.
        /// </summary>
        public static async Task<TheProgram> Start(string databaseFile = null, bool waitForConnection = true, bool withComPort = true)
        {
            // Null removes the variable, so the program starts without the blue cable's simulated
            // box.
            Environment.SetEnvironmentVariable("GARROVIK_SIMULATED_PORT", withComPort ? ComPort : null);
            // The "N" format gives a Guid without hyphens, making a fresh file name each run; only
            // that generated file is later deleted.
            var program = new TheProgram { DatabaseFile = databaseFile ?? Path.Combine(Path.GetTempPath(), $"livestand-vm-{Guid.NewGuid():N}.db"), ownsDatabaseFile = databaseFile == null };
            WindowManager.Instance = program.Windows;
            var uiThread = new NextTurn();
            var previous = SynchronizationContext.Current;
            // Work the constructors post is held here rather than run during construction.
            SynchronizationContext.SetSynchronizationContext(uiThread);
            try
            {
                program.Main = new MainWindowViewModel(null, program.DatabaseFile);
                program.Settings = new SettingsViewModel(program.Main);
                program.MoveDesk = new MoveDeskViewModel(program.Main);
                program.Stats = new StatsViewModel(program.Main);
                program.Tray = new TrayIconViewModel(program.Main);
            }
            finally
            {
                // Restored in finally, so a failing constructor does not leave the holding context
                // on the test thread.
                SynchronizationContext.SetSynchronizationContext(previous);
            }

            // Runs the held work on this thread only after all five view models exist.
            uiThread.Run();
            if (waitForConnection)
                await Until(() => program.IsConnected && program.Settings.PropertiesAreWrittenToControlBox);
            return program;
        }

        /// <summary>
        /// The caller's line number is filled in by the compiler and put into the timeout message,
        /// so a failed wait names the test line that waited.
        /// </summary>
        public static async Task Until(Func<bool> condition, int timeout = 15000, [CallerLineNumber] int line = 0)
        {
            if (!await TaskEx.WaitUntil(condition, 20, timeout, false))
                throw new TimeoutException($"Waited in vain at line {line}.");
        }

        public void Dispose()
        {
            // Only the main view model is disposed here.
            Main.Dispose();
            if (ownsDatabaseFile)
                File.Delete(DatabaseFile);
        }

        /// <summary>
        /// Keeps what is posted until Run, as the UI thread does while App starts.
        /// </summary>
        private sealed class NextTurn : SynchronizationContext
        {
            private readonly List<Action> posted = new List<Action>();

            public override void Post(SendOrPostCallback callback, object state) => posted.Add(() => callback(state));

            /// <summary>
            /// Runs a copy of the list, so a post made during the run cannot disturb the loop,
            /// though it is not run in this call.
            /// </summary>
            public void Run() => posted.ToList().ForEach(action => action());
        }
    }
}
