/*
 * Converts the control box's raw status and error bytes into its position, motion state and list
 * of controller error codes. State1 is a flags byte that IsReferencing, IsMoving, HasStopped and
 * the Position getter test each time they are read, so their results follow whatever State1 holds
 * at that moment. Each Error byte setter decodes its byte into its own slot of _errors, and Errors
 * joins the three slots. Because a setter rebuilds only its own slot, the three bytes can be set
 * in any order.
 */
using SELDELIA.Hardware.Common.Interfaces;
using System.Collections.Generic;
using System.Linq;

namespace SELDELIA.Hardware.Common
{
    /// <summary>
    /// The overrides compute their values from State1 and the three Error bytes instead of storing
    /// them.
    /// </summary>
    public class StandControlC1ModuleControlBox : StandControlC1Module
    {
        /// <summary>
        /// One bit per flag, 0x01 to 0x80, so the whole layout fits the State1 byte; None (0) means
        /// no flag is set. This class tests only the ReferencingActive, MovesUpwards,
        /// MovesDownwards and Stopped bits.
        /// </summary>
        public enum StandControlC1State1
        {
            None = 0,
            MovesUpwards = 1 << 0,
            MovesDownwards = 1 << 1,
            ReferencingActive = 1 << 2,
            MovesSlowly = 1 << 3,
            SoftStop = 1 << 4,
            Stopped = 1 << 5,
            ControlBoxUpPressed = 1 << 6,
            ControlBoxDownPressed = 1 << 7
        }

        /// <summary>
        /// Bit layout of the Error1 byte. Bits 0 and 1 match bits 0 and 1 of the event log's
        /// Bitfield2. Bits 2 to 7 are two places lower in Bitfield3; for example,
        /// BlockadeMotor1Mean is bit 2 here and bit 0 there.
        /// </summary>
        public enum StandControlC1Error1
        {
            BlockadeMotor1CurrentTooHigh = 1 << 0,
            BlockadeMotor2CurrentTooHigh = 1 << 1,
            BlockadeMotor1Mean = 1 << 2,
            BlockadeMotor2Mean = 1 << 3,
            BlockadeMotor1TooSlow = 1 << 4,
            BlockadeMotor2TooSlow = 1 << 5,
            BlockadeMotor1StrainGaugeSensor = 1 << 6,
            BlockadeMotor2StrainGaugeSensor = 1 << 7
        }

        /// <summary>
        /// Bit layout of the Error2 byte, where every one of the 8 bits maps to a code. The same
        /// code can sit on a different bit in the event log: C61 (BlockadeTimeout) is bit 2 here
        /// but bit 0 of Bitfield4.
        /// </summary>
        public enum StandControlC1Error2
        {
            SensorModuleError = 1 << 0,
            BlockadeExternalDigitalStrainGaugeSensor = 1 << 1,
            BlockadeTimeout = 1 << 2,
            PositionDifferenceMotor1UndMotor2 = 1 << 3,
            PositionDifferenceOtherModules = 1 << 4,
            VoltageTooLow = 1 << 5,
            VoltageTooHigh = 1 << 6,
            NoPulses = 1 << 7
        }

        /// <summary>
        /// Bit layout of the Error3 byte, where every bit maps to a code. BlockadeStrainGaugeBus is
        /// bit 7 both here and in Bitfield3, and it yields C27 in both decoders.
        /// </summary>
        public enum StandControlC1Error3
        {
            ShortCircuitMotor1 = 1 << 0,
            ShortCircuitMotor2 = 1 << 1,
            CableUnpluggedMotor1 = 1 << 2,
            CableUnpluggedMotor2 = 1 << 3,
            ButtonStuckButtonUpwards = 1 << 4,
            ButtonStuckButtonDownwards = 1 << 5,
            CommandContradiction = 1 << 6,
            BlockadeStrainGaugeBus = 1 << 7
        }

        /// <summary>
        /// Bit layout of another status byte. Its bits 6 and 7 hold the same button flags as bits 6
        /// and 7 of StandControlC1State1.
        /// </summary>
        public enum StandControlC1State3
        {
            LastMoveUpwards = 1 << 0,
            ReferencingRequired = 1 << 1,
            ParameterMismatch = 1 << 2,
            SystemProtection = 1 << 3,
            VoltageError = 1 << 4,
            RelayContactSticks = 1 << 5,
            ControlBoxUpPressed = 1 << 6,
            ControlBoxDownPressed = 1 << 7
        }

        /// <summary>
        /// Raw status byte whose bits follow StandControlC1State1. IsReferencing, IsMoving and
        /// HasStopped all read from it.
        /// </summary>
        public byte State1 { get; set; }

        /// <summary>
        /// Raw bytes as last assigned; the getters return these unchanged, while the decoded codes
        /// are kept separately in _errors.
        /// </summary>
        private byte _error1;
        private byte _error2;
        private byte _error3;
        /// <summary>
        /// One list for each error byte. Setting a byte replaces its codes, so a code is listed once
        /// and goes when its bit clears.
        /// </summary>
        private readonly List<StandControlC1Error>[] _errors = { new List<StandControlC1Error>(), new List<StandControlC1Error>(), new List<StandControlC1Error>() };

        /// <summary>
        /// Keeps the last assigned value even while referencing, so it is reported again once the
        /// ReferencingActive bit clears.
        /// </summary>
        private int _position;

        /// <summary>
        /// The setter always stores the value. The getter decides on each read from State1.
        /// Example: with _position = 350, State1 = 0x04 gives 0, and State1 = 0x00 gives 350.
        /// </summary>
        public override int Position
        {
            get
            {
                // While referencing is active the stored position is hidden and 0 is reported.
                if(IsReferencing)
                {
                    return 0;
                }
                else
                {
                    return _position;
                }
            }
            set
            {
                _position = value;
            }
        }

        /// <summary>
        /// Tests only bit 2, so other flags don't change the result. Example: State1 = 0x24
        /// (Stopped and ReferencingActive) gives true.
        /// </summary>
        public override bool IsReferencing
        {
            get
            {
                return (State1 & (byte)StandControlC1State1.ReferencingActive) == (byte)StandControlC1State1.ReferencingActive;
            }
        }

        /// <summary>
        /// Having both direction bits set (0x03) also counts as moving. Flags such as MovesSlowly
        /// or SoftStop alone (0x08, 0x10) give false.
        /// </summary>
        public override bool IsMoving
        {
            get
            {
                // True if either direction bit is set. Example: State1 = 0x02 (moving down) gives
                // true.
                return (State1 & (byte)StandControlC1State1.MovesUpwards) == (byte)StandControlC1State1.MovesUpwards || (State1 & (byte)StandControlC1State1.MovesDownwards) == (byte)StandControlC1State1.MovesDownwards;
            }
        }

        /// <summary>
        /// Tests bit 5 by itself and does not look at the direction bits, so State1 = 0x21 makes
        /// both HasStopped and IsMoving true.
        /// </summary>
        public override bool HasStopped
        {
            get
            {
                return (State1 & (byte)StandControlC1State1.Stopped) == (byte)StandControlC1State1.Stopped;
            }
        }

        /// <summary>
        /// Each set bit maps to one controller error code, added in bit order from 0 to 7. They
        /// replace the byte's earlier codes, so a value of 0 leaves none.
        /// </summary>
        public byte Error1 {
            get
            {
                return _error1;
            }
            set
            {
                _error1 = value;
                // Clearing before decoding makes the list show only the new byte. Without it, each
                // assignment would add codes again. Example: setting 0x03 and then 0x01 leaves
                // only C34, not C34, C35 and C34.
                _errors[0].Clear();

                // C34
                if((_error1 & (int)StandControlC1Error1.BlockadeMotor1CurrentTooHigh)
                    == (int)StandControlC1Error1.BlockadeMotor1CurrentTooHigh)
                {
                    // Codes are added in bit order, not in code number order. Example: 0x41 (bits
                    // 0 and 6) gives C34 followed by C21.
                    _errors[0].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C34));
                }

                // C35
                if ((_error1 & (int)StandControlC1Error1.BlockadeMotor2CurrentTooHigh)
                    == (int)StandControlC1Error1.BlockadeMotor2CurrentTooHigh)
                {
                    _errors[0].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C35));
                }

                // C30
                if ((_error1 & (int)StandControlC1Error1.BlockadeMotor1Mean)
                    == (int)StandControlC1Error1.BlockadeMotor1Mean)
                {
                    _errors[0].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C30));
                }

                // C31
                if ((_error1 & (int)StandControlC1Error1.BlockadeMotor2Mean)
                    == (int)StandControlC1Error1.BlockadeMotor2Mean)
                {
                    _errors[0].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C31));
                }

                // C71
                if ((_error1 & (int)StandControlC1Error1.BlockadeMotor1TooSlow)
                    == (int)StandControlC1Error1.BlockadeMotor1TooSlow)
                {
                    _errors[0].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C71));
                }

                // C72
                if ((_error1 & (int)StandControlC1Error1.BlockadeMotor2TooSlow)
                    == (int)StandControlC1Error1.BlockadeMotor2TooSlow)
                {
                    _errors[0].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C72));
                }

                // C21
                if ((_error1 & (int)StandControlC1Error1.BlockadeMotor1StrainGaugeSensor)
                    == (int)StandControlC1Error1.BlockadeMotor1StrainGaugeSensor )
                {
                    _errors[0].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C21));
                }

                // C22
                if ((_error1 & (int)StandControlC1Error1.BlockadeMotor2StrainGaugeSensor)
                    == (int)StandControlC1Error1.BlockadeMotor2StrainGaugeSensor)
                {
                    _errors[0].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C22));
                }
            }
        }

        /// <summary>
        /// These bits do not follow the same order as the event-log Bitfield4. For example,
        /// VoltageTooLow is bit 5 here but bit 4 in the event log.
        /// </summary>
        public byte Error2 {
            get
            {
                return _error2;
            }
            set
            {
                _error2 = value;
                // Same replace rule as Error1, applied to slot 1. Example: 0x60 sets bits 5 and 6
                // and gives C81 then C82. The event-log decoder lists the same two faults as C82
                // then C81, because their bits are swapped in Bitfield4.
                _errors[1].Clear();

                // C40
                if((_error2 & (int)StandControlC1Error2.SensorModuleError)
                    == (int)StandControlC1Error2.SensorModuleError)
                {
                    _errors[1].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C40));
                }

                // C26
                if ((_error2 & (int)StandControlC1Error2.BlockadeExternalDigitalStrainGaugeSensor)
                    == (int)StandControlC1Error2.BlockadeExternalDigitalStrainGaugeSensor)
                {
                    _errors[1].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C26));
                }

                // C61
                if ((_error2 & (int)StandControlC1Error2.BlockadeTimeout)
                    == (int)StandControlC1Error2.BlockadeTimeout)
                {
                    _errors[1].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C61));
                }

                // C38
                if ((_error2 & (int)StandControlC1Error2.PositionDifferenceMotor1UndMotor2)
                    == (int)StandControlC1Error2.PositionDifferenceMotor1UndMotor2)
                {
                    _errors[1].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C38));
                }

                // C39
                if ((_error2 & (int)StandControlC1Error2.PositionDifferenceOtherModules)
                    == (int)StandControlC1Error2.PositionDifferenceOtherModules)
                {
                    _errors[1].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C39));
                }

                // C81
                if ((_error2 & (int)StandControlC1Error2.VoltageTooLow)
                    == (int)StandControlC1Error2.VoltageTooLow)
                {
                    _errors[1].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C81));
                }

                // C82
                if ((_error2 & (int)StandControlC1Error2.VoltageTooHigh)
                    == (int)StandControlC1Error2.VoltageTooHigh)
                {
                    _errors[1].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C82));
                }

                // C15
                if ((_error2 & (int)StandControlC1Error2.NoPulses)
                    == (int)StandControlC1Error2.NoPulses)
                {
                    // Bit 7 (0x80) here, but bit 5 of Bitfield4 in the event log. Both produce
                    // C15.
                    _errors[1].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C15));
                }
            }
        }

        /// <summary>
        /// Unlike Error1 and Error2, this byte carries stuck-button and wiring faults that have no
        /// equivalent in the event-log bitfields.
        /// </summary>
        public byte Error3 {
            get
            {
                return _error3;
            }
            set
            {
                _error3 = value;
                // Same replace rule, applied to slot 2. Example: 0x30 (both buttons stuck) gives
                // C52 then C53, and setting 0x00 afterwards leaves this slot empty.
                _errors[2].Clear();

                // C01
                if((_error3 & (int)StandControlC1Error3.ShortCircuitMotor1)
                    == (int)StandControlC1Error3.ShortCircuitMotor1)
                {
                    _errors[2].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C01));
                }

                // C02
                if ((_error3 & (int)StandControlC1Error3.ShortCircuitMotor2)
                    == (int)StandControlC1Error3.ShortCircuitMotor2)
                {
                    _errors[2].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C02));
                }

                // C11
                if ((_error3 & (int)StandControlC1Error3.CableUnpluggedMotor1)
                    == (int)StandControlC1Error3.CableUnpluggedMotor1)
                {
                    _errors[2].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C11));
                }

                // C12
                if ((_error3 & (int)StandControlC1Error3.CableUnpluggedMotor2)
                    == (int)StandControlC1Error3.CableUnpluggedMotor2)
                {
                    _errors[2].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C12));
                }

                // C52
                if ((_error3 & (int)StandControlC1Error3.ButtonStuckButtonUpwards)
                    == (int)StandControlC1Error3.ButtonStuckButtonUpwards)
                {
                    _errors[2].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C52));
                }

                // C53
                if ((_error3 & (int)StandControlC1Error3.ButtonStuckButtonDownwards)
                    == (int)StandControlC1Error3.ButtonStuckButtonDownwards)
                {
                    _errors[2].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C53));
                }

                // C51
                if ((_error3 & (int)StandControlC1Error3.CommandContradiction)
                    == (int)StandControlC1Error3.CommandContradiction)
                {
                    _errors[2].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C51));
                }

                // C27
                if ((_error3 & (int)StandControlC1Error3.BlockadeStrainGaugeBus)
                    == (int)StandControlC1Error3.BlockadeStrainGaugeBus)
                {
                    // The only bit these decoders treat alike: bit 7 produces C27 here and in
                    // event-log field 3.
                    _errors[2].Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C27));
                }
            }
        }

        /// <summary>
        /// SelectMany is lazy. Each enumeration reads the three lists as they are at that moment,
        /// not when the property was read. Assigning an Error byte while a caller is still
        /// enumerating changes the List being iterated, and List then throws
        /// InvalidOperationException. Example: Error1 = 0x01 and Error3 = 0x10 yield C34 then C52.
        /// </summary>
        public override IEnumerable<IControlBoxError> Errors
        {
            get
            {
                // The codes of Error1, Error2 and Error3, in this order.
                return this._errors.SelectMany(errors => errors);
            }
        }
    }
}
