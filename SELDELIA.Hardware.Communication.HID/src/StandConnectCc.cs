// Report layouts of the STAND.CONNECT CC as StandConnectCc speaks them; written down here once, and
// the simulated adapter in stubs/StandConnectSimulator answers exactly these. Reports to the adapter
// are sent as built; reports from it are 64 bytes, zero-padded. Words are 16-bit little-endian.
//
// Adapter reports (byte 0 report id, byte 1 number of data bytes):
//   0x0A config   -> {0x0A, 0x02, mode, 0x00} (ConfigurationModeHandler; mode 0 normal, 1 config)
//                 <- {0x0A, 0x02, state, mode}: state 0 normal, 27 config mode with the box answering,
//                    25 config mode without the box, 0xFF mode refused (state bits: 0x01 the adapter is
//                    bus master, 0x02 the box answered, 0x08 config mode, 0x10 manual set passed on). Config mode is held while the mode is
//                    resent (ConfigurationModeHandler repeats it every 1.5 s) and drops 4 s after.
//   0x0B wake     -> {0x0B, 0x01, 0x02} (AwakeHandler)
//                 <- {0x0B, 0x02, active, busMode}: active 1 when the box is awake; busMode CBBusMode.
//   0x0C version  -> {0x0C, 0x00}
//                 <- {0x0C, 0x0B, serial[5], letter, major << 4 | minor, yy, mm, dd, build}
//                    (ModuleVersionForHidModule)
//   0x0D reset    -> {0x0D, 0x00}: the adapter drops config mode; no answer.
// Bus frames to and from a module (length = 3 + number of data bytes):
//   -> {0x01, command (CBConfigModeCommand), length, moduleId, data...}
//   <- {0x01, command, length, moduleId, payload...}
//   <- {0x02, command, 0x04, moduleId, code}: acknowledgement; code 0 done, 1 refused (needs config
//      mode), 2 invalid data, 3 the module did not answer (absent or asleep).
// Commands: data sent, then the answer's payload from byte 4 on:
//   GetModuleVersion        -: serial[5], letter, major << 4 | minor, build, dd, mm, yy, 0, project
//                              (ASCII), 0, 0 (ModuleVersion)
//   GetStandardData         -: bytes 4..26 as StandardData reads them, then 27 State1, 28 State3,
//                              29 Error1, 30 Error2, 31 Error3 (StandControlC1ModuleControlBox)
//   ManualSet               toDo (0x10 up, 0x20 down, 0 stop; config mode), no answer
//   ButtonState             buttons (0x10 up, 0x20 down, 0x01/0x02/0x04/0x08 drive to memory 1-4),
//                           no answer; ManualSet and ButtonState move only while repeated (400 ms)
//   GetAdcValues            -: current M1, M2 (10 mA), DMS M1, M2, extern, supply (10 mV) (AdcValues)
//   GetDisplayData          -: offset (mm), pitch, display parameter 1, display parameter 2
//   WriteDisplayParameters  p1, p2 (words): answered like GetDisplayData once stored (slow)
//   ReadMemoryPositions     -: four positions (words, HALL ticks)
//   WriteMemoryPosition     slot (0-3), position (word): slot, stored position
//   ReadParameter           index (word): index, value (ControlBoxParameter)
//   WriteParameter          index, value (words): index, stored value
//   GetLifeData             -: as ControlBoxLifeData reads it
//   GetHistoryEventCount    -: count
//   GetHistoryEvent         number (0 the oldest): as ControlBoxHistoryEvent reads it
//   GetLastTravelData       -: as StandControlC1LastTravelData reads it
//   ExecuteJob              job (CBJob): acknowledgement
//   Reset                   -: acknowledgement, then the box restarts and comes back asleep
//   SetPwm                  direction (0 up, 1 down), duty (percent, 0 stops; PWMState): ack.
//   SetSerialNumber         serial[5] (as General.GenerateSerialNumber builds it): ack.
//   SetCalibration          motor 1, motor 2, voltage (words): ack.
//   ReadCalibration         -: motor 1, motor 2, voltage (words)
// Boot loader (the module stops its firmware and answers only these and Reset):
//   EnterBootLoader         -: ack.
//   SetLowLevelBootLoader   -: ack, then the module restarts straight into its boot loader
//   GetBootLoaderInfo       -: as BootLoaderInfo reads it (start address, block size, flash
//                              size, EEPROM bytes, firmware id, write mode, serial, version)
//   AllocateFlashMemory     IFirmware.MemoryAllocationBits (flash size 4 bytes, EEPROM bytes 2): ack.
//   ClearFlashMemory        -: ack once erased (slow)
//   WriteFlashMemory        address (4 bytes), block (up to 56 bytes): ack; flash must be cleared
//   MakeFirmwareRunnable    CRC (word, the byte sum of the image): ack, code 2 when it differs
//   RunFirmware             CRC (word): ack; the module starts the flashed firmware
//   ReleaseBootLoader       -: ack; the module runs its firmware when it is runnable
// Commands that change the box need config mode; reading ones need an awake box only.
using Hid.Net;
using MvvmHelpers;
using SELDELIA.Hardware.Common;
using SELDELIA.Hardware.Common.Entities;
using SELDELIA.Hardware.Common.Interfaces;
using SELDELIA.Hardware.Communication.HID.Handlers;
using SELDELIA.Hardware.Enums;
using SELDELIA.Utilities;
using Serilog;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace SELDELIA.Hardware.Communication.HID
{
    /// <summary>
    /// SELDELIA STAND.CONNECT CC: the USB HID adapter and the control box behind it.
    /// </summary>
    public class StandConnectCc : ObservableObject, IAdapterDevice
    {
        #region Report ids

        private const byte BusReport = 0x01;
        private const byte AckReport = 0x02;
        private const byte ConfigReport = 0x0A;
        private const byte WakeReport = 0x0B;
        private const byte VersionReport = 0x0C;
        private const byte ResetReport = 0x0D;

        /// <summary>
        /// Config mode state the adapter reports while the box follows it.
        /// </summary>
        private const byte ConfigModeActive = 27;

        /// <summary>
        /// Manual set and button state are repeated this often while held.
        /// </summary>
        private const int RepeatInterval = 100;

        private const byte DefaultModule = 1;

        #endregion

        #region Fields

        private readonly IHidDevice _device;
        private readonly object _sync = new object();
        private readonly List<Waiter> _waiters = new List<Waiter>();
        private readonly Dictionary<int, IControlBoxModule> _modules = new Dictionary<int, IControlBoxModule>();
        private CommunicationHandler _communicationHandler;
        private AwakeHandler _awakeHandler;
        private CancellationTokenSource _awakeCancellation;
        private int _keepAwakeCount;
        private ConfigurationModeHandler _configurationModeHandler;
        private byte _configurationMode;
        private byte _requestedConfigMode;
        private CancellationTokenSource _manualSetCancellation;
        private int _buttonStateSending;

        private class Waiter
        {
            public Func<byte[], bool> Match;
            public TaskCompletionSource<byte[]> Answer;
        }

        #endregion

        public StandConnectCc(IHidDevice device)
        {
            _device = device ?? throw new ArgumentNullException(nameof(device));
        }

        #region Device

        public ILogger Logger { get; set; }

        public void Connect()
        {
            if (IsConnected) return;
            Logger?.ForContext(GetType()).Information("Connect");
            try
            {
                if (!_device.IsInitialized) _device.InitializeAsync().GetAwaiter().GetResult();
            }
            catch (Exception e)
            {
                Logger?.ForContext(GetType()).Error(e, "Connect");
                return;
            }
            StopCommunication();
            _communicationHandler = new CommunicationHandler(_device) { Delay = _communicationDelay };
            _communicationHandler.StreamReadEvent += OnStreamRead;
            _communicationHandler.DeviceNotReachable += OnDeviceNotReachable;
            _communicationHandler.CommunicateContinuesly();
            IsConnected = true;
            AddRunningTask(GetModuleVersionForHidModule());
        }

        private string _serialNumber;
        public string SerialNumber
        {
            get => _serialNumber;
            private set => SetProperty(ref _serialNumber, value);
        }

        private bool _isConnected;
        public bool IsConnected
        {
            get => _isConnected;
            private set => SetProperty(ref _isConnected, value);
        }

        public void Disconnect()
        {
            Logger?.ForContext(GetType()).Information("Disconnect");
            _manualSetCancellation?.Cancel();
            _buttonStateSending = 0;
            while (_keepAwakeCount > 0) StopKeepBoxAwake();
            StopConfigurationModeHandler();
            StopCommunication();
            IsConnected = false;
        }

        /// <summary>
        /// Ends the reading; a read already waiting on the device still takes the next report.
        /// </summary>
        private void StopCommunication()
        {
            if (_communicationHandler == null) return;
            _communicationHandler.Stop();
            _communicationHandler.StreamReadEvent -= OnStreamRead;
            _communicationHandler.DeviceNotReachable -= OnDeviceNotReachable;
            _communicationHandler = null;
        }

        /// <summary>
        /// The adapter drives the bus (config mode state bit 0).
        /// </summary>
        public bool IsBusMaster => (ConfigMode & 0x01) == 0x01;

        private CBBusMode _controlBoxBusMode;
        public CBBusMode ControlBoxBusMode
        {
            get => _controlBoxBusMode;
            private set => SetProperty(ref _controlBoxBusMode, value);
        }

        private bool _bootLoaderIsAlive;
        public bool BootLoaderIsAlive
        {
            get => _bootLoaderIsAlive;
            private set => SetProperty(ref _bootLoaderIsAlive, value);
        }

        private byte _configMode;
        public byte ConfigMode
        {
            get => _configMode;
            private set
            {
                if (SetProperty(ref _configMode, value)) OnPropertyChanged(nameof(IsBusMaster));
            }
        }

        private bool _controlBoxIsActive;
        public bool ControlBoxIsActive
        {
            get => _controlBoxIsActive;
            private set => SetProperty(ref _controlBoxIsActive, value);
        }

        private ADBootloaderMode _bootLoaderMode;
        public ADBootloaderMode BootLoaderMode
        {
            get => _bootLoaderMode;
            private set => SetProperty(ref _bootLoaderMode, value);
        }

        private bool _isEnumerating;
        /// <summary>
        /// True while a module version query is on the bus.
        /// </summary>
        public bool IsEnumerating
        {
            get => _isEnumerating;
            private set => SetProperty(ref _isEnumerating, value);
        }

        private IBootLoaderInfo _bootLoaderInfo;
        public IBootLoaderInfo BootLoaderInfo
        {
            get => _bootLoaderInfo;
            private set => SetProperty(ref _bootLoaderInfo, value);
        }

        public void ExecuteJob(CBJob job)
        {
            Logger?.ForContext(GetType()).Information("ExecuteJob {Job}", job);
            Ack = null;
            AckCommand = null;
            AddRunningTask(Send(BusFrame(CBConfigModeCommand.ExecuteJob, DefaultModule, (byte)job)));
        }

        private bool _flashMemoryAllocated;
        public bool FlashMemoryAllocated
        {
            get => _flashMemoryAllocated;
            private set => SetProperty(ref _flashMemoryAllocated, value);
        }

        private bool _flashMemoryCleared;
        public bool FlashMemoryCleared
        {
            get => _flashMemoryCleared;
            private set => SetProperty(ref _flashMemoryCleared, value);
        }

        private long _flashMemoryAddress;
        public long FlashMemoryAddress
        {
            get => _flashMemoryAddress;
            private set => SetProperty(ref _flashMemoryAddress, value);
        }

        private bool _firmwareRunning;
        public bool FirmwareRunning
        {
            get => _firmwareRunning;
            private set => SetProperty(ref _firmwareRunning, value);
        }

        private byte _buttonState;
        public byte ButtonState
        {
            get => _buttonState;
            set => SetProperty(ref _buttonState, value);
        }

        private byte _motorControlStatus1;
        public byte MotorControlStatus1
        {
            get => _motorControlStatus1;
            set => SetProperty(ref _motorControlStatus1, value);
        }

        private byte _motorControlStatus3;
        public byte MotorControlStatus3
        {
            get => _motorControlStatus3;
            set => SetProperty(ref _motorControlStatus3, value);
        }

        private byte _motorControlError3;
        public byte MotorControlError3
        {
            get => _motorControlError3;
            set => SetProperty(ref _motorControlError3, value);
        }

        private IControlBoxLastTravelData _lastTravelData;
        public IControlBoxLastTravelData LastTravelData
        {
            get => _lastTravelData;
            set => SetProperty(ref _lastTravelData, value);
        }

        #endregion

        #region Configuration

        private int? _ack;
        public int? Ack
        {
            get => _ack;
            set => SetProperty(ref _ack, value);
        }

        private CBConfigModeCommand? _ackCommand;
        public CBConfigModeCommand? AckCommand
        {
            get => _ackCommand;
            set => SetProperty(ref _ackCommand, value);
        }

        /// <summary>
        /// True while config mode is being resent to the adapter.
        /// </summary>
        public bool RunConfigMode => _configurationModeHandler?.IsRunning == true;

        public Task<bool> Do(CBConfigModeCommand command, int trials = 3, int timeout = 500)
        {
            return Do(command, DefaultModule, trials, timeout);
        }

        public async Task<bool> Do(CBConfigModeCommand command, short moduleId, int trials = 3, int timeout = 500)
        {
            Logger?.ForContext(GetType()).Information("Do {Command} on {ModuleId}", command, moduleId);
            Ack = null;
            AckCommand = null;
            var answer = await BusRequest(command, moduleId, new byte[0], trials, timeout);
            // The adapter's acknowledgement that the module did not answer is no acknowledgement.
            return answer != null && !(answer[0] == AckReport && answer[4] == 3);
        }

        public async Task<bool> GetLastTravelData(int id, int trials = 5, int timeout = 500)
        {
            Logger?.ForContext(GetType()).Information("GetLastTravelData");
            var answer = await BusRequest(CBConfigModeCommand.GetLastTravelData, id, new byte[0], trials, timeout);
            return IsData(answer);
        }

        public Task<IControlBoxLifeData> GetControlBoxLifeData(int trials = 5, int timeout = 500)
        {
            return GetControlBoxLifeData(DefaultModule, trials, timeout);
        }

        public async Task<IControlBoxLifeData> GetControlBoxLifeData(short moduleId, int trials = 5, int timeout = 500)
        {
            Logger?.ForContext(GetType()).Information("GetControlBoxLifeData");
            var answer = await BusRequest(CBConfigModeCommand.GetLifeData, moduleId, new byte[0], trials, timeout);
            if (!IsData(answer)) return null;
            LifeData = new ControlBoxLifeData(answer);
            return LifeData;
        }

        /// <summary>
        /// Life data of the control box as last read by GetControlBoxLifeData or TryGetLifeData.
        /// </summary>
        private IControlBoxLifeData _lifeData;
        public IControlBoxLifeData LifeData
        {
            get => _lifeData;
            private set => SetProperty(ref _lifeData, value);
        }

        public override string ToString()
        {
            return $"SELDELIA STAND.CONNECT CC {SerialNumber}";
        }

        public bool Equals(IAdapterDevice other)
        {
            if (other == null) return false;
            if (ReferenceEquals(this, other)) return true;
            return SerialNumber != null && SerialNumber == other.SerialNumber;
        }

        public int CompareTo(IAdapterDevice other)
        {
            return string.CompareOrdinal(SerialNumber, other?.SerialNumber);
        }

        #endregion

        #region Bootloader

        private int? _inBootLoaderModuleId;
        public int? InBootLoaderModuleId
        {
            get => _inBootLoaderModuleId;
            private set => SetProperty(ref _inBootLoaderModuleId, value);
        }

        private string _inBootLoaderModuleSerialNumber;
        public string InBootLoaderModuleSerialNumber
        {
            get => _inBootLoaderModuleSerialNumber;
            private set => SetProperty(ref _inBootLoaderModuleSerialNumber, value);
        }

        private byte _writeMode;
        public byte WriteMode
        {
            get => _writeMode;
            private set => SetProperty(ref _writeMode, value);
        }

        private bool _wroteSerialNumberSuccessful;
        public bool WroteSerialNumberSuccessful
        {
            get => _wroteSerialNumberSuccessful;
            private set => SetProperty(ref _wroteSerialNumberSuccessful, value);
        }

        private bool _adcValuesRequestDone;
        public bool AdcValuesRequestDone
        {
            get => _adcValuesRequestDone;
            private set => SetProperty(ref _adcValuesRequestDone, value);
        }

        private byte[] _adcValuesRaw;
        public byte[] AdcValuesRaw
        {
            get => _adcValuesRaw;
            private set => SetProperty(ref _adcValuesRaw, value);
        }

        private IAdcValues _adcValues;
        public IAdcValues AdcValues
        {
            get => _adcValues;
            private set => SetProperty(ref _adcValues, value);
        }

        private bool _responseOnLastCalibrationRequest;
        public bool ResponseOnLastCalibrationRequest
        {
            get => _responseOnLastCalibrationRequest;
            private set => SetProperty(ref _responseOnLastCalibrationRequest, value);
        }

        private int _calibrationValueM1;
        public int CalibrationValueM1
        {
            get => _calibrationValueM1;
            set => SetProperty(ref _calibrationValueM1, value);
        }

        private int _calibrationValueM2;
        public int CalibrationValueM2
        {
            get => _calibrationValueM2;
            set => SetProperty(ref _calibrationValueM2, value);
        }

        private int _calibrationValueU;
        public int CalibrationValueU
        {
            get => _calibrationValueU;
            private set => SetProperty(ref _calibrationValueU, value);
        }

        /// <summary>
        /// Sends the wake report until the box answers as awake; a sleeping box needs a moment, so
        /// a trial that finds it still asleep waits a fifth of the timeout before the next.
        /// </summary>
        public async Task<bool> WakeControlBox(int trials = 5, int timeout = 1000)
        {
            Logger?.ForContext(GetType()).Information("WakeControlBox");
            for (int trial = 0; trial < trials; trial++)
            {
                if (await WakeOnce(timeout)) return true;
                await Task.Delay(timeout / 5);
            }
            return false;
        }

        /// <summary>
        /// Restarts the box and waits until it answers the wake report as awake again.
        /// </summary>
        public async Task<bool> ResetControlBox(int timeout = 4000, int delay = 100)
        {
            Logger?.ForContext(GetType()).Information("ResetControlBox");
            var until = DateTime.Now.AddMilliseconds(timeout);
            if (!await Acknowledged(CBConfigModeCommand.Reset, DefaultModule, new byte[0], 1, timeout)) return false;
            ControlBoxIsActive = false;
            while (DateTime.Now < until)
            {
                await Task.Delay(delay);
                if (await WakeOnce(delay)) return true;
            }
            return false;
        }

        public async Task<IModuleVersion> GetModuleVersionForHidModule(int trials = 5, int delay = 200)
        {
            Logger?.ForContext(GetType()).Information("GetModuleVersionForHidModule");
            var answer = await Request(new byte[] { VersionReport, 0 }, r => r[0] == VersionReport, trials, delay);
            if (answer == null) return null;
            ModuleDataPart2 = answer;
            var version = new ModuleVersionForHidModule(answer);
            SerialNumber = version.SerialNumber.SerialNumberString;
            return version;
        }

        public async Task<IModuleVersion> GetModuleVersion(int id, int trials = 5, int delay = 200)
        {
            Logger?.ForContext(GetType()).Information("GetModuleVersion {Id}", id);
            IsEnumerating = true;
            try
            {
                var answer = await BusRequest(CBConfigModeCommand.GetModuleVersion, id, new byte[0], trials, delay);
                if (!IsData(answer)) return null;
                ModuleDataPart1 = answer;
                var version = new ModuleVersion(answer);
                lock (_modules)
                {
                    if (!_modules.ContainsKey(id))
                    {
                        _modules[id] = CreateModule(id, (ModuleType)version.SerialNumber.Type);
                    }
                }
                OnPropertyChanged(nameof(ControlBoxModules));
                return version;
            }
            finally
            {
                IsEnumerating = false;
            }
        }

        /// <summary>
        /// Restarts the module into its boot loader and waits until the boot loader answers.
        /// </summary>
        public async Task<bool> SetLowLevelBootLoader(byte moduleId, int timeout = 4000)
        {
            Logger?.ForContext(GetType()).Information("SetLowLevelBootLoader {ModuleId}", moduleId);
            var until = DateTime.Now.AddMilliseconds(timeout);
            if (!await Acknowledged(CBConfigModeCommand.SetLowLevelBootLoader, moduleId, new byte[0], 1, timeout)) return false;
            while (DateTime.Now < until)
            {
                await Task.Delay(100);
                var answer = await BusRequest(CBConfigModeCommand.GetBootLoaderInfo, moduleId, new byte[0], 1, 200);
                if (IsData(answer))
                {
                    ApplyBootLoaderInfo(moduleId, answer);
                    BootLoaderMode = ADBootloaderMode.LowLevelBootLoader;
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Config mode is answered with state 27, normal mode with 0.
        /// </summary>
        public Task<bool> SetHidConfiguration(ADConfigMode configMode, int trials = 5, int timeout = 1000, int delay = 25)
        {
            byte expected = configMode == ADConfigMode.ConfigMode ? ConfigModeActive : (byte)0;
            return SetHidConfiguration((byte)configMode, expected, trials, timeout, delay);
        }

        /// <summary>
        /// Sends the mode and waits for the adapter to report the expected state; a mode other than
        /// 0 is then resent by the ConfigurationModeHandler so the adapter holds it.
        /// </summary>
        public async Task<bool> SetHidConfiguration(byte configMode, byte expectedResult, int trials = 5, int timeout = 1000, int delay = 25)
        {
            Logger?.ForContext(GetType()).Information("SetHidConfiguration {Mode}", configMode);
            // Normal mode must not be overwritten by a config mode still being resent.
            if (configMode == 0) StopConfigurationModeHandler();
            var previousMode = _requestedConfigMode;
            _requestedConfigMode = configMode;
            for (int trial = 0; trial < trials; trial++)
            {
                var answer = await Request(new byte[] { ConfigReport, 0x02, configMode, 0x00 }, r => r[0] == ConfigReport && r[3] == configMode, 1, timeout);
                if (answer == null || answer[2] != expectedResult)
                {
                    await Task.Delay(delay);
                    continue;
                }
                if (configMode != 0 && (_configurationModeHandler == null || _configurationMode != configMode))
                {
                    StopConfigurationModeHandler();
                    _configurationModeHandler = new ConfigurationModeHandler(_device);
                    _configurationMode = configMode;
                    _configurationModeHandler.DeviceNotReachable += OnDeviceNotReachable;
                    _configurationModeHandler.WriteContinuously(configMode, CancellationToken.None);
                    OnPropertyChanged(nameof(RunConfigMode));
                }
                return true;
            }
            _requestedConfigMode = configMode == 0 ? (byte)0 : previousMode;
            return false;
        }

        private void StopConfigurationModeHandler()
        {
            if (_configurationModeHandler == null) return;
            _configurationModeHandler.DeviceNotReachable -= OnDeviceNotReachable;
            _configurationModeHandler.Stop();
            _configurationModeHandler.Dispose();
            _configurationModeHandler = null;
            OnPropertyChanged(nameof(RunConfigMode));
        }

        public async Task<bool> AllocateFlashMemory(byte[] memoryDefinition, int trials = 5, int timeout = 4000, int delay = 250)
        {
            Logger?.ForContext(GetType()).Information("AllocateFlashMemory");
            FlashMemoryCleared = false;
            FlashMemoryAllocated = await Acknowledged(CBConfigModeCommand.AllocateFlashMemory, BootLoaderModule, memoryDefinition, trials, timeout, delay);
            return FlashMemoryAllocated;
        }

        public async Task<bool> ClearFlashMemory(int timeout, int trials = 2)
        {
            Logger?.ForContext(GetType()).Information("ClearFlashMemory");
            FlashMemoryCleared = await Acknowledged(CBConfigModeCommand.ClearFlashMemory, BootLoaderModule, new byte[0], trials, timeout);
            return FlashMemoryCleared;
        }

        public Task<bool> MakeFirmwareRunnable(int crc, int timeout, int trials = 2)
        {
            return MakeFirmwareRunnable(Words(crc), timeout, trials);
        }

        /// <summary>
        /// The module compares the CRC with the byte sum of what it was sent and refuses a difference.
        /// </summary>
        public Task<bool> MakeFirmwareRunnable(byte[] crc, int timeout, int trials = 2)
        {
            Logger?.ForContext(GetType()).Information("MakeFirmwareRunnable");
            return Acknowledged(CBConfigModeCommand.MakeFirmwareRunnable, BootLoaderModule, crc, trials, timeout);
        }

        public Task<bool> RunFirmware(int crc, int timeout, int trials = 2)
        {
            return RunFirmware(Words(crc), timeout, trials);
        }

        public async Task<bool> RunFirmware(byte[] crc, int timeout, int trials = 2)
        {
            Logger?.ForContext(GetType()).Information("RunFirmware");
            if (!await Acknowledged(CBConfigModeCommand.RunFirmware, BootLoaderModule, crc, trials, timeout)) return false;
            FirmwareRunning = true;
            BootLoaderIsAlive = false;
            return true;
        }

        /// <summary>
        /// Starts the AwakeHandler; nested starts are counted and only the last stop ends it.
        /// </summary>
        public void StartKeepBoxAwake()
        {
            Logger?.ForContext(GetType()).Information("StartKeepBoxAwake");
            if (_keepAwakeCount++ > 0) return;
            _awakeCancellation = new CancellationTokenSource();
            _awakeHandler = new AwakeHandler(_device);
            _awakeHandler.DeviceNotReachable += OnDeviceNotReachable;
            _awakeHandler.KeepAwake(_awakeCancellation.Token);
        }

        public void StopKeepBoxAwake()
        {
            Logger?.ForContext(GetType()).Information("StopKeepBoxAwake");
            if (_keepAwakeCount == 0 || --_keepAwakeCount > 0) return;
            _awakeHandler.DeviceNotReachable -= OnDeviceNotReachable;
            _awakeHandler.Dispose();
            _awakeCancellation.Cancel();
            _awakeHandler = null;
        }

        /// <summary>
        /// Forgets what earlier requests left behind: acknowledgement, errors, ADC values, results of
        /// the service requests and the flash progress.
        /// </summary>
        public void Clear()
        {
            Logger?.ForContext(GetType()).Information("Clear");
            Ack = null;
            AckCommand = null;
            Errors = new List<IControlBoxError>();
            AdcValuesRequestDone = false;
            AdcValuesRaw = null;
            AdcValues = null;
            WroteSerialNumberSuccessful = false;
            ResponseOnLastCalibrationRequest = false;
            FlashMemoryAllocated = false;
            FlashMemoryCleared = false;
            FlashMemoryAddress = 0;
        }

        /// <summary>
        /// Module 0 is the adapter itself: it drops config mode, so config mode is no longer resent.
        /// Any other module restarts.
        /// </summary>
        public void DoReset(int module = 0)
        {
            Logger?.ForContext(GetType()).Information("DoReset {Module}", module);
            if (module == 0)
            {
                StopConfigurationModeHandler();
                _requestedConfigMode = 0;
                AddRunningTask(Send(new byte[] { ResetReport, 0 }));
                ConfigMode = 0;
            }
            else
            {
                AddRunningTask(Send(BusFrame(CBConfigModeCommand.Reset, module)));
            }
        }

        public Task<bool> SetPwm(int module = 1, int direction = 0, PWMState value = PWMState.OFF, int trials = 5, int timeout = 1000)
        {
            return SetPwm(module, direction, (int)value, trials, timeout);
        }

        /// <summary>
        /// Value is the duty in percent; direction 0 drives up, 1 down.
        /// </summary>
        public Task<bool> SetPwm(int module = 1, int direction = 0, int value = 0, int trials = 5, int timeout = 1000)
        {
            Logger?.ForContext(GetType()).Information("SetPwm {Direction} {Value}", direction, value);
            return Acknowledged(CBConfigModeCommand.SetPwm, module, new[] { (byte)direction, (byte)value }, trials, timeout);
        }

        public async Task<bool> SetSerialNumber(byte[] serialNumber, int trials = 5, int timeout = 1000)
        {
            Logger?.ForContext(GetType()).Information("SetSerialNumber");
            WroteSerialNumberSuccessful = false;
            WroteSerialNumberSuccessful = await Acknowledged(CBConfigModeCommand.SetSerialNumber, DefaultModule, serialNumber, trials, timeout);
            return WroteSerialNumberSuccessful;
        }

        public async Task<bool> SetCalibration(int motor1, int motor2, int voltage, int module = 1, int trials = 5, int timeout = 1000)
        {
            Logger?.ForContext(GetType()).Information("SetCalibration");
            ResponseOnLastCalibrationRequest = false;
            ResponseOnLastCalibrationRequest = await Acknowledged(CBConfigModeCommand.SetCalibration, module, Words(motor1, motor2, voltage), trials, timeout);
            return ResponseOnLastCalibrationRequest;
        }

        public async Task<bool> GetAdcValues(int module = 1, int trials = 5, int timeout = 1000)
        {
            AdcValuesRequestDone = false;
            var answer = await BusRequest(CBConfigModeCommand.GetAdcValues, module, new byte[0], trials, timeout);
            return IsData(answer) && AdcValuesRequestDone;
        }

        #endregion

        #region HID

        private int? _offset;
        public int? Offset
        {
            get => _offset;
            set => SetProperty(ref _offset, value);
        }

        private int _displayParameter1;
        public int DisplayParameter1
        {
            get => _displayParameter1;
            set => SetProperty(ref _displayParameter1, value);
        }

        private int _displayParameter2;
        public int DisplayParameter2
        {
            get => _displayParameter2;
            set => SetProperty(ref _displayParameter2, value);
        }

        private ushort[] _memoryPositions;
        public ushort[] MemoryPositions
        {
            get => _memoryPositions;
            set => SetProperty(ref _memoryPositions, value);
        }

        /// <summary>
        /// Raw answer of the last bus module version read.
        /// </summary>
        private byte[] _moduleDataPart1;
        public byte[] ModuleDataPart1
        {
            get => _moduleDataPart1;
            set => SetProperty(ref _moduleDataPart1, value);
        }

        /// <summary>
        /// Raw answer of the last version read of the adapter itself.
        /// </summary>
        private byte[] _moduleDataPart2;
        public byte[] ModuleDataPart2
        {
            get => _moduleDataPart2;
            set => SetProperty(ref _moduleDataPart2, value);
        }

        #endregion

        #region Control Box

        private int _position;
        public int Position
        {
            get => _position;
            set => SetProperty(ref _position, value);
        }

        private bool _isReferencing;
        public bool IsReferencing
        {
            get => _isReferencing;
            set => SetProperty(ref _isReferencing, value);
        }

        private bool _isMoving;
        public bool IsMoving
        {
            get => _isMoving;
            set => SetProperty(ref _isMoving, value);
        }

        private bool _hasStopped;
        public bool HasStopped
        {
            get => _hasStopped;
            set => SetProperty(ref _hasStopped, value);
        }

        private List<IControlBoxError> _errors = new List<IControlBoxError>();
        public List<IControlBoxError> Errors
        {
            get => _errors;
            set => SetProperty(ref _errors, value);
        }

        private bool _isCalibrating;
        public bool IsCalibrating
        {
            get => _isCalibrating;
            set => SetProperty(ref _isCalibrating, value);
        }

        private int _communicationDelay;
        /// <summary>
        /// Pause in milliseconds between two reads of the adapter.
        /// </summary>
        public int CommunicationDelay
        {
            get => _communicationDelay;
            set
            {
                if (SetProperty(ref _communicationDelay, value) && _communicationHandler != null)
                {
                    _communicationHandler.Delay = value;
                }
            }
        }

        private IStandardData _standardData;
        public IStandardData StandardData
        {
            get => _standardData;
            set => SetProperty(ref _standardData, value);
        }

        /// <summary>
        /// Asks the box for its standard data; the answer updates StandardData, Position, the
        /// moving state and Errors when it arrives.
        /// </summary>
        public void GetStandardData()
        {
            AddRunningTask(Send(BusFrame(CBConfigModeCommand.GetStandardData, DefaultModule)));
        }

        public async Task<bool> TryGetLifeData(int timeout)
        {
            return await GetControlBoxLifeData(1, timeout) != null;
        }

        public Task<bool> WriteParameter(IControlBoxParameter parameter, int moduleId = 1, int trials = 5, int timeout = 1000)
        {
            return WriteParameter(moduleId, parameter, trials, timeout);
        }

        public async Task<bool> WriteParameter(int module, IControlBoxParameter parameter, int trials = 5, int timeout = 500)
        {
            Logger?.ForContext(GetType()).Information("WriteParameter {Index}", parameter.Index);
            var answer = await BusRequest(CBConfigModeCommand.WriteParameter, module, Words(parameter.Index, parameter.Value), trials, timeout, r => new ControlBoxParameter(r).Index == parameter.Index);
            return IsData(answer) && new ControlBoxParameter(answer).Value == parameter.Value;
        }

        private ObservableCollection<IControlBoxParameter> _controlBoxParameters = new ObservableCollection<IControlBoxParameter>();
        public ObservableCollection<IControlBoxParameter> ControlBoxParameters
        {
            get => _controlBoxParameters;
            set => SetProperty(ref _controlBoxParameters, value);
        }

        public Task<IControlBoxParameter> ReadParameter(int index, int timeout = 1000)
        {
            return ReadParameter((short)index, DefaultModule, timeout);
        }

        public async Task<IControlBoxParameter> ReadParameter(short index, short moduleId, int timeout = 1000)
        {
            Logger?.ForContext(GetType()).Information("ReadParameter {Index}", index);
            var answer = await BusRequest(CBConfigModeCommand.ReadParameter, moduleId, Words(index), 1, timeout, r => new ControlBoxParameter(r).Index == index);
            if (!IsData(answer)) return null;
            return new ControlBoxParameter(answer);
        }

        private int? _pitch;
        public int? Pitch
        {
            get => _pitch;
            set => SetProperty(ref _pitch, value);
        }

        public async Task<bool> EnterBootLoader(byte id, int trials = 3, int timeout = 1500)
        {
            Logger?.ForContext(GetType()).Information("EnterBootLoader {Id}", id);
            if (!await Acknowledged(CBConfigModeCommand.EnterBootLoader, id, new byte[0], trials, timeout)) return false;
            InBootLoaderModuleId = id;
            BootLoaderIsAlive = true;
            BootLoaderMode = ADBootloaderMode.BootLoader;
            FirmwareRunning = false;
            FlashMemoryAllocated = false;
            FlashMemoryCleared = false;
            return true;
        }

        /// <summary>
        /// Ends the boot loader session; the module runs its firmware again.
        /// </summary>
        public async Task<bool> ReleaseBootLoader(int trials = 2, int timeout = 300)
        {
            Logger?.ForContext(GetType()).Information("ReleaseBootLoader");
            if (!await Acknowledged(CBConfigModeCommand.ReleaseBootLoader, BootLoaderModule, new byte[0], trials, timeout)) return false;
            BootLoaderIsAlive = false;
            FirmwareRunning = true;
            InBootLoaderModuleId = null;
            InBootLoaderModuleSerialNumber = null;
            BootLoaderMode = ADBootloaderMode.Undefined;
            return true;
        }

        public async Task<IBootLoaderInfo> GetBootLoaderInfo(int trials = 2, int timeout = 200)
        {
            Logger?.ForContext(GetType()).Information("GetBootLoaderInfo");
            int module = BootLoaderModule;
            var answer = await BusRequest(CBConfigModeCommand.GetBootLoaderInfo, module, new byte[0], trials, timeout);
            if (!IsData(answer))
            {
                BootLoaderIsAlive = false;
                return null;
            }
            ApplyBootLoaderInfo(module, answer);
            return BootLoaderInfo;
        }

        /// <summary>
        /// Sends firmware.Raw from FirstAddress on, MaxBytes bytes, to the flash from
        /// flashMemoryAddress on; FlashMemoryAddress follows each block. A block up to 56 bytes fits
        /// in one report.
        /// </summary>
        public async Task<bool> WriteFlashMemoryAddress(long flashMemoryAddress, IFirmware firmware, int bytesPerBlock, int timeout = 100, int waitTimeAfterUpload = 1600)
        {
            Logger?.ForContext(GetType()).Information("WriteFlashMemoryAddress {Address:X}", flashMemoryAddress);
            int module = BootLoaderModule;
            FlashMemoryAddress = flashMemoryAddress;
            for (long offset = 0; offset < firmware.MaxBytes; offset += bytesPerBlock)
            {
                var block = SELDELIA.Hardware.Common.Utilities.Utilities.SliceBytes(firmware.Raw, (int)(firmware.FirstAddress + offset), (int)Math.Min(bytesPerBlock, firmware.MaxBytes - offset));
                var address = flashMemoryAddress + offset;
                var data = new[] { (byte)address, (byte)(address >> 8), (byte)(address >> 16), (byte)(address >> 24) }.Concat(block).ToArray();
                if (!await Acknowledged(CBConfigModeCommand.WriteFlashMemory, module, data, 3, timeout)) return false;
                FlashMemoryAddress = address + block.Length;
            }
            await Task.Delay(waitTimeAfterUpload);
            return true;
        }

        public async Task<bool> ReadCalibration(int module = 1, int trials = 5, int timeout = 1000)
        {
            Logger?.ForContext(GetType()).Information("ReadCalibration");
            var answer = await BusRequest(CBConfigModeCommand.ReadCalibration, module, new byte[0], trials, timeout);
            ResponseOnLastCalibrationRequest = IsData(answer);
            if (!ResponseOnLastCalibrationRequest) return false;
            CalibrationValueM1 = answer[4] | (answer[5] << 8);
            CalibrationValueM2 = answer[6] | (answer[7] << 8);
            CalibrationValueU = answer[8] | (answer[9] << 8);
            return true;
        }

        private List<Task> _runningTasks = new List<Task>();
        public List<Task> RunningTasks
        {
            get => _runningTasks;
            set => SetProperty(ref _runningTasks, value);
        }

        public Task<IControlBoxHistoryEvent[]> GetControlBoxHistoryEvents()
        {
            return GetControlBoxHistoryEvents(DefaultModule);
        }

        /// <summary>
        /// Reads the number of events, then each event; the result is sorted newest first. An
        /// event that does not come is left out.
        /// </summary>
        public async Task<IControlBoxHistoryEvent[]> GetControlBoxHistoryEvents(short moduleId)
        {
            Logger?.ForContext(GetType()).Information("GetControlBoxHistoryEvents");
            var count = await BusRequest(CBConfigModeCommand.GetHistoryEventCount, moduleId, new byte[0], 5, 500);
            if (!IsData(count)) return new IControlBoxHistoryEvent[0];
            var events = new List<ControlBoxHistoryEvent>();
            for (int number = 0; number < count[4]; number++)
            {
                var answer = await BusRequest(CBConfigModeCommand.GetHistoryEvent, moduleId, new[] { (byte)number }, 5, 500, r => r[4] == number);
                if (IsData(answer)) events.Add(new ControlBoxHistoryEvent(answer));
            }
            events.Sort();
            return events.ToArray<IControlBoxHistoryEvent>();
        }

        /// <summary>
        /// Repeats the current ButtonState until it is set to 0, then sends the 0 once.
        /// </summary>
        public void StartSendingButtonState()
        {
            if (Interlocked.Exchange(ref _buttonStateSending, 1) == 1) return;
            AddRunningTask(Task.Run(async () =>
            {
                while (_buttonStateSending == 1 && ButtonState != 0)
                {
                    SendButtonState();
                    await Task.Delay(RepeatInterval);
                }
                _buttonStateSending = 0;
                SendButtonState();
            }));
        }

        public void SendButtonState()
        {
            AddRunningTask(Send(BusFrame(CBConfigModeCommand.ButtonState, DefaultModule, ButtonState)));
        }

        public void StartSendingManualSet(byte toDo)
        {
            Logger?.ForContext(GetType()).Information("StartSendingManualSet {ToDo}", toDo);
            _manualSetCancellation?.Cancel();
            var cancellation = _manualSetCancellation = new CancellationTokenSource();
            AddRunningTask(Task.Run(async () =>
            {
                while (!cancellation.IsCancellationRequested)
                {
                    await Send(BusFrame(CBConfigModeCommand.ManualSet, DefaultModule, toDo));
                    await Task.Delay(RepeatInterval);
                }
            }));
        }

        /// <summary>
        /// Ends the repeating and sends a stop so the box does not run on until its hold time ends.
        /// </summary>
        public void StopSendingManualSet()
        {
            Logger?.ForContext(GetType()).Information("StopSendingManualSet");
            _manualSetCancellation?.Cancel();
            AddRunningTask(Send(BusFrame(CBConfigModeCommand.ManualSet, DefaultModule, 0)));
        }

        #endregion

        #region Display Functions

        /// <summary>
        /// Gives {Offset, Pitch, DisplayParameter1, DisplayParameter2}, or null without answer.
        /// </summary>
        public async Task<int[]> RequestDisplayData(int timeout = 4000)
        {
            Logger?.ForContext(GetType()).Information("RequestDisplayData");
            var answer = await BusRequest(CBConfigModeCommand.GetDisplayData, DefaultModule, new byte[0], 1, timeout);
            return IsData(answer) ? DisplayData(answer) : null;
        }

        public async Task<int[]> WriteDisplayParameters(int displayParameter1, int displayParameter2, int timeout = 40000)
        {
            Logger?.ForContext(GetType()).Information("WriteDisplayParameters");
            var answer = await BusRequest(CBConfigModeCommand.WriteDisplayParameters, DefaultModule, Words(displayParameter1, displayParameter2), 1, timeout);
            return IsData(answer) ? DisplayData(answer) : null;
        }

        /// <summary>
        /// Gives the position the box stored in slot memoryNumber, or -1 when it did not store it.
        /// </summary>
        public async Task<int> WriteMemoryPosition(int position, int memoryNumber, int timeout = 5000)
        {
            Logger?.ForContext(GetType()).Information("WriteMemoryPosition {MemoryNumber}", memoryNumber);
            var data = new[] { (byte)memoryNumber }.Concat(Words(position)).ToArray();
            var answer = await BusRequest(CBConfigModeCommand.WriteMemoryPosition, DefaultModule, data, 1, timeout, r => r[4] == memoryNumber);
            if (!IsData(answer)) return -1;
            var stored = answer[5] | (answer[6] << 8);
            if (MemoryPositions != null && memoryNumber < MemoryPositions.Length)
            {
                var positions = (ushort[])MemoryPositions.Clone();
                positions[memoryNumber] = (ushort)stored;
                MemoryPositions = positions;
            }
            return stored;
        }

        public async Task<ushort[]> ReadMemoryPositions(int timeout = 5000)
        {
            Logger?.ForContext(GetType()).Information("ReadMemoryPositions");
            var answer = await BusRequest(CBConfigModeCommand.ReadMemoryPositions, DefaultModule, new byte[0], 1, timeout);
            return IsData(answer) ? MemoryPositions : null;
        }

        public IControlBoxModule[] ControlBoxModules
        {
            get
            {
                lock (_modules) return _modules.OrderBy(m => m.Key).Select(m => m.Value).ToArray();
            }
        }

        #endregion

        #region Reports

        private static byte[] Words(params int[] values)
        {
            return values.SelectMany(v => new[] { (byte)v, (byte)(v >> 8) }).ToArray();
        }

        private static byte[] BusFrame(CBConfigModeCommand command, int moduleId, params byte[] data)
        {
            return new byte[] { BusReport, (byte)command, (byte)(3 + data.Length), (byte)moduleId }.Concat(data).ToArray();
        }

        private static bool IsData(byte[] answer) => answer != null && answer[0] == BusReport;

        /// <summary>
        /// Sends the wake report once; true when the box answers as awake within the timeout.
        /// </summary>
        private async Task<bool> WakeOnce(int timeout)
        {
            var answer = await Request(new byte[] { WakeReport, 1, 2 }, r => r[0] == WakeReport, 1, timeout);
            return answer != null && answer[2] == 1;
        }

        private int BootLoaderModule => InBootLoaderModuleId ?? DefaultModule;

        private void ApplyBootLoaderInfo(int moduleId, byte[] answer)
        {
            var info = new BootLoaderInfo(answer);
            BootLoaderInfo = info;
            InBootLoaderModuleId = moduleId;
            InBootLoaderModuleSerialNumber = info.SerialNumber;
            WriteMode = info.WriteMode;
            BootLoaderIsAlive = true;
            FirmwareRunning = false;
        }

        /// <summary>
        /// Sends a bus frame that the module acknowledges; true when it acknowledged it as done. A
        /// trial without answer, or with the module not answering the adapter, is repeated after
        /// delay milliseconds.
        /// </summary>
        private async Task<bool> Acknowledged(CBConfigModeCommand command, int moduleId, byte[] data, int trials, int timeout, int delay = 0)
        {
            for (int trial = 0; trial < Math.Max(1, trials); trial++)
            {
                var answer = await BusRequest(command, moduleId, data, 1, timeout);
                if (answer != null && answer[0] == AckReport && answer[4] != 3) return answer[4] == 0;
                if (delay > 0) await Task.Delay(delay);
            }
            return false;
        }

        private static IControlBoxModule CreateModule(int id, ModuleType type)
        {
            return type == ModuleType.ControlBox1
                ? new StandControlC1ModuleControlBox { Id = id, Type = type }
                : new StandControlC1Module { Id = id, Type = type };
        }

        private void AddRunningTask(Task task)
        {
            lock (_runningTasks)
            {
                _runningTasks.RemoveAll(t => t.IsCompleted);
                _runningTasks.Add(task);
            }
        }

        private async Task<bool> Send(byte[] report)
        {
            try
            {
                await _device.WriteAsync(report);
                return true;
            }
            catch (Exception e)
            {
                Logger?.ForContext(GetType()).Warning(e, "Send");
                OnDeviceNotReachable(this, EventArgs.Empty);
                return false;
            }
        }

        /// <summary>
        /// Sends the report and waits up to timeout milliseconds for an answer that match accepts,
        /// trying up to trials times; null when none came.
        /// </summary>
        private async Task<byte[]> Request(byte[] report, Func<byte[], bool> match, int trials, int timeout)
        {
            for (int trial = 0; trial < Math.Max(1, trials); trial++)
            {
                var waiter = new Waiter { Match = match, Answer = new TaskCompletionSource<byte[]>(TaskCreationOptions.RunContinuationsAsynchronously) };
                lock (_waiters) _waiters.Add(waiter);
                try
                {
                    if (!IsConnected || !await Send(report)) return null;
                    if (await Task.WhenAny(waiter.Answer.Task, Task.Delay(timeout)) == waiter.Answer.Task)
                    {
                        return waiter.Answer.Task.Result;
                    }
                }
                finally
                {
                    lock (_waiters) _waiters.Remove(waiter);
                }
            }
            return null;
        }

        /// <summary>
        /// A bus request is answered by a frame with its command, which payload also accepts when
        /// given, or by an acknowledgement; an acknowledgement that the module did not answer ends
        /// the request at once.
        /// </summary>
        private Task<byte[]> BusRequest(CBConfigModeCommand command, int moduleId, byte[] data, int trials, int timeout, Func<byte[], bool> payload = null)
        {
            return Request(BusFrame(command, moduleId, data),
                r => (r[0] == AckReport || r[0] == BusReport && (payload == null || payload(r))) && r[1] == (byte)command && r[3] == moduleId,
                trials, timeout);
        }

        private void OnDeviceNotReachable(object sender, EventArgs args)
        {
            Logger?.ForContext(GetType()).Warning("Device not reachable");
            IsConnected = false;
        }

        private void OnStreamRead(object sender, StreamReadEventArgs args)
        {
            var report = args.Buffer;
            if (report == null || report.Length < 4) return;
            lock (_sync)
            {
                try
                {
                    Apply(report);
                }
                catch (Exception e)
                {
                    Logger?.ForContext(GetType()).Error(e, "Report {Report}", General.ByteArrayToString(report));
                }
            }
            Waiter[] waiters;
            lock (_waiters) waiters = _waiters.Where(w => w.Match(report)).ToArray();
            foreach (var waiter in waiters) waiter.Answer.TrySetResult(report);
        }

        /// <summary>
        /// Takes what a report tells about the adapter and the box into the properties.
        /// </summary>
        private void Apply(byte[] report)
        {
            switch (report[0])
            {
                case ConfigReport:
                    // Reports are handled as they come off the thread pool, so a late answer to a
                    // mode resent before the last change is not taken.
                    if (report[2] != 0xFF && report[3] == _requestedConfigMode) ConfigMode = report[2];
                    return;
                case WakeReport:
                    ControlBoxIsActive = report[2] == 1;
                    ControlBoxBusMode = (CBBusMode)report[3];
                    return;
                case AckReport:
                    Ack = report[4];
                    AckCommand = (CBConfigModeCommand)report[1];
                    return;
                case BusReport:
                    break;
                default:
                    return;
            }

            switch ((CBConfigModeCommand)report[1])
            {
                case CBConfigModeCommand.GetStandardData:
                    ApplyStandardData(report);
                    break;
                case CBConfigModeCommand.GetAdcValues:
                    AdcValuesRaw = report.Skip(4).Take(report[2] - 3).ToArray();
                    AdcValues = new AdcValues(report);
                    AdcValuesRequestDone = true;
                    break;
                case CBConfigModeCommand.GetDisplayData:
                case CBConfigModeCommand.WriteDisplayParameters:
                    var display = DisplayData(report);
                    Offset = display[0];
                    Pitch = display[1];
                    DisplayParameter1 = display[2];
                    DisplayParameter2 = display[3];
                    break;
                case CBConfigModeCommand.ReadMemoryPositions:
                    MemoryPositions = Enumerable.Range(0, (report[2] - 3) / 2).Select(i => (ushort)(report[4 + 2 * i] | (report[5 + 2 * i] << 8))).ToArray();
                    break;
                case CBConfigModeCommand.ReadParameter:
                case CBConfigModeCommand.WriteParameter:
                    var parameter = new ControlBoxParameter(report);
                    var known = ControlBoxParameters.FirstOrDefault(p => p.Index == parameter.Index);
                    if (known != null) ControlBoxParameters.Remove(known);
                    ControlBoxParameters.Add(parameter);
                    break;
                case CBConfigModeCommand.GetLastTravelData:
                    LastTravelData = new StandControlC1LastTravelData(report);
                    break;
            }
        }

        private static int[] DisplayData(byte[] report)
        {
            return new[] { (short)(report[4] | (report[5] << 8)), report[6] | (report[7] << 8), report[8] | (report[9] << 8), report[10] | (report[11] << 8) };
        }

        private void ApplyStandardData(byte[] report)
        {
            StandardData = new StandardData(report);
            var module = new StandControlC1ModuleControlBox
            {
                Id = report[3],
                Type = ModuleType.ControlBox1,
                Position = StandardData.PositionMotor1,
                State1 = report[27],
                Error1 = report[29],
                Error2 = report[30],
                Error3 = report[31]
            };
            lock (_modules) _modules[module.Id] = module;
            MotorControlStatus1 = report[27];
            MotorControlStatus3 = report[28];
            MotorControlError3 = report[31];
            Position = module.Position;
            IsReferencing = module.IsReferencing;
            IsMoving = module.IsMoving;
            HasStopped = module.HasStopped;
            IsCalibrating = module.IsCalibrating;
            Errors = module.Errors.ToList();
            OnPropertyChanged(nameof(ControlBoxModules));
        }

        #endregion

        public void Dispose()
        {
            Disconnect();
            _device.Dispose();
            GC.SuppressFinalize(this);
        }
    }
}
