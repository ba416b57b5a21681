using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using Live.Stand.Common;
using Live.Stand.Hardware.Devices.Interfaces;
using SELDELIA.Hardware.Common.Entities;
using SELDELIA.Hardware.Communication.HID;
using SELDELIA.Hardware.Enums;
using SELDELIA.Hardware.UseCases.Common;
using SELDELIA.Utilities;
using Serilog;

namespace Live.Stand.Hardware.Devices.Seldelia {
    /// <summary>
    /// The black cable: a SELDELIA STAND.CONNECT CC adapter (StandConnectCc) with a STAND.CONTROL C1
    /// box (module 1) behind it. The motor position is the box's position in HALL ticks; heights
    /// convert with General.GetPositionInMeasurementUnit/GetPositionInHALLTicks from the box's
    /// display data (offset in mm, pitch) and its lowest position (box parameter 0), in cm, and inch
    /// is cm / 2.54.
    /// What the program chose where nothing else fixes it:
    /// - display parameter 1 is the display unit of the box: 0 cm, 1 inch;
    /// - box parameter 2 is the automatic movement (1: a memory button drives the desk to its
    ///   position by itself), which EnableAutomaticMovement and DisableAutomaticMovement write;
    ///   the cable also holds the memory button itself until the desk is there when
    ///   IsAutomaticMoving is set;
    /// - the connection options are "STAND.CONNECT CC" for the first adapter found, then
    ///   "STAND.CONNECT CC 2" and so on.
    /// </summary>
    public class SeldeliaAdapterCable : AdapterCable, IAdapterDevice {
        #region Fields
        public const string ConnectionOptionName = "STAND.CONNECT CC";

        private const short ControlBoxModule = 1;
        private const int MinHeightParameter = 0;
        private const int AutomaticMovementParameter = 2;

        /// <summary>
        /// Time between two reads of the box's standard data while the desk moves, in milliseconds.
        /// </summary>
        private const int PollInterval = 100;

        /// <summary>
        /// A move is followed for at most this long, in milliseconds.
        /// </summary>
        private const int MoveTimeout = 120000;

        private readonly ILogger logger;
        private StandConnectCc device;
        private ConfigModeUseCases configModeUseCases;
        private int offset;
        private int pitch;
        private int minHeight;
        private bool keepAwakeIsEnabled;
        private int moveNumber;
        private bool configModeIsOn;
        private Task pendingRelease = Task.CompletedTask;
        private float[] memoryPositionsInInch = new float[0];
        private string controlBoxSerialNumber;
        #endregion

        #region Constructors
        public SeldeliaAdapterCable(ILogger logger = null)
        {
            this.logger = logger;
        }
        #endregion

        #region Public Properties
        /// <summary>
        /// While enabled, the adapter keeps the box awake (StandConnectCc.StartKeepBoxAwake).
        /// </summary>
        public bool ControlBoxKeepAwakeIsEnabled {
            get => keepAwakeIsEnabled;
            set {
                if (value == keepAwakeIsEnabled) {
                    return;
                }

                var connectedDevice = CheckConnected();
                if (value) {
                    connectedDevice.StartKeepBoxAwake();
                }
                else {
                    connectedDevice.StopKeepBoxAwake();
                }

                keepAwakeIsEnabled = value;
                RaisePropertyChanged(nameof(ControlBoxKeepAwakeIsEnabled));
            }
        }

        public float[] MemoryPositionsInInch {
            get => memoryPositionsInInch;
            private set {
                memoryPositionsInInch = value;
                RaisePropertyChanged(nameof(MemoryPositionsInInch));
            }
        }

        /// <summary>
        /// The serial number of the control box, once RequestControlBoxSerialNumber has read it.
        /// </summary>
        public string ControlBoxSerialNumber {
            get => controlBoxSerialNumber;
            private set => ChangeProperty(ref controlBoxSerialNumber, value);
        }
        #endregion

        #region Public Methods
        public async Task<List<string>> GetConnectionOptions()
        {
            var adapters = await StandConnectHelper.Enumerate();
            return adapters.Select((adapter, index) => ConnectionOption(index)).ToList();
        }

        /// <summary>
        /// Connects to the adapter <paramref name="connectionOption"/>, wakes the box and reads its
        /// display data, lowest position and memory positions.
        /// </summary>
        public async Task<bool> Connect(string connectionOption)
        {
            logger?.ForContext(GetType()).Information($"Connect to {connectionOption}");
            if (device != null) {
                Disconnect();
            }

            var adapters = await StandConnectHelper.Enumerate();
            var index = Enumerable.Range(0, adapters.Count).FirstOrDefault(i => ConnectionOption(i) == connectionOption);
            if (adapters.Count == 0 || ConnectionOption(index) != connectionOption) {
                logger?.ForContext(GetType()).Error($"No adapter {connectionOption}.");
                return false;
            }

            device = adapters[index];
            device.Logger = logger;
            device.Connect();
            configModeUseCases = new ConfigModeUseCases(device) { Logger = logger };
            device.PropertyChanged += DeviceOnPropertyChanged;

            try {
                await WakeUpControlBox();
                var lowestPosition = await device.ReadParameter(MinHeightParameter);
                minHeight = lowestPosition?.Value ?? throw new InvalidOperationException("The control box did not give its lowest position.");
                await RequestDisplayParameter();
                await ReadStandardData(device);
                IsConnected = device.IsConnected;
                await ReadMemoryPositionsInInch();
            }
            catch (Exception exception) {
                logger?.ForContext(GetType()).Error(exception, "Could not connect to the control box.");
                Disconnect();
                return false;
            }

            return IsConnected;
        }

        public void Disconnect()
        {
            logger?.ForContext(GetType()).Information("Disconnect");
            moveNumber++;
            if (device != null) {
                device.PropertyChanged -= DeviceOnPropertyChanged;
                device.Disconnect();
            }

            keepAwakeIsEnabled = false;
            configModeIsOn = false;
            IsMoving = false;
            IsConnected = false;
        }

        /// <summary>
        /// Moves up in config mode (ConfigModeUseCases.StartMovingTableUp) until EndMove.
        /// </summary>
        public void MoveUp()
        {
            StartManualMove(() => configModeUseCases.StartMovingTableUp());
        }

        public void MoveDown()
        {
            StartManualMove(() => configModeUseCases.StartMovingTableDown());
        }

        /// <summary>
        /// Holds the memory button of <paramref name="memoryNumber"/>: with IsAutomaticMoving until the
        /// desk has arrived (IsMoving then falls), otherwise until EndMove.
        /// </summary>
        public void MoveToMemoryPosition(int memoryNumber)
        {
            var connectedDevice = CheckConnected();
            if (memoryNumber < 0 || memoryNumber > 3) {
                throw new ArgumentOutOfRangeException(nameof(memoryNumber));
            }

            var number = ++moveNumber;
            var automatic = IsAutomaticMoving;
            IsMoving = true;
            Follow(number, async () => {
                if (!await connectedDevice.WakeControlBox()) {
                    throw new InvalidOperationException("Could not wake up control box.");
                }

                var target = connectedDevice.MemoryPositions?[memoryNumber];
                connectedDevice.ButtonState = (byte) (1 << memoryNumber);
                connectedDevice.StartSendingButtonState();
                return automatic && target.HasValue ? (int?) target.Value : null;
            });
        }

        /// <summary>
        /// Stops any move and leaves config mode.
        /// </summary>
        public void EndMove()
        {
            if (device == null || !IsConnected) {
                return;
            }

            moveNumber++;
            device.ButtonState = 0;
            configModeUseCases.StopMovingTable();
            IsMoving = false;
            if (!configModeIsOn) {
                pendingRelease = ReleaseConfigMode(device);
            }
        }

        /// <summary>
        /// Writes the box's current position into the memory slot and gives it in the display unit.
        /// </summary>
        public async Task<float> SaveMemoryPosition(int memoryNumber)
        {
            var connectedDevice = CheckConnected();
            await WakeUpControlBox();
            await ReadStandardData(connectedDevice);
            var position = connectedDevice.Position;
            await WriteMemoryPosition(0, memoryNumber, position);
            return ToUnit(ToInch(position));
        }

        public async Task WriteMemoryPosition(int motorGroup, int memoryNumber, int motorPosition)
        {
            var connectedDevice = CheckConnected();
            if (motorGroup != 0) {
                throw new ArgumentOutOfRangeException(nameof(motorGroup), "The STAND.CONTROL C1 has one motor group.");
            }

            var stored = await InConfigMode(() => connectedDevice.WriteMemoryPosition(motorPosition, memoryNumber));
            if (stored != motorPosition) {
                throw new InvalidOperationException($"The control box did not store memory position {memoryNumber}.");
            }

            if (memoryNumber < MemoryPositionsInInch.Length) {
                var positions = (float[]) MemoryPositionsInInch.Clone();
                positions[memoryNumber] = ToInch(motorPosition);
                MemoryPositionsInInch = positions;
            }
        }

        public async Task<float[]> ReadMemoryPositionsInInch()
        {
            await WakeUpControlBox();
            var positions = await CheckConnected().ReadMemoryPositions();
            if (positions == null) {
                throw new InvalidOperationException("The control box did not give its memory positions.");
            }

            MemoryPositionsInInch = positions.Select(position => ToInch(position)).ToArray();
            return MemoryPositionsInInch;
        }

        /// <summary>
        /// Writes the display unit into the box in config mode; IsUnitCm follows the box's answer.
        /// </summary>
        public override void SetUnitIsCm(bool isUnitCm)
        {
            var connectedDevice = CheckConnected();
            Run(async () => {
                var displayData = await InConfigMode(() => connectedDevice.WriteDisplayParameters(isUnitCm ? 0 : 1, connectedDevice.DisplayParameter2));
                if (displayData == null) {
                    throw new InvalidOperationException("The control box did not store the display unit.");
                }

                TakeDisplayData(displayData);
            }, "set the display unit");
        }

        public int ConvertToMotorPosition(float inch)
        {
            return (int) Math.Round(General.GetPositionInHALLTicks(inch * 2.54d, pitch, offset, minHeight, false));
        }

        public async Task WakeUpControlBox()
        {
            if (!await CheckConnected().WakeControlBox()) {
                throw new InvalidOperationException("Could not wake up control box.");
            }
        }

        public async Task StartConfigMode()
        {
            var connectedDevice = CheckConnected();
            await pendingRelease;
            await connectedDevice.EnterConfigMode(logger);
            configModeIsOn = true;
        }

        public async Task StopConfigMode()
        {
            await CheckConnected().ReleaseConfigMode(logger);
            configModeIsOn = false;
        }

        /// <summary>
        /// Reads the control box's module version into ControlBoxSerialNumber.
        /// </summary>
        public async Task<string> RequestControlBoxSerialNumber()
        {
            var moduleVersion = await CheckConnected().GetModuleVersion(ControlBoxModule);
            ControlBoxSerialNumber = moduleVersion?.SerialNumber.SerialNumberString ??
                                     throw new InvalidOperationException("The control box did not give its serial number.");
            return ControlBoxSerialNumber;
        }

        /// <summary>
        /// Reads the display data; the height at the lowest position in cm.
        /// </summary>
        public async Task<double> GetOffsetForCm()
        {
            await RequestDisplayParameter();
            return offset / 10d;
        }

        /// <summary>
        /// Reads the display data; the height per 4096 HALL ticks in cm.
        /// </summary>
        public async Task<double> GetPitchForCm()
        {
            await RequestDisplayParameter();
            return pitch / 10d;
        }

        /// <summary>
        /// Reads the display data; the height at the lowest position in inch.
        /// </summary>
        public async Task<double> GetOffsetForInch()
        {
            return await GetOffsetForCm() / 2.54d;
        }

        /// <summary>
        /// Reads the display data; the height per 4096 HALL ticks in inch.
        /// </summary>
        public async Task<double> GetPitchForInch()
        {
            return await GetPitchForCm() / 2.54d;
        }

        public Task SetKeepControlBoxAwake(bool keepAwake)
        {
            ControlBoxKeepAwakeIsEnabled = keepAwake;
            return Task.CompletedTask;
        }

        /// <summary>
        /// Writes the automatic movement into the box (needs config mode) and sets IsAutomaticMoving.
        /// </summary>
        public Task EnableAutomaticMovement()
        {
            return WriteAutomaticMovement(true);
        }

        public Task DisableAutomaticMovement()
        {
            return WriteAutomaticMovement(false);
        }

        /// <summary>
        /// Reads the display data: offset and pitch for the conversions, and the display unit
        /// (display parameter 1) into IsUnitCm.
        /// </summary>
        public async Task RequestDisplayParameter()
        {
            var displayData = await CheckConnected().RequestDisplayData();
            TakeDisplayData(displayData ?? throw new InvalidOperationException("The control box did not give its display data."));
        }
        #endregion

        #region Private Methods
        private static string ConnectionOption(int index)
        {
            return index == 0 ? ConnectionOptionName : $"{ConnectionOptionName} {index + 1}";
        }

        private StandConnectCc CheckConnected()
        {
            if (device == null || !device.IsConnected) {
                throw new InvalidOperationException("The black cable is not connected.");
            }

            return device;
        }

        /// <summary>
        /// Converts HALL ticks into inch.
        /// </summary>
        private float ToInch(int motorPosition)
        {
            return (float) (General.GetPositionInMeasurementUnit(motorPosition, minHeight, pitch, offset, false) / 2.54d);
        }

        private void TakeDisplayData(int[] displayData)
        {
            offset = displayData[0];
            pitch = displayData[1];
            SetIsUnitCm(displayData[2] == 0);
        }

        private void SetIsUnitCm(bool value)
        {
            ChangeProperty(ref isUnitCm, value, null, nameof(IsUnitCm));
        }

        private async Task WriteAutomaticMovement(bool isEnabled)
        {
            var connectedDevice = CheckConnected();
            if (!await connectedDevice.WriteParameter(new ControlBoxParameter(AutomaticMovementParameter, isEnabled ? 1 : 0), ControlBoxModule)) {
                throw new InvalidOperationException("The control box did not take the automatic movement.");
            }

            IsAutomaticMoving = isEnabled;
        }

        /// <summary>
        /// Runs <paramref name="action"/> in config mode, entering and leaving it when it is not on.
        /// </summary>
        private async Task<T> InConfigMode<T>(Func<Task<T>> action)
        {
            var connectedDevice = CheckConnected();
            await pendingRelease;
            var enter = !configModeIsOn;
            if (enter) {
                await EnterConfigMode(connectedDevice);
            }

            try {
                return await action();
            }
            finally {
                if (enter) {
                    await connectedDevice.ReleaseConfigMode(logger);
                }
            }
        }

        /// <summary>
        /// Enters config mode as StaticUseCases.EnterConfigMode does, but also when the adapter last
        /// reported config mode: its answers are handed on out of order, so that report can be older
        /// than the release that followed it.
        /// </summary>
        private async Task EnterConfigMode(StandConnectCc connectedDevice)
        {
            if (!await connectedDevice.WakeControlBox(5)) {
                throw new InvalidOperationException("Could not wake up control box.");
            }

            if (!await connectedDevice.SetHidConfiguration(ADConfigMode.ConfigMode)) {
                throw new InvalidOperationException("Could not enter config mode.");
            }
        }

        /// <summary>
        /// Leaves config mode after a move; the next entry waits for it.
        /// </summary>
        private async Task ReleaseConfigMode(StandConnectCc connectedDevice)
        {
            try {
                await connectedDevice.ReleaseConfigMode(logger);
            }
            catch (Exception exception) {
                logger?.ForContext(GetType()).Error(exception, "Could not leave config mode.");
            }
        }

        /// <summary>
        /// Reads the standard data (position, moving state, errors) and waits for its answer.
        /// </summary>
        private async Task ReadStandardData(StandConnectCc connectedDevice)
        {
            if (!await connectedDevice.Do(CBConfigModeCommand.GetStandardData) || connectedDevice.Ack != null) {
                throw new InvalidOperationException("The control box did not give its standard data.");
            }

            HeightInInch = ToInch(connectedDevice.Position);
        }

        private void StartManualMove(Action start)
        {
            var connectedDevice = CheckConnected();
            var number = ++moveNumber;
            IsMoving = true;
            Follow(number, async () => {
                // Entering config mode here first lets its failure end the move instead of reaching
                // the use case's async void method.
                await pendingRelease;
                await EnterConfigMode(connectedDevice);
                start();
                return null;
            });
        }

        /// <summary>
        /// Starts a move and then reads the standard data until EndMove or another move, or, when
        /// <paramref name="start"/> gives a target, until the desk is there or stands still after
        /// moving; IsMoving falls then. A failed start or a box error ends the move.
        /// </summary>
        private void Follow(int number, Func<Task<int?>> start)
        {
            Run(async () => {
                var connectedDevice = device;
                var ended = true;
                int? target = null;
                try {
                    target = await start();
                    var hasMoved = false;
                    var watch = System.Diagnostics.Stopwatch.StartNew();
                    ended = target.HasValue;
                    while (number == moveNumber && watch.ElapsedMilliseconds < MoveTimeout) {
                        await Task.Delay(PollInterval);
                        await ReadStandardData(connectedDevice);
                        hasMoved |= connectedDevice.IsMoving;
                        if (ErrorCode != null) {
                            ended = true;
                            break;
                        }

                        if (target.HasValue && (connectedDevice.Position == target || hasMoved && !connectedDevice.IsMoving)) {
                            break;
                        }
                    }
                }
                finally {
                    if (number == moveNumber && ended) {
                        moveNumber++;
                        connectedDevice.ButtonState = 0;
                        if (!target.HasValue) {
                            configModeUseCases.StopMovingTable();
                        }

                        IsMoving = false;
                    }
                }
            }, "move the desk");
        }

        /// <summary>
        /// Runs <paramref name="action"/> without waiting for it; a failure is logged.
        /// </summary>
        private async void Run(Func<Task> action, string what)
        {
            try {
                await action();
            }
            catch (Exception exception) {
                logger?.ForContext(GetType()).Error(exception, $"Could not {what}.");
            }
        }

        private void DeviceOnPropertyChanged(object sender, PropertyChangedEventArgs eventArgs)
        {
            switch (eventArgs.PropertyName) {
                case nameof(StandConnectCc.IsConnected):
                    IsConnected = device?.IsConnected ?? false;
                    break;

                case nameof(StandConnectCc.Errors):
                    ErrorCode = device?.Errors.FirstOrDefault()?.ToString();
                    break;
            }
        }
        #endregion
    }
}
