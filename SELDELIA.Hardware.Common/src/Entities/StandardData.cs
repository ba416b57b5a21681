/*
 * Decodes a standard status frame into motor, button and status values. It reads 16-bit fields
 * little-endian from fixed offsets starting at byte 4 and passes bytes 18–19 and 22–23 to the two
 * status decoders.
 */
using SELDELIA.Hardware.Common.Interfaces;

namespace SELDELIA.Hardware.Common.Entities
{
    public class StandardData : IStandardData
    {
        public StandardData(byte[] bytes)
        {
            ModuleId = bytes[3]; // Modul-Identifier

            PwmMotor1 = bytes[4] | (bytes[5] << 8);
            PwmMotor2 = bytes[6] | (bytes[7] << 8);

            PositionMotor1 = bytes[8] | (bytes[9] << 8);
            PositionMotor2 = bytes[10] | (bytes[11] << 8);

            PulseWidthMotor1 = bytes[12] | (bytes[13] << 8);
            PulseWidthMotor2 = bytes[14] | (bytes[15] << 8);

            // The raw button value is divided by 4 and truncated, so 13 becomes 3.
            ButtonUp = (int) (bytes[16] / 4.0);
            ButtonDown = (int) (bytes[17] / 4.0);

            SystemStatus1 = new SystemStatus1(bytes[18], bytes[19]);

            StopUpTicks = bytes[20];
            StopDownTicks = bytes[21];

            SystemStatus2 = new SystemStatus2(bytes[22], bytes[23]);

            HotCounter = bytes[24] | (bytes[25] << 8);

            // Only exactly 0x01 counts as digital; any other value, 0xFF included, reads as false.
            Digital = bytes[26] == 0x01;
        }

        public int ModuleId { get; }

        public int PwmMotor1 { get; }

        public int PwmMotor2 { get; }

        public int PositionMotor1 { get; }

        public int PositionMotor2 { get; }

        public int PulseWidthMotor1 { get; }

        public int PulseWidthMotor2 { get; }

        public int ButtonUp { get; }

        public int ButtonDown { get; }

        public ISystemStatus1 SystemStatus1 { get; }

        public int StopUpTicks { get; }

        public int StopDownTicks { get; }

        public ISystemStatus2 SystemStatus2 { get; }

        public int HotCounter { get; }

        public bool Digital { get; }
    }
}
