using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Live.Stand.Common;
using Live.Stand.Hardware.Devices.Interfaces;
using Serilog;
using Handset = GarroVik.VirtualHandset.VirtualHandset;

namespace Live.Stand.Hardware.Devices.GarroVik {
    /// <summary>
    /// The blue cable: a GarroVik control box on a (virtual) COM port, driven through the VirtualHandset.
    /// The motor position is the box's impulse count of motor group 1; heights convert through the
    /// box's display calibration of that group (two impulse counts and the values shown at them, in
    /// the box's display unit). The VirtualHandset cannot write the box's display unit, so
    /// SetUnitIsCm switches the unit the program shows, starting from the box's own unit.
    /// </summary>
    public class GarroVikAdapterCable : AdapterCable, IAdapterDevice {
        #region Fields
        /// <summary>
        /// Time between two position reads while an automatic move runs, in milliseconds.
        /// </summary>
        private const int PollInterval = 200;

        /// <summary>
        /// An automatic move counts as ended once the position has not changed for this many reads
        /// after it moved, or for StartPolls reads when it never moved (already there or blocked).
        /// </summary>
        private const int StablePolls = 3;

        private const int StartPolls = 25;

        /// <summary>
        /// An automatic move is watched for at most this long, in milliseconds.
        /// </summary>
        private const int AutomaticMoveTimeout = 120000;

        private readonly Handset handset = new Handset();
        private readonly ILogger logger;
        private Handset.DisplayData displayData;
        private bool boxUnitIsCm = true;
        private bool automaticMoveIsRunning;
        private int moveNumber;
        private float[] memoryPositionsInInch = new float[Handset.MAX_MEMO_POSITIONS];
        #endregion

        #region Constructors
        public GarroVikAdapterCable(ILogger logger = null)
        {
            this.logger = logger;
            handset.OnUpdateDisplay += HandsetOnUpdateDisplay;
        }
        #endregion

        #region Public Properties
        public bool ControlBoxKeepAwakeIsEnabled {
            get => handset.KeepControlBoxAwake;
            set => ChangeProperty(handset.KeepControlBoxAwake, v => handset.KeepControlBoxAwake = v, value);
        }

        public float[] MemoryPositionsInInch {
            get => memoryPositionsInInch;
            private set {
                memoryPositionsInInch = value;
                RaisePropertyChanged(nameof(MemoryPositionsInInch));
            }
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// The COM ports of this machine; MainWindow calls it when a serial device comes or goes.
        /// </summary>
        public static List<string> GetAvailableConnectionOptions()
        {
            return new Handset().GetAvailableComPorts().ToList();
        }

        public Task<List<string>> GetConnectionOptions()
        {
            return Task.FromResult(GetAvailableConnectionOptions());
        }

        /// <summary>
        /// Connects to the box on the COM port <paramref name="connectionOption"/> and reads its unit,
        /// display calibration, memory positions and current error.
        /// </summary>
        public async Task<bool> Connect(string connectionOption)
        {
            logger?.ForContext(GetType()).Information($"Connect to {connectionOption}");
            var result = await Task.Run(() => handset.Connect(connectionOption ?? string.Empty));
            if (result != 0) {
                logger?.ForContext(GetType()).Error($"Could not connect to {connectionOption}: {result}");
                return false;
            }

            try {
                var settings = await ReadAllSettings();
                displayData = settings.DisplaySettings.DisplayData[0];
                boxUnitIsCm = settings.DisplaySettings.DisplayUnit == Handset.DisplayUnit.CM;
                ErrorCode = string.IsNullOrEmpty(settings.CurrentDisplayedError) ? null : settings.CurrentDisplayedError;
                SetUnitIsCm(boxUnitIsCm);
                HeightInInch = ToInch(settings.CurrentPosition[0]);
                IsConnected = true;
                MemoryPositionsInInch = settings.MemoryPositions[0].Select(ToInch).ToArray();
            }
            catch (Exception exception) {
                logger?.ForContext(GetType()).Error(exception, "Could not read the control box settings.");
                handset.Disconnect();
                IsConnected = false;
                return false;
            }

            return true;
        }

        public void Disconnect()
        {
            logger?.ForContext(GetType()).Information("Disconnect");
            moveNumber++;
            automaticMoveIsRunning = false;
            handset.Disconnect();
            IsMoving = false;
            IsConnected = false;
        }

        public void MoveUp()
        {
            Check(handset.BeginMove(Handset.MovingDirection.Upwards), "move up");
            StartManualMove();
        }

        public void MoveDown()
        {
            Check(handset.BeginMove(Handset.MovingDirection.Downwards), "move down");
            StartManualMove();
        }

        /// <summary>
        /// With IsAutomaticMoving the box drives to the slot by itself and IsMoving falls when it has
        /// arrived; otherwise it drives while the move is held, until EndMove.
        /// </summary>
        public void MoveToMemoryPosition(int memoryNumber)
        {
            if (!IsAutomaticMoving) {
                Check(handset.BeginMove((Handset.MemoNumber) memoryNumber), "move to memory position");
                StartManualMove();
                return;
            }

            Check(handset.AutoMoveToMemoryPosition((Handset.MemoNumber) memoryNumber), "move to memory position");
            var number = ++moveNumber;
            automaticMoveIsRunning = true;
            IsMoving = true;
            WatchAutomaticMove(number, memoryNumber);
        }

        /// <summary>
        /// Ends a held move, or stops an automatic move that is still running: StopMovement sends
        /// nothing to the box, so a held move to the position the box has reached stops it there.
        /// With nothing moving there is nothing to end, so a repeated EndMove (MoveDeskViewModel
        /// sends it again) cannot clear that held move before the handset has sent it.
        /// </summary>
        public void EndMove()
        {
            if (!IsConnected || !IsMoving) {
                return;
            }

            moveNumber++;
            if (automaticMoveIsRunning) {
                automaticMoveIsRunning = false;
                Task.Run(async () => {
                    handset.BeginMoveToPosition((await ReadAllSettings()).CurrentPosition[0]);
                    await Task.Delay(PollInterval);
                    if (!IsMoving) {
                        handset.EndMove();
                    }
                });
            }
            else {
                handset.EndMove();
            }

            IsMoving = false;
        }

        /// <summary>
        /// The box saves its current position in the slot; the slot is read back until it holds it.
        /// </summary>
        public async Task<float> SaveMemoryPosition(int memoryNumber)
        {
            var position = (await ReadAllSettings()).CurrentPosition[0];
            Check(handset.SaveMemoryPosition((Handset.MemoNumber) memoryNumber), "save the memory position");

            for (var trial = 0; trial < 25; trial++) {
                await Task.Delay(PollInterval);
                var settings = await ReadAllSettings();
                if (settings.MemoryPositions[0][memoryNumber] == position) {
                    MemoryPositionsInInch = settings.MemoryPositions[0].Select(ToInch).ToArray();
                    return ToUnit(ToInch(position));
                }
            }

            throw new TimeoutException("The control box did not save the memory position.");
        }

        public async Task WriteMemoryPosition(int motorGroup, int memoryNumber, int motorPosition)
        {
            var result = await Task.Run(() => handset.WriteMemoryPosition((Handset.MotorGroup) motorGroup, (Handset.MemoNumber) memoryNumber, motorPosition));
            Check(result, "write the memory position");

            if (motorGroup == 0) {
                var positions = (float[]) MemoryPositionsInInch.Clone();
                positions[memoryNumber] = ToInch(motorPosition);
                MemoryPositionsInInch = positions;
            }
        }

        public async Task<float[]> ReadMemoryPositionsInInch()
        {
            var settings = await ReadAllSettings();
            MemoryPositionsInInch = settings.MemoryPositions[0].Select(ToInch).ToArray();
            return MemoryPositionsInInch;
        }

        public override void SetUnitIsCm(bool isUnitCm)
        {
            ChangeProperty(ref this.isUnitCm, isUnitCm, null, nameof(IsUnitCm));
        }

        public int ConvertToMotorPosition(float inch)
        {
            CheckCalibration();
            var value = boxUnitIsCm ? inch * 2.54d : inch;
            return (int) Math.Round(displayData.ImpulsesForLowerDisplay + (value - displayData.LowerDisplayValue) *
                (displayData.ImpulsesForUpperDisplay - displayData.ImpulsesForLowerDisplay) /
                (displayData.UpperDisplayValue - displayData.LowerDisplayValue));
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Converts an impulse count of motor group 1 into inch; an unset position (-1) gives 0.
        /// </summary>
        private float ToInch(int motorPosition)
        {
            if (motorPosition == -1) {
                return 0;
            }

            CheckCalibration();
            var value = displayData.LowerDisplayValue + (displayData.UpperDisplayValue - displayData.LowerDisplayValue) *
                (motorPosition - displayData.ImpulsesForLowerDisplay) /
                (displayData.ImpulsesForUpperDisplay - displayData.ImpulsesForLowerDisplay);
            return (float) (boxUnitIsCm ? value / 2.54d : value);
        }

        private void CheckCalibration()
        {
            if (displayData.ImpulsesForUpperDisplay == displayData.ImpulsesForLowerDisplay ||
                displayData.UpperDisplayValue == displayData.LowerDisplayValue) {
                throw new InvalidOperationException("The control box has no display calibration for motor group 1.");
            }
        }

        private async Task<Handset.ControlUnitSettings> ReadAllSettings()
        {
            var settings = new Handset.ControlUnitSettings();
            var result = await Task.Run(() => handset.GetAllSettings(ref settings));
            Check(result, "read the control box settings");
            if (IsConnected) {
                HeightInInch = ToInch(settings.CurrentPosition[0]);
            }

            return settings;
        }

        private void StartManualMove()
        {
            moveNumber++;
            automaticMoveIsRunning = false;
            IsMoving = true;
        }

        /// <summary>
        /// Reads the position until it stands at the slot's position, or stands still after moving,
        /// and then lets IsMoving fall, unless another move or EndMove came first.
        /// </summary>
        private async void WatchAutomaticMove(int number, int memoryNumber)
        {
            try {
                var settings = await ReadAllSettings();
                var target = settings.MemoryPositions[0][memoryNumber];
                var lastPosition = settings.CurrentPosition[0];
                var hasMoved = false;
                var stablePolls = 0;
                var watch = System.Diagnostics.Stopwatch.StartNew();

                while (number == moveNumber && watch.ElapsedMilliseconds < AutomaticMoveTimeout) {
                    await Task.Delay(PollInterval);
                    settings = await ReadAllSettings();
                    var position = settings.CurrentPosition[0];
                    ErrorCode = string.IsNullOrEmpty(settings.CurrentDisplayedError) ? null : settings.CurrentDisplayedError;

                    if (position != lastPosition) {
                        hasMoved = true;
                        stablePolls = 0;
                        lastPosition = position;
                        continue;
                    }

                    stablePolls++;
                    if (position == target || ErrorCode != null || stablePolls >= (hasMoved ? StablePolls : StartPolls)) {
                        break;
                    }
                }
            }
            catch (Exception exception) {
                logger?.ForContext(GetType()).Error(exception, "Could not follow the automatic move.");
            }

            if (number == moveNumber) {
                automaticMoveIsRunning = false;
                IsMoving = false;
            }
        }

        /// <summary>
        /// The handset shows an error as "E" and its number (or "hot"), and the height in the box's
        /// unit otherwise.
        /// </summary>
        private void HandsetOnUpdateDisplay(Handset.HandsetDisplay handsetDisplay)
        {
            var text = handsetDisplay.DisplayText?.Trim() ?? string.Empty;
            if (text == "hot" || text.Length > 1 && text[0] == 'E' && text.Skip(1).All(char.IsDigit)) {
                ErrorCode = text;
            }
            else if (double.TryParse(text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var height)) {
                ErrorCode = null;
                HeightInInch = (float) (boxUnitIsCm ? height / 2.54d : height);
            }
        }

        private void Check(int result, string action)
        {
            if (result != 0) {
                throw new InvalidOperationException($"Could not {action} (VirtualHandset result {result}).");
            }
        }
        #endregion
    }
}
