using SELDELIA.Hardware.Common.Interfaces;

namespace SELDELIA.Hardware.Common.Entities
{
    public class AdcValues : IAdcValues
    {
        /// <summary>
        ///     Six 16-bit little-endian values from byte 4 on: current of motor 1 and 2 (10 mA),
        ///     strain gauge of motor 1, motor 2 and the external one (raw counts), supply voltage (10 mV)
        /// </summary>
        public AdcValues(byte[] bytes)
        {
            ModuleId = bytes[3];
            StromMotor1 = (bytes[4] | (bytes[5] << 8)) * 0.01;
            StromMotor2 = (bytes[6] | (bytes[7] << 8)) * 0.01;
            DMSMotor1 = bytes[8] | (bytes[9] << 8);
            DMSMotor2 = bytes[10] | (bytes[11] << 8);
            DMSExtern = bytes[12] | (bytes[13] << 8);
            UNetzteil = (bytes[14] | (bytes[15] << 8)) * 0.01;
        }

        public int ModuleId { get; }

        public double StromMotor1 { get; set; }

        public double StromMotor2 { get; set; }

        public double DMSMotor1 { get; set; }

        public double DMSMotor2 { get; set; }

        public double DMSExtern { get; set; }

        public double UNetzteil { get; set; }
    }
}
