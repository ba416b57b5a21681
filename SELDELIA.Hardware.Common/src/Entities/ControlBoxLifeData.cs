/*
 * Decodes a life-data message into lifetime counters: seconds under voltage, time in motion,
 * counts of upward and downward moves, and four peak motor values, each read little-endian from
 * fixed byte offsets. Days, Hours, Minutes and Seconds split the time under voltage for ToString,
 * which prints every value as German-labelled text lines.
 */
using System;
using SELDELIA.Hardware.Common.Interfaces;
using SELDELIA.Hardware.Common.Utilities;

namespace SELDELIA.Hardware.Common.Entities
{
    public class ControlBoxLifeData : IControlBoxLifeData
    {
        public int TimeUnderVoltage { get; }

        /// <summary>
        /// Integer division yields whole units; e.g. 90061 seconds gives 1 day, 1 hour, 1 minute
        /// and 1 second across these four properties.
        /// </summary>
        public int Days => TimeUnderVoltage / 60 / 60 / 24;

        public int Hours => TimeUnderVoltage % 86400 / 60 / 60;

        public int Minutes => TimeUnderVoltage % 86400 % 3600 / 60;

        public int Seconds => TimeUnderVoltage % 86400 % 3600 % 60;

        public int TimeInMove { get; }

        public int MovesUpwards { get;  }

        public int MovesDownwards { get;  }

        public double MaximumPowerConsumptionWhileMovingUpwardsOfMotor1 { get; }

        public double MaximumPowerConsumptionWhileMovingUpwardsOfMotor2 { get; }

        public double MaximumPowerConsumptionWhileMovingDownwardsOfMotor1 { get; }

        public double MaximumPowerConsumptionWhileMovingDownwardsOfMotor2 { get; }

        public ControlBoxLifeData(Byte[] bytes)
        {
            // Four bytes, lowest first; a top byte of 0x80 or more lands in the sign bit and makes
            // the int negative.
            TimeUnderVoltage = (bytes[7] << 24) | (bytes[6] << 16) | (bytes[5] << 8) | bytes[4];
            TimeInMove = (bytes[11] << 24) | (bytes[10] << 16) | (bytes[9] << 8) | bytes[8];
            MovesUpwards = (bytes[13] << 8) | bytes[12];
            MovesDownwards = (bytes[15] << 8) | bytes[14];
            // Bytes 16 to 23 are skipped; each 16-bit raw value is scaled by 0.01, so raw 1234
            // becomes 12.34.
            MaximumPowerConsumptionWhileMovingUpwardsOfMotor1 = ((bytes[25] << 8) | bytes[24]) * 0.01;
            MaximumPowerConsumptionWhileMovingUpwardsOfMotor2 = ((bytes[27] << 8) | bytes[26]) * 0.01;
            MaximumPowerConsumptionWhileMovingDownwardsOfMotor1 = ((bytes[29] << 8) | bytes[28]) * 0.01;
            MaximumPowerConsumptionWhileMovingDownwardsOfMotor2 = ((bytes[31] << 8) | bytes[30]) * 0.01;
        }

        public override string ToString()
        {
            return
                $"Zeit unter Strom Tage: {Days:0000}, Std.: {Hours:00}, Min.: {Minutes:00}, Sek.: {Seconds:00} \r\nFahrten in Sek.: {TimeInMove} \r\nFahrten hoch: {MovesUpwards}\r\nFahrten herunter: {MovesDownwards} \r\nMaximaler Stromverbrauch hoch: {MaximumPowerConsumptionWhileMovingUpwardsOfMotor1}; {MaximumPowerConsumptionWhileMovingUpwardsOfMotor2} \r\nMaximaler Stromverbrauch runter: {MaximumPowerConsumptionWhileMovingDownwardsOfMotor1}; {MaximumPowerConsumptionWhileMovingDownwardsOfMotor2} \r\n";
        }
    }
}
