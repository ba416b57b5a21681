// Device stand-in: a simulated SELDELIA STAND.CONTROL C1 control box (bus module 1) behind the
// simulated STAND.CONNECT CC adapter. It keeps its own state (position in HALL ticks, limits,
// memory positions, display data, parameters, errors, life data, event history, last travel) and
// moves its motors over time. The byte layouts it answers in are the ones written down at the top
// of SELDELIA.Hardware.Communication.HID.StandConnectCc. All timings are settable for fast tests.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace StandConnectSimulator
{
    public class SimulatedStandControlC1
    {
        public const byte ModuleId = 1;

        internal readonly object Sync = new object();

        #region Settings

        /// <summary>Speed at full PWM, in HALL ticks per second.</summary>
        public int SpeedTicksPerSecond { get; set; } = 1500;

        /// <summary>The box falls asleep after this long without bus traffic.</summary>
        public int AwakeMs { get; set; } = 10000;

        /// <summary>Time from the first wake report until the box answers as awake.</summary>
        public int WakeUpMs { get; set; } = 100;

        /// <summary>A manual set or button state must be repeated within this time or the move stops.</summary>
        public int HoldMs { get; set; } = 400;

        /// <summary>Time the box is away after a reset.</summary>
        public int RestartMs { get; set; } = 150;

        /// <summary>False: the box is not on the bus (cable out, no power) and answers nothing.</summary>
        public bool Connected { get; set; } = true;

        #endregion

        #region State

        private double _position = 4000;
        private int _direction;
        private int? _target;
        private int _dutyPercent = 100;
        private bool _holdRequired;
        private long _holdUntil;
        private long _awakeUntil;
        private long _wakingUntil = -1;
        private long _awayUntil;
        private readonly long _poweredSince = Environment.TickCount;
        private long _moveStarted;
        private double _maxCurrent;
        private double _currentSum;
        private int _currentSamples;
        private bool _lastMoveUp;
        private byte _buttons;

        public int Position
        {
            get { lock (Sync) return (int)_position; }
            set { lock (Sync) _position = value; }
        }

        public int Direction { get { lock (Sync) return _direction; } }

        public bool IsMoving => Direction != 0;

        public bool IsAwake
        {
            get { lock (Sync) return Connected && _wakingUntil < 0 && Environment.TickCount < _awakeUntil; }
        }

        public byte Error1 { get; set; }

        public byte Error2 { get; set; }

        public byte Error3 { get; set; }

        public ushort[] MemoryPositions { get; } = { 2000, 12000, 0, 0 };

        /// <summary>Height shown at the lowest position, in mm.</summary>
        public short Offset { get; set; } = 620;

        /// <summary>Tenths of a mm per 4096 HALL ticks.</summary>
        public ushort Pitch { get; set; } = 100;

        public ushort DisplayParameter1 { get; set; }

        public ushort DisplayParameter2 { get; set; } = 1;

        /// <summary>Parameter 0 is the lowest, 1 the highest position, in HALL ticks.</summary>
        public ushort[] Parameters { get; } = Enumerable.Range(0, 32).Select(i => i == 1 ? (ushort)26000 : (ushort)0).ToArray();

        public int MinPosition => Parameters[0];

        public int MaxPosition => Parameters[1];

        public byte[] SerialNumber { get; set; } = { 0x08, 0x01, 0x23, 0x45, 0x61 };

        /// <summary>Letter, major and minor (one nibble each), build, day, month, year - 2000.</summary>
        public byte[] SoftwareVersion { get; set; } = { (byte)'V', 0x14, 7, 17, 5, 23 };

        public string Project { get; set; } = "STAND.CONTROL C1";

        /// <summary>Supply voltage at rest, in 10 mV; it drops by 0.5 V while the motors run.</summary>
        public int SupplyVoltage { get; set; } = 2950;

        public int LifeSecondsBefore { get; set; } = 3 * 86400 + 3723;

        public int MovesUpwards { get; private set; }

        public int MovesDownwards { get; private set; }

        private double _timeInMove;
        private readonly double[] _maxCurrents = new double[4];

        private class HistoryEvent
        {
            public int Timestamp;
            public int Position;
            public bool MovesUp;
            public int Seconds;
            public double Current;
        }

        private readonly List<HistoryEvent> _history = new List<HistoryEvent>();
        private byte[] _lastTravel = new byte[18];
        /// <summary>Moves the box counted as too hot and not yet read.</summary>
        public int HotCounter { get; set; }

        #endregion

        public SimulatedStandControlC1()
        {
            // The box comes with the moves it made before: one a day on the two days before.
            _history.Add(new HistoryEvent { Timestamp = LifeSecondsBefore - 2 * 86400, Position = 12000, MovesUp = true, Seconds = 6, Current = 2.1 });
            _history.Add(new HistoryEvent { Timestamp = LifeSecondsBefore - 86400, Position = 2000, MovesUp = false, Seconds = 6, Current = 1.3 });
        }

        private long Now => Environment.TickCount;

        private int TimeUnderVoltage => LifeSecondsBefore + (int)((Now - _poweredSince) / 1000);

        #region Bus

        /// <summary>Wake report: starts waking a sleeping box, keeps an awake one awake.</summary>
        internal void Wake()
        {
            lock (Sync)
            {
                if (!Connected || Now < _awayUntil) return;
                if (_wakingUntil < 0 && Now >= _awakeUntil)
                {
                    _wakingUntil = Now + WakeUpMs;
                }
                _awakeUntil = Now + AwakeMs;
            }
        }

        /// <summary>Any frame for the box keeps it awake; a sleeping or absent box does not answer.</summary>
        internal bool Answers()
        {
            lock (Sync)
            {
                if (!IsAwake || Now < _awayUntil) return false;
                _awakeUntil = Now + AwakeMs;
                return true;
            }
        }

        /// <summary>
        /// The box is away for RestartMs; it comes back asleep, or awake in its boot loader.
        /// </summary>
        internal void Restart(bool intoBootLoader = false)
        {
            lock (Sync)
            {
                Stop();
                _awayUntil = Now + RestartMs;
                _awakeUntil = intoBootLoader ? _awayUntil + AwakeMs : 0;
                _wakingUntil = -1;
                if (intoBootLoader) InBootLoader = true;
            }
        }

        #endregion

        #region Motion

        /// <summary>Manual set (config mode): 0x10 up, 0x20 down, anything else stops.</summary>
        internal void ManualSet(byte toDo)
        {
            lock (Sync)
            {
                int direction = toDo == 0x10 ? 1 : toDo == 0x20 ? -1 : 0;
                Drive(direction, null, 100, true);
            }
        }

        /// <summary>Handset buttons: 0x10 up, 0x20 down, 0x01..0x08 drive to memory 1..4 while held.</summary>
        internal void Buttons(byte buttons)
        {
            lock (Sync)
            {
                _buttons = buttons;
                int slot = buttons == 0x01 ? 0 : buttons == 0x02 ? 1 : buttons == 0x04 ? 2 : buttons == 0x08 ? 3 : -1;
                if (slot >= 0)
                {
                    int target = MemoryPositions[slot];
                    Drive(Math.Sign(target - (int)_position), target, 100, true);
                }
                else
                {
                    ManualSet(buttons);
                }
            }
        }

        /// <summary>Service PWM: direction 0 up, 1 down; duty in percent, 0 stops. Holds until changed.</summary>
        internal void Pwm(int direction, int duty)
        {
            lock (Sync)
            {
                Drive(duty <= 0 ? 0 : direction == 0 ? 1 : -1, null, Math.Min(100, duty), false);
            }
        }

        private void Drive(int direction, int? target, int duty, bool hold)
        {
            if (Error1 != 0 || Error2 != 0 || Error3 != 0 || InBootLoader) direction = 0;
            if (direction == 0)
            {
                Stop();
                return;
            }
            if (direction != _direction)
            {
                Stop();
                _moveStarted = Now;
                _maxCurrent = 0;
                _currentSum = 0;
                _currentSamples = 0;
            }
            _direction = direction;
            _target = target;
            _dutyPercent = duty;
            _holdRequired = hold;
            _holdUntil = Now + HoldMs;
        }

        internal double Current => _direction == 0 ? 0 : (_direction > 0 ? 2.0 : 1.2) * _dutyPercent / 100.0 + ((int)_position % 7) * 0.01;

        internal void Step(double seconds)
        {
            lock (Sync)
            {
                if (_wakingUntil >= 0 && Now >= _wakingUntil) _wakingUntil = -1;
                if (_direction == 0) return;
                if (!IsAwake || InBootLoader || (_holdRequired && Now > _holdUntil))
                {
                    Stop();
                    return;
                }
                double next = _position + _direction * SpeedTicksPerSecond * _dutyPercent / 100.0 * seconds;
                bool reached = false;
                if (_target.HasValue && (next - _target.Value) * _direction >= 0)
                {
                    next = _target.Value;
                    reached = true;
                }
                if (next >= MaxPosition) { next = MaxPosition; reached = true; }
                if (next <= MinPosition) { next = MinPosition; reached = true; }
                _position = next;
                _maxCurrent = Math.Max(_maxCurrent, Current);
                _currentSum += Current;
                _currentSamples++;
                if (reached) Stop();
            }
        }

        private void Stop()
        {
            if (_direction == 0) return;
            bool up = _direction > 0;
            double seconds = (Now - _moveStarted) / 1000.0;
            double average = _currentSamples == 0 ? 0 : _currentSum / _currentSamples;
            _timeInMove += seconds;
            if (up) MovesUpwards++; else MovesDownwards++;
            int peak = up ? 0 : 2;
            _maxCurrents[peak] = Math.Max(_maxCurrents[peak], _maxCurrent);
            _maxCurrents[peak + 1] = Math.Max(_maxCurrents[peak + 1], _maxCurrent);
            _history.Add(new HistoryEvent { Timestamp = TimeUnderVoltage, Position = (int)_position, MovesUp = up, Seconds = (int)Math.Round(seconds), Current = _maxCurrent });
            _lastTravel = Words((int)_position, (int)_position, (int)(seconds / 0.008), 0,
                (int)(average * 100), (int)(average * 100), (int)(_maxCurrent * 100), (int)(_maxCurrent * 100), HotCounter);
            _lastMoveUp = up;
            _direction = 0;
            _target = null;
        }

        #endregion

        #region Answers (payloads after {0x01, command, length, moduleId})

        internal byte[] ModuleVersionPayload()
        {
            lock (Sync)
            {
                return SerialNumber.Concat(SoftwareVersion).Concat(new byte[] { 0 })
                    .Concat(Encoding.ASCII.GetBytes(Project)).Concat(new byte[] { 0, 0 }).ToArray();
            }
        }

        internal byte[] StandardDataPayload()
        {
            lock (Sync)
            {
                int pos = (int)_position;
                bool moving = _direction != 0;
                int pwm = moving ? _dutyPercent * 10 : 0;
                byte status1 = (byte)((moving ? 0x02 : 0) | (_lastMoveUp ? 0x04 : 0) | (pos >= MaxPosition ? 0x20 : 0) | (pos <= MinPosition ? 0x40 : 0));
                bool buttonUp = moving && (_buttons & 0x10) != 0;
                bool buttonDown = moving && (_buttons & 0x20) != 0;
                byte state1 = (byte)((_direction > 0 ? 0x01 : 0) | (_direction < 0 ? 0x02 : 0) | (moving ? 0 : 0x20) | (buttonUp ? 0x40 : 0) | (buttonDown ? 0x80 : 0));
                byte state3 = (byte)(_lastMoveUp ? 0x01 : 0);
                var words = Words(pwm, pwm, pos, pos, moving ? 500 : 0, moving ? 500 : 0);
                return words.Concat(new byte[]
                {
                    (byte)(buttonUp ? 4 : 0), (byte)(buttonDown ? 4 : 0), status1, 0, 0, 0, 0, 0,
                    (byte)HotCounter, (byte)(HotCounter >> 8), 1, state1, state3, Error1, Error2, Error3
                }).ToArray();
            }
        }

        internal byte[] AdcPayload()
        {
            lock (Sync)
            {
                int load = _direction == 0 ? 0 : 150;
                return Words((int)(Current * 100), (int)(Current * 100), 2048 + load, 2048 + load, 2048, _direction == 0 ? SupplyVoltage : SupplyVoltage - 50);
            }
        }

        internal byte[] DisplayPayload()
        {
            lock (Sync) return Words(Offset, Pitch, DisplayParameter1, DisplayParameter2);
        }

        internal byte[] MemoryPayload()
        {
            lock (Sync) return Words(MemoryPositions.Select(p => (int)p).ToArray());
        }

        internal byte[] ParameterPayload(int index)
        {
            lock (Sync) return Words(index, Parameters[index]);
        }

        internal byte[] LifeDataPayload()
        {
            lock (Sync)
            {
                return Long(TimeUnderVoltage).Concat(Long((int)_timeInMove)).Concat(Words(MovesUpwards, MovesDownwards))
                    .Concat(new byte[8]).Concat(Words(_maxCurrents.Select(c => (int)(c * 100)).ToArray())).ToArray();
            }
        }

        internal int HistoryCount
        {
            get { lock (Sync) return _history.Count; }
        }

        /// <summary>Event number n (0 is the oldest), laid out as ControlBoxHistoryEvent reads it.</summary>
        internal byte[] HistoryPayload(int number)
        {
            lock (Sync)
            {
                var e = _history[number];
                return new[] { (byte)number }.Concat(Long(e.Timestamp)).Concat(Words(e.Position, e.Seconds))
                    .Concat(new byte[] { (byte)(SupplyVoltage / 25), 0, (byte)(e.Current * 10), 0, (byte)(e.Current * 10), (byte)(e.MovesUp ? 0x04 : 0), 0, 0 }).ToArray();
            }
        }

        internal byte[] LastTravelPayload()
        {
            lock (Sync) return _lastTravel.ToArray();
        }

        internal void ClearErrors()
        {
            Error1 = Error2 = Error3 = 0;
        }

        internal void ClearHistory()
        {
            lock (Sync) _history.Clear();
        }

        internal void ReferenceRun()
        {
            lock (Sync) Drive(-1, MinPosition, 100, false);
        }

        #endregion

        #region Service and boot loader

        /// <summary>Calibration of motor 1, motor 2 and the supply voltage.</summary>
        public int[] Calibration { get; } = { 1000, 1000, 1000 };

        public bool InBootLoader { get; private set; }

        public bool FirmwareRunnable { get; private set; } = true;

        /// <summary>Where the boot loader maps the first byte of the firmware, and its block size.</summary>
        public uint FlashStartAddress { get; set; } = 0x1D002800;

        public int BytesPerBlock { get; set; } = 32;

        /// <summary>Bytes of program flash the module has.</summary>
        public int FlashCapacity { get; set; } = 55234;

        public int FlashEraseMs { get; set; } = 100;

        /// <summary>The program flash as allocated by AllocateFlashMemory; null before.</summary>
        public byte[] Flash { get; private set; }

        public int EePromBytes { get; private set; }

        private bool _flashCleared;

        internal byte[] CalibrationPayload()
        {
            lock (Sync) return Words(Calibration);
        }

        internal void EnterBootLoader()
        {
            lock (Sync)
            {
                Stop();
                InBootLoader = true;
            }
        }

        /// <summary>
        /// Start address (4 bytes), block size, flash size (4 bytes), EEPROM bytes, firmware id,
        /// write mode (1: bytes), serial number (5), firmware letter and version nibbles.
        /// </summary>
        internal byte[] BootLoaderInfoPayload()
        {
            lock (Sync)
            {
                return Long((int)FlashStartAddress).Concat(Words(BytesPerBlock)).Concat(Long(FlashCapacity))
                    .Concat(Words(EePromBytes, 0xC1)).Concat(new byte[] { 1 }).Concat(SerialNumber)
                    .Concat(SoftwareVersion.Take(2)).ToArray();
            }
        }

        /// <summary>Flash size (4 bytes) and EEPROM bytes (2), as IFirmware.MemoryAllocationBits.</summary>
        internal bool Allocate(byte[] definition)
        {
            lock (Sync)
            {
                int size = definition[0] | (definition[1] << 8) | (definition[2] << 16) | (definition[3] << 24);
                if (size <= 0 || size > FlashCapacity) return false;
                Flash = new byte[size];
                EePromBytes = definition[4] | (definition[5] << 8);
                _flashCleared = false;
                FirmwareRunnable = false;
                return true;
            }
        }

        internal bool ClearFlash()
        {
            lock (Sync)
            {
                if (Flash == null) return false;
                for (int i = 0; i < Flash.Length; i++) Flash[i] = 0xFF;
                _flashCleared = true;
                return true;
            }
        }

        /// <summary>Flash can only be written once cleared, within what was allocated.</summary>
        internal bool WriteFlash(uint address, byte[] block)
        {
            lock (Sync)
            {
                long offset = (long)address - FlashStartAddress;
                if (!_flashCleared || offset < 0 || offset + block.Length > Flash.Length) return false;
                Array.Copy(block, 0, Flash, offset, block.Length);
                return true;
            }
        }

        private bool CrcMatches(int crc) => Flash != null && (Flash.Sum(b => b) & 0xFFFF) == (crc & 0xFFFF);

        internal bool MakeRunnable(int crc)
        {
            lock (Sync)
            {
                FirmwareRunnable = CrcMatches(crc);
                return FirmwareRunnable;
            }
        }

        internal bool Run(int crc)
        {
            lock (Sync)
            {
                if (!FirmwareRunnable || !CrcMatches(crc)) return false;
                return Start();
            }
        }

        /// <summary>Leaving the boot loader starts the firmware when it is runnable.</summary>
        internal bool ReleaseBootLoader()
        {
            lock (Sync) return !InBootLoader || (FirmwareRunnable && Start());
        }

        /// <summary>
        /// Starts the flashed firmware: its version comes from the image, from the letter, version
        /// nibbles and build just before the "<<<:" marker and the project up to ":>>>".
        /// </summary>
        private bool Start()
        {
            if (Flash != null)
            {
                int start = IndexOf(Flash, new byte[] { 0x3C, 0x3C, 0x3C, 0x3A });
                int end = IndexOf(Flash, new byte[] { 0x3A, 0x3E, 0x3E, 0x3E });
                if (start < 3 || end < start) return false;
                SoftwareVersion = new[] { Flash[start - 3], Flash[start - 2], Flash[start - 1] }.Concat(SoftwareVersion.Skip(3)).ToArray();
                Project = Encoding.ASCII.GetString(Flash, start + 4, end - start - 4);
            }
            InBootLoader = false;
            return true;
        }

        private static int IndexOf(byte[] bytes, byte[] pattern)
        {
            for (int i = 0; i + pattern.Length <= bytes.Length; i++)
            {
                if (!pattern.Where((b, j) => bytes[i + j] != b).Any()) return i;
            }
            return -1;
        }

        #endregion

        internal static byte[] Words(params int[] values)
        {
            return values.SelectMany(v => new[] { (byte)v, (byte)(v >> 8) }).ToArray();
        }

        private static byte[] Long(int value)
        {
            return new[] { (byte)value, (byte)(value >> 8), (byte)(value >> 16), (byte)(value >> 24) };
        }
    }
}
