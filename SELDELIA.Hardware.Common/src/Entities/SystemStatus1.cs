/*
 * Turns two status bytes into named flags, one per bit. Byte 1 fills eight flags, and byte 2 fills
 * four.
 */
using SELDELIA.Hardware.Common.Interfaces;

namespace SELDELIA.Hardware.Common.Entities
{
    public class SystemStatus1 : ISystemStatus1
    {
        public SystemStatus1(byte byte1, byte byte2)
        {
            // Each flag tests one mask; e.g. byte1 0x06 sets TableIsMoving and LastMoveWasUp and
            // leaves the other byte1 flags false.
            ReferencingRequired = (byte1 & 0x01) == 0x01;
            TableIsMoving = (byte1 & 0x02) == 0x02;
            LastMoveWasUp = (byte1 & 0x04) == 0x04;
            BlockadePowerMotor1 = (byte1 & 0x08) == 0x08;
            BlockadePowerMotor2 = (byte1 & 0x10) == 0x10;
            MaxPositionReachedOrExceeded = (byte1 & 0x20) == 0x20;
            MinPositionReachedOrExceeded = (byte1 & 0x40) == 0x40;
            ReferencingIsActive = (byte1 & 0x80) == 0x80;

            // Only bits 0x02, 0x04, 0x08 and 0x80 of byte2 set flags; its other bits change
            // nothing.
            TableIsHot = (byte2 & 0x02) == 0x02;
            BlockageAveragingMotor1 = (byte2 & 0x04) == 0x04;
            BlockageAveragingMotor2 = (byte2 & 0x08) == 0x08;
            MotorCablePulled = (byte2 & 0x80) == 0x80;
        }

        public bool ReferencingRequired { get; }

        public bool TableIsMoving { get; }

        public bool LastMoveWasUp { get; }

        public bool BlockadePowerMotor1 { get; }

        public bool BlockadePowerMotor2 { get; }

        public bool MaxPositionReachedOrExceeded { get; }

        public bool MinPositionReachedOrExceeded { get; }

        public bool ReferencingIsActive { get; }

        public bool TableIsHot { get; }

        public bool BlockageAveragingMotor1 { get; }

        public bool BlockageAveragingMotor2 { get; }

        public bool MotorCablePulled { get; }
    }
}
