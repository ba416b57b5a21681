/*
 * Defines the contract for one adapter device and the control-box modules behind it. It covers
 * connecting, config-mode commands, bootloader and firmware upload, reading and writing parameters
 * and memory positions, and live status properties. Most operations are asynchronous and take
 * trial counts, timeouts or delays, so retrying and waiting happen inside each call. They report
 * success as a bool or return a result object. Status such as Ack, BootLoaderIsAlive,
 * FlashMemoryAllocated or FirmwareRunning is exposed as properties, and the type raises
 * PropertyChanged so observers can follow them.
 */
using Serilog;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Threading.Tasks;

namespace SELDELIA.Hardware.Common.Interfaces
{
    /// <summary>
    /// Inherits IDisposable and INotifyPropertyChanged, so an implementation owns resources that
    /// callers must release and notifies listeners when its properties change.
    /// </summary>
    public interface IAdapterDevice : IDisposable, INotifyPropertyChanged
    {
        #region Device

        /// <summary>
        /// Settable, so the owner injects the Serilog logger rather than the device creating one.
        /// </summary>
        ILogger Logger { get; set; }

        void Connect();

        string SerialNumber { get; }

        bool IsConnected { get; }

        void Disconnect();

        bool IsBusMaster { get; }

        SELDELIA.Hardware.Enums.CBBusMode ControlBoxBusMode { get; }

        bool BootLoaderIsAlive { get; }

        byte ConfigMode { get; }

        bool ControlBoxIsActive { get; }

        SELDELIA.Hardware.Enums.ADBootloaderMode BootLoaderMode { get; }

        bool IsEnumerating { get; }

        IBootLoaderInfo BootLoaderInfo { get; }

        void ExecuteJob(SELDELIA.Hardware.Enums.CBJob job);

        bool FlashMemoryAllocated { get; }

        bool FlashMemoryCleared { get; }

        long FlashMemoryAddress { get; }

        bool FirmwareRunning { get; }

        byte ButtonState { get; set; }

        byte MotorControlStatus1 { get; set; }

        byte MotorControlStatus3 { get; set; }

        byte MotorControlError3 { get; set; }

        IControlBoxLastTravelData LastTravelData { get; set; }

        #endregion

        #region Configuration

        /// <summary>
        /// Ack and AckCommand are nullable, so an implementation can hold "no value" apart from any
        /// real value.
        /// </summary>
        int? Ack { get; set; }

        SELDELIA.Hardware.Enums.CBConfigModeCommand? AckCommand { get; set; }

        bool RunConfigMode { get; }

        /// <summary>
        /// The two Do overloads send the same command, and the second one targets an explicit
        /// moduleId; both default to 3 trials with a timeout of 500.
        /// </summary>
        Task<bool> Do(SELDELIA.Hardware.Enums.CBConfigModeCommand command, int trials = 3, int timeout = 500);

        Task<bool> Do(SELDELIA.Hardware.Enums.CBConfigModeCommand command, short moduleId, int trials = 3, int timeout = 500);

        Task<bool> GetLastTravelData(int id, int trials = 5, int timeout = 500);

        Task<IControlBoxLifeData> GetControlBoxLifeData(int trials = 5, int timeout = 500);

        Task<IControlBoxLifeData> GetControlBoxLifeData(short moduleId, int trials = 5, int timeout = 500);

        /// <summary>
        /// ToString is redeclared here, so every implementation exposes it through the interface.
        /// </summary>
        string ToString();

        /// <summary>
        /// Equals and CompareTo are declared directly rather than through IEquatable or
        /// IComparable. Generic collections and sorting therefore won't call them automatically.
        /// </summary>
        bool Equals(IAdapterDevice other);

        int CompareTo(IAdapterDevice other);

        #endregion

        #region Bootloader

        int? InBootLoaderModuleId { get; }

        string InBootLoaderModuleSerialNumber { get; }

        byte WriteMode { get; }

        bool WroteSerialNumberSuccessful { get; }

        bool AdcValuesRequestDone { get; }

        byte[] AdcValuesRaw { get; }

        IAdcValues AdcValues { get; }

        bool ResponseOnLastCalibrationRequest { get; }

        int CalibrationValueM1 { get; set; }

        int CalibrationValueM2 { get; set; }

        int CalibrationValueU { get; }

        Task<bool> WakeControlBox(int trials = 5, int timeout = 1000);

        /// <summary>
        /// Unlike its neighbours, this takes a timeout and a delay but no trial count.
        /// </summary>
        Task<bool> ResetControlBox(int timeout = 4000, int delay = 100);

        Task<IModuleVersion> GetModuleVersionForHidModule(int trials = 5, int delay = 200);

        Task<IModuleVersion> GetModuleVersion(int id, int trials = 5, int delay = 200);

        Task<bool> SetLowLevelBootLoader(byte moduleId, int timeout = 4000);

        Task<bool> SetHidConfiguration(SELDELIA.Hardware.Enums.ADConfigMode configMode, int trials = 5, int timeout = 1000, int delay = 25);

        Task<bool> SetHidConfiguration(byte configMode, byte expectedResult, int trials = 5, int timeout = 1000, int delay = 25);

        Task<bool> AllocateFlashMemory(byte[] memoryDefinition, int trials = 5, int timeout = 4000, int delay = 250);

        /// <summary>
        /// ClearFlashMemory has no default timeout, and neither do MakeFirmwareRunnable or
        /// RunFirmware, so each caller must supply one.
        /// </summary>
        Task<bool> ClearFlashMemory(int timeout, int trials = 2);

        /// <summary>
        /// Each of these steps accepts the CRC either as an int, matching IFirmware.CRC, or as a
        /// byte array.
        /// </summary>
        Task<bool> MakeFirmwareRunnable(int crc, int timeout, int trials = 2);

        Task<bool> MakeFirmwareRunnable(byte[] crc, int timeout, int trials = 2);

        Task<bool> RunFirmware(int crc, int timeout, int trials = 2);

        Task<bool> RunFirmware(byte[] crc, int timeout, int trials = 2);

        /// <summary>
        /// StartKeepBoxAwake and StopKeepBoxAwake form a start/stop pair.
        /// </summary>
        void StartKeepBoxAwake();

        void StopKeepBoxAwake();

        void Clear();

        void DoReset(int module = 0);

        /// <summary>
        /// One SetPwm overload takes a PWMState value and the other a raw int. All other parameters
        /// are shared.
        /// </summary>
        Task<bool> SetPwm(int module = 1, int direction = 0, SELDELIA.Hardware.Enums.PWMState value = SELDELIA.Hardware.Enums.PWMState.OFF, int trials = 5, int timeout = 1000);

        Task<bool> SetPwm(int module = 1, int direction = 0, int value = 0, int trials = 5, int timeout = 1000);

        Task<bool> SetSerialNumber(byte[] serialNumber, int trials = 5, int timeout = 1000);

        Task<bool> SetCalibration(int motor1, int motor2, int voltage, int module = 1, int trials = 5, int timeout = 1000);

        Task<bool> GetAdcValues(int module = 1, int trials = 5, int timeout = 1000);

        #endregion

        #region HID

        /// <summary>
        /// Offset is nullable, so an implementation can leave it unset.
        /// </summary>
        int? Offset { get; set; }

        int DisplayParameter1 { get; set; }

        int DisplayParameter2 { get; set; }

        ushort[] MemoryPositions { get; set; }

        byte[] ModuleDataPart1 { get; set; }

        byte[] ModuleDataPart2 { get; set; }

        #endregion

        #region Control Box

        int Position { get; set; }

        bool IsReferencing { get; set; }

        bool IsMoving { get; set; }

        bool HasStopped { get; set; }

        /// <summary>
        /// A mutable, settable List, so callers may replace it or edit it in place.
        /// </summary>
        List<IControlBoxError> Errors { get; set; }

        bool IsCalibrating { get; set; }

        int CommunicationDelay { get; set; }

        IStandardData StandardData { get; set; }

        void GetStandardData();

        Task<bool> TryGetLifeData(int timeout);

        /// <summary>
        /// The WriteParameter overloads differ in argument order and defaults. This one takes an
        /// optional moduleId of 1 and a timeout of 1000, while the next requires the module first
        /// and uses a timeout of 500.
        /// </summary>
        Task<bool> WriteParameter(IControlBoxParameter parameter, int moduleId = 1, int trials = 5, int timeout = 1000);

        Task<bool> WriteParameter(int module, IControlBoxParameter parameter, int trials = 5, int timeout = 500);

        ObservableCollection<IControlBoxParameter> ControlBoxParameters { get; set; }

        Task<IControlBoxParameter> ReadParameter(int index, int timeout = 1000);

        /// <summary>
        /// The short-typed overload adds an explicit module id, whereas the int overload takes only
        /// the index.
        /// </summary>
        Task<IControlBoxParameter> ReadParameter(short index, short moduleId, int timeout = 1000);

        int? Pitch { get; set; }

        Task<bool> EnterBootLoader(byte id, int trials = 3, int timeout = 1500);

        Task<bool> ReleaseBootLoader(int trials = 2, int timeout = 300);

        Task<IBootLoaderInfo> GetBootLoaderInfo(int trials = 2, int timeout = 200);

        /// <summary>
        /// The address and block-size types match IBootLoaderInfo.StartMemoryAddress and
        /// BytesPerBlock, so those values can be passed straight through. waitTimeAfterUpload adds
        /// a separate wait from the timeout.
        /// </summary>
        Task<bool> WriteFlashMemoryAddress(long flashMemoryAddress, IFirmware firmware, int bytesPerBlock, int timeout = 100, int waitTimeAfterUpload = 1600);

        Task<bool> ReadCalibration(int module = 1, int trials = 5, int timeout = 1000);

        /// <summary>
        /// A settable list of Task objects exposed for outside inspection or replacement.
        /// </summary>
        List<Task> RunningTasks { get; set; }
        /// <summary>
        /// Unlike most async members, neither history overload takes a timeout or a trial count.
        /// </summary>
        Task<IControlBoxHistoryEvent[]> GetControlBoxHistoryEvents();

        Task<IControlBoxHistoryEvent[]> GetControlBoxHistoryEvents(short moduleId);

        
        void StartSendingButtonState();

        void SendButtonState();

        /// <summary>
        /// StartSendingManualSet takes a byte argument and is paired with StopSendingManualSet.
        /// </summary>
        void StartSendingManualSet(byte toDo);

        void StopSendingManualSet();

        #endregion

        #region Display Functions

        Task<int[]> RequestDisplayData(int timeout = 4000);

        /// <summary>
        /// The default timeout here is 40000, ten times that of RequestDisplayData.
        /// </summary>
        Task<int[]> WriteDisplayParameters(int displayParameter1, int displayParameter2, int timeout = 40000);

        /// <summary>
        /// Returns an int result for the written memory slot memoryNumber.
        /// </summary>
        Task<int> WriteMemoryPosition(int position, int memoryNumber, int timeout = 5000);

        /// <summary>
        /// Returns the same ushort[] type as the MemoryPositions property.
        /// </summary>
        Task<ushort[]> ReadMemoryPositions(int timeout = 5000);

        /// <summary>
        /// Get-only array giving per-module status alongside the device-level Position, IsMoving
        /// and Errors properties.
        /// </summary>
        IControlBoxModule[] ControlBoxModules { get; }

        #endregion
    }
}
