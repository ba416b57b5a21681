// Device stand-in: a simulated SELDELIA STAND.CONNECT CC USB HID adapter (vendor 0x2608, product 2)
// with a simulated STAND.CONTROL C1 control box (module 1) on its bus. It is a Hid.Net IHidDevice;
// Plug and Unplug attach it to and detach it from the Device.Net stand-in's DeviceManager, so that
// StandConnectHelper.Enumerate finds it and DeviceListener reports it. It answers the reports that
// SELDELIA.Hardware.Communication.HID.StandConnectCc sends, in the layouts written down at the top of
// that class, from the state of the adapter and the box.
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Device.Net;
using Device.Net.Exceptions;
using Hid.Net;

namespace StandConnectSimulator
{
    /// <summary>
    /// Simulates a USB HID adapter with a control box on its bus: Plug attaches it to
    /// DeviceManager.Current and starts a clock that steps the box every StepMs and drops config
    /// mode once ConfigHoldMs passes without a config report, and Unplug undoes this, empties the
    /// answer queue and renews its semaphore. InitializeAsync must follow Plug before any read or
    /// write. WriteAsync handles each report under ControlBox.Sync and queues 64-byte zero-padded
    /// answers, which ReadAsync takes one per semaphore release, failing with DeviceException when
    /// the adapter is unplugged. Bus reports reach the box only for its module id while it answers,
    /// else ack code 3; commands that change the box need ConfigState 27, else ack code 1, and in
    /// config mode an unknown or out-of-range command gives ack code 2. Answers sent after a delay,
    /// for display writes and flash erasing, are dropped if the adapter was unplugged or replugged
    /// meanwhile.
    /// </summary>
    public class SimulatedStandConnectCc : IHidDevice
    {
        public const uint VendorId = 0x2608;
        public const uint ProductId = 0x0002;
        public const int ReportLength = 64;

        private const byte BusReport = 0x01;
        private const byte AckReport = 0x02;
        private const byte ConfigReport = 0x0A;
        private const byte WakeReport = 0x0B;
        private const byte VersionReport = 0x0C;
        private const byte ResetReport = 0x0D;

        private readonly ConcurrentQueue<byte[]> _answers = new ConcurrentQueue<byte[]>();
        private SemaphoreSlim _available = new SemaphoreSlim(0);
        private CancellationTokenSource _plugged;
        private Timer _clock;
        private long _configHeldUntil;
        private bool _initialized;

        public SimulatedStandConnectCc(SimulatedStandControlC1 controlBox = null)
        {
            ControlBox = controlBox ?? new SimulatedStandControlC1();
        }

        public SimulatedStandControlC1 ControlBox { get; }

        #region Settings

        /// <summary>Config mode falls back to normal when no config report came for this long.</summary>
        public int ConfigHoldMs { get; set; } = 4000;

        /// <summary>Time the box needs to store new display parameters.</summary>
        public int DisplayWriteMs { get; set; } = 200;

        /// <summary>Period of the simulation clock that moves the motors.</summary>
        public int StepMs { get; set; } = 20;

        public byte[] SerialNumber { get; set; } = { 0x30, 0x01, 0x23, 0x45, 0x62 };

        /// <summary>Letter, major and minor (one nibble each), year - 2000, month, day, build.</summary>
        public byte[] SoftwareVersion { get; set; } = { (byte)'H', 0x21, 24, 2, 29, 3 };

        #endregion

        /// <summary>0 normal; 27 config mode with the box answering; 25 config mode without the box.</summary>
        public byte ConfigState { get; private set; }

        public bool IsPlugged => _plugged != null;

        #region Plug

        public void Plug()
        {
            if (IsPlugged) return;
            ConfigState = 0;
            _plugged = new CancellationTokenSource();
            _clock = new Timer(_ => Tick(), null, StepMs, StepMs);
            DeviceManager.Current.Attach(this, DeviceType.Hid, VendorId, ProductId);
        }

        public void Unplug()
        {
            if (!IsPlugged) return;
            DeviceManager.Current.Detach(this);
            _clock.Dispose();
            _plugged.Cancel();
            _plugged = null;
            _initialized = false;
            while (_answers.TryDequeue(out _)) { }
            _available = new SemaphoreSlim(0);
        }

        private void Tick()
        {
            ControlBox.Step(StepMs / 1000.0);
            if (ConfigState != 0 && Environment.TickCount > _configHeldUntil) ConfigState = 0;
        }

        #endregion

        #region IHidDevice

        public bool IsInitialized => _initialized && IsPlugged;

        public Task InitializeAsync()
        {
            if (!IsPlugged) throw new DeviceException("The STAND.CONNECT CC is not plugged in.");
            _initialized = true;
            return Task.CompletedTask;
        }

        public async Task<ReadResult> ReadAsync()
        {
            var plugged = _plugged;
            var available = _available;
            if (plugged == null || !_initialized) throw new DeviceException("The STAND.CONNECT CC is not open.");
            try
            {
                await available.WaitAsync(plugged.Token);
            }
            catch (OperationCanceledException)
            {
                throw new DeviceException("The STAND.CONNECT CC was unplugged.");
            }
            _answers.TryDequeue(out var report);
            return new ReadResult(report);
        }

        public Task WriteAsync(byte[] data)
        {
            if (!IsInitialized) throw new DeviceException("The STAND.CONNECT CC is not open.");
            lock (ControlBox.Sync)
            {
                Handle(data);
            }
            return Task.CompletedTask;
        }

        public void Dispose()
        {
            _initialized = false;
        }

        #endregion

        private void Answer(params byte[] report)
        {
            var padded = new byte[ReportLength];
            Array.Copy(report, padded, Math.Min(report.Length, ReportLength));
            _answers.Enqueue(padded);
            _available.Release();
        }

        private void AnswerLater(int delayMs, byte[] report)
        {
            var plugged = _plugged;
            Task.Delay(delayMs).ContinueWith(_ =>
            {
                if (plugged == _plugged) Answer(report);
            });
        }

        private void AnswerBus(byte command, byte[] payload)
        {
            Answer(new byte[] { BusReport, command, (byte)(3 + payload.Length), SimulatedStandControlC1.ModuleId }.Concat(payload).ToArray());
        }

        private void Ack(byte command, byte moduleId, byte code)
        {
            Answer(AckReport, command, 4, moduleId, code);
        }

        private void Handle(byte[] report)
        {
            var box = ControlBox;
            switch (report[0])
            {
                case ConfigReport:
                    byte mode = report[2];
                    if (mode > 1)
                    {
                        Answer(ConfigReport, 2, 0xFF, mode);
                        return;
                    }
                    _configHeldUntil = Environment.TickCount + ConfigHoldMs;
                    ConfigState = mode == 0 ? (byte)0 : box.Answers() ? (byte)27 : (byte)25;
                    Answer(ConfigReport, 2, ConfigState, mode);
                    return;
                case WakeReport:
                    box.Wake();
                    bool awake = box.IsAwake;
                    Answer(WakeReport, 2, (byte)(awake ? 1 : 0), (byte)(!awake ? 0 : ConfigState == 27 ? 2 : 1));
                    return;
                case VersionReport:
                    Answer(new byte[] { VersionReport, 11 }.Concat(SerialNumber).Concat(SoftwareVersion).ToArray());
                    return;
                case ResetReport:
                    ConfigState = 0;
                    return;
                case BusReport:
                    HandleBus(report);
                    return;
            }
        }

        private void HandleBus(byte[] report)
        {
            var box = ControlBox;
            byte command = report[1];
            byte moduleId = report[3];
            var data = report.Skip(4).Take(Math.Max(0, report[2] - 3)).ToArray();
            bool config = ConfigState == 27;

            if (moduleId != SimulatedStandControlC1.ModuleId || !box.Answers())
            {
                Ack(command, moduleId, 3);
                return;
            }

            // In its boot loader the box answers only the boot loader's commands and a reset.
            if (box.InBootLoader && (command < 0x16 || command > 0x1E) && command != 0x11)
            {
                Ack(command, moduleId, 1);
                return;
            }

            switch (command)
            {
                case 0x01:
                    AnswerBus(command, box.ModuleVersionPayload());
                    return;
                case 0x02:
                    AnswerBus(command, box.StandardDataPayload());
                    return;
                case 0x03:
                    if (config) box.ManualSet(data[0]);
                    return;
                case 0x04:
                    box.Buttons(data[0]);
                    return;
                case 0x05:
                    AnswerBus(command, box.AdcPayload());
                    return;
                case 0x06:
                    AnswerBus(command, box.DisplayPayload());
                    return;
                case 0x08:
                    AnswerBus(command, box.MemoryPayload());
                    return;
                case 0x0A:
                    int readIndex = data[0] | (data[1] << 8);
                    if (readIndex >= box.Parameters.Length) break;
                    AnswerBus(command, box.ParameterPayload(readIndex));
                    return;
                case 0x0C:
                    AnswerBus(command, box.LifeDataPayload());
                    return;
                case 0x0D:
                    AnswerBus(command, new[] { (byte)box.HistoryCount });
                    return;
                case 0x0E:
                    if (data[0] >= box.HistoryCount) break;
                    AnswerBus(command, box.HistoryPayload(data[0]));
                    return;
                case 0x0F:
                    AnswerBus(command, box.LastTravelPayload());
                    return;
                case 0x15:
                    AnswerBus(command, box.CalibrationPayload());
                    return;
                case 0x17:
                    if (!box.InBootLoader) break;
                    AnswerBus(command, box.BootLoaderInfoPayload());
                    return;
            }

            // What follows changes the box: only in config mode.
            if (!config)
            {
                Ack(command, moduleId, 1);
                return;
            }

            switch (command)
            {
                case 0x07:
                    box.DisplayParameter1 = (ushort)(data[0] | (data[1] << 8));
                    box.DisplayParameter2 = (ushort)(data[2] | (data[3] << 8));
                    AnswerLater(DisplayWriteMs, new byte[] { BusReport, command, 11, moduleId }.Concat(box.DisplayPayload()).ToArray());
                    return;
                case 0x09:
                    if (data[0] >= box.MemoryPositions.Length) break;
                    box.MemoryPositions[data[0]] = (ushort)(data[1] | (data[2] << 8));
                    AnswerBus(command, new[] { data[0] }.Concat(SimulatedStandControlC1.Words(box.MemoryPositions[data[0]])).ToArray());
                    return;
                case 0x0B:
                    int writeIndex = data[0] | (data[1] << 8);
                    if (writeIndex >= box.Parameters.Length) break;
                    box.Parameters[writeIndex] = (ushort)(data[2] | (data[3] << 8));
                    AnswerBus(command, box.ParameterPayload(writeIndex));
                    return;
                case 0x10:
                    switch (data[0])
                    {
                        case 1: box.ClearErrors(); break;
                        case 2: box.ClearHistory(); break;
                        case 3: box.ReferenceRun(); break;
                        default: Ack(command, moduleId, 2); return;
                    }
                    Ack(command, moduleId, 0);
                    return;
                case 0x11:
                    Ack(command, moduleId, 0);
                    box.Restart();
                    return;
                case 0x12:
                    box.Pwm(data[0], data[1]);
                    Ack(command, moduleId, 0);
                    return;
                case 0x13:
                    if (data.Length != 5) break;
                    box.SerialNumber = data;
                    Ack(command, moduleId, 0);
                    return;
                case 0x14:
                    for (int i = 0; i < 3; i++) box.Calibration[i] = data[2 * i] | (data[2 * i + 1] << 8);
                    Ack(command, moduleId, 0);
                    return;
                case 0x16:
                    box.EnterBootLoader();
                    Ack(command, moduleId, 0);
                    return;
                case 0x18:
                    Ack(command, moduleId, (byte)(box.InBootLoader && box.Allocate(data) ? 0 : 2));
                    return;
                case 0x19:
                    bool cleared = box.InBootLoader && box.ClearFlash();
                    AnswerLater(box.FlashEraseMs, new byte[] { AckReport, command, 4, moduleId, (byte)(cleared ? 0 : 2) });
                    return;
                case 0x1A:
                    uint address = (uint)(data[0] | (data[1] << 8) | (data[2] << 16) | (data[3] << 24));
                    Ack(command, moduleId, (byte)(box.InBootLoader && box.WriteFlash(address, data.Skip(4).ToArray()) ? 0 : 2));
                    return;
                case 0x1B:
                    Ack(command, moduleId, (byte)(box.InBootLoader && box.MakeRunnable(data[0] | (data[1] << 8)) ? 0 : 2));
                    return;
                case 0x1C:
                    Ack(command, moduleId, (byte)(box.InBootLoader && box.Run(data[0] | (data[1] << 8)) ? 0 : 2));
                    return;
                case 0x1D:
                    Ack(command, moduleId, (byte)(box.ReleaseBootLoader() ? 0 : 2));
                    return;
                case 0x1E:
                    Ack(command, moduleId, 0);
                    box.Restart(true);
                    return;
            }
            Ack(command, moduleId, 2);
        }
    }
}
