using System;
using System.Collections.Generic;
using SELDELIA.Hardware.Common.Interfaces;
using SELDELIA.Hardware.Common.Extensions;
using SELDELIA.Hardware.Enums;
using System.Xml.Serialization;

namespace SELDELIA.Hardware.Common
{
    /// <summary>
    /// letzte Fahrt des Stand.Control C1
    /// </summary>
    public class StandControlC1LastTravelData : IControlBoxLastTravelData
    {
        /// <summary>
        /// Zeit der letzten Fahrt
        /// </summary>
        public DateTime Timestamp { get; private set; }
        /// <summary>
        /// Position Motor 1, 0,1008mm
        /// </summary>
        public int PositionMotor1 { get; private set; }
        /// <summary>
        /// Position Motor 2, 0,1008mm
        /// </summary>
        public int PositionMotor2 { get; private set; }
        /// <summary>
        /// Laufzeit, 8ms
        /// </summary>
        public double Runtime { get; private set; }
        /// <summary>
        /// Meldungscode
        /// </summary>
        public LTDMessages Message { get; private set; }
        /// <summary>
        /// durchschnittlicher Stromverbrauch während der letzten Fahrt von Motor 1
        /// </summary>
        public double AverageCurrentMotor1 { get; private set; }
        /// <summary>
        /// durchschnittlicher Stromverbrauch während der letzten Fahrt von Motor 2
        /// </summary>
        public double AverageCurrentMotor2 { get; private set; }
        /// <summary>
        /// maximaler Stromverbrauch während der letzten Fahrt von Motor 1
        /// </summary>
        public double MaximumCurrentMotor1 { get; private set; }
        /// <summary>
        /// maximaler Stromverbrauch während der letzten Fahrt von Motor 2
        /// </summary>
        public double MaximumCurrentMotor2 { get; private set; }
        /// <summary>
        /// Anzahl der nicht abgerufenene "Heissläufer"
        /// </summary>
        public int HotCounter { get; private set; }

        /// <summary>
        /// ctor. liest letzte Fahrt aus einem Byte-Array
        /// </summary>
        /// <param name="bytes"></param>
        public StandControlC1LastTravelData(byte[] bytes)
        {
            // Timestamp is the time the record is decoded on this side, not a value read from the
            // controller, so it is only meaningful if the object is built right after the read.
            this.Timestamp = DateTime.Now;
            // All fields are 16-bit little-endian pairs starting at offset 4, so bytes needs at
            // least 22 entries or an IndexOutOfRangeException is thrown. Example: bytes[4]=0x10,
            // bytes[5]=0x02 gives 0x0210 = 528.
            this.PositionMotor1 = (bytes[5] << 8) + bytes[4];
            this.PositionMotor2 = (bytes[7] << 8) + bytes[6];
            // The raw count is in 8 ms steps, so 250 becomes 2.0 seconds.
            this.Runtime = ((bytes[9] << 8) + bytes[8]) * 0.008;
            // The raw value is cast without checking, so an unlisted code becomes an unnamed
            // LTDMessages value instead of throwing.
            this.Message = (LTDMessages)((bytes[11] << 8) + bytes[10]);
            // Currents are in 0.01 A steps, so 153 becomes 1.53 A.
            this.AverageCurrentMotor1 = ((bytes[13] << 8) + bytes[12]) * 0.01;
            this.AverageCurrentMotor2 = ((bytes[15] << 8) + bytes[14]) * 0.01;
            this.MaximumCurrentMotor1 = ((bytes[17] << 8) + bytes[16]) * 0.01;
            this.MaximumCurrentMotor2 = ((bytes[19] << 8) + bytes[18]) * 0.01;
            this.HotCounter = (bytes[21] << 8) + bytes[20];
        }

        public override string ToString()
        {
            // Values are formatted with the current culture, so decimal separators and the date
            // format change with the machine's locale.
            return "Datum: " + Timestamp.ToString() +
                    "\nLaufzeit: " + Runtime.ToString() + " sek." +
                    "\nMotor 1 - Position: " + PositionMotor1.ToString() + " / Durchschnittsstrom: " + AverageCurrentMotor1.ToString() + "A" + " / Maximaler Strom: " + MaximumCurrentMotor1.ToString() + "A" +
                    "\nMotor 2 - Position: " + PositionMotor2.ToString() + " / Durchschnittsstrom: " + AverageCurrentMotor2.ToString() + "A" + " / Maximaler Strom: " + MaximumCurrentMotor2.ToString() + "A" +
                    "\nMeldung: " + Message.ToString() +
                    "\nHOT-Zähler: " + HotCounter.ToString();

        }
    }


    /// <summary>
    /// Lebensdatendatensatz
    /// </summary>
    public class StandControlC1LifeData : IControlBoxLifeData
    {
        /// <summary>
        /// Only the raw second count is excluded from XML, so serialised data carries Days, Hours,
        /// Minutes and Seconds instead.
        /// </summary>
        [XmlIgnore]
        public int TimeUnderVoltage { get; set; }
        /// <summary>
        /// The empty setters exist only so XmlSerializer includes these derived properties.
        /// Deserialising drops their values, and TimeUnderVoltage stays 0.
        /// </summary>
        public int Days {
            get
            {
                // Example: 90061 seconds gives 1 day, 1 hour, 1 minute and 1 second across these
                // four properties.
                return TimeUnderVoltage / 60 / 60 / 24;
            }
            set
            {
            }
        }
        public int Hours
        {
            get
            {
                return (TimeUnderVoltage % 86400) / 60 / 60;
            }
            set
            {
            }
        }
        public int Minutes
        {
            get
            {
                return ((TimeUnderVoltage % 86400) % 3600) / 60;
            }
            set
            {
            }
        }
        public int Seconds
        {
            get
            {
                return ((TimeUnderVoltage % 86400) % 3600) % 60;
            }
            set
            {
            }
        }

        /// <summary>
        /// Fahrzeit in Sekunden
        /// </summary>
        public int TimeInMove { get; set; }
        /// <summary>
        /// Anzahl Aufwärtsfahrten
        /// </summary>
        public int MovesUpwards { get; set; }
        /// <summary>
        /// Anzahl Abwärtsfahrten
        /// </summary>
        public int MovesDownwards { get; set; }
        /// <summary>
        /// Maximaler Stromverbrauch während einer aufwärts gehenden Fahrt in Ampere (motor 1)
        /// </summary>
        public double MaximumPowerConsumptionWhileMovingUpwardsOfMotor1 { get; set; }
        /// <summary>
        /// Maximaler Stromverbrauch während einer aufwärts gehenden Fahrt in Ampere (motor 2)
        /// </summary>
        public double MaximumPowerConsumptionWhileMovingUpwardsOfMotor2 { get; set; }
        /// <summary>
        /// Maximaler Stromverbrauch während einer abwärts gehenden Fahrt in Ampere (motor 1)
        /// </summary>
        public double MaximumPowerConsumptionWhileMovingDownwardsOfMotor1 { get; set; }
        /// <summary>
        /// Maximaler Stromverbrauch während einer abwärts gehenden Fahrt in Ampere (motor 2)
        /// </summary>
        public double MaximumPowerConsumptionWhileMovingDownwardsOfMotor2 { get; set; }

        #region ctor
        public StandControlC1LifeData()
        {

        }

        /// <summary>
        /// Reads little-endian fields starting at offset 4, so bytes needs at least 32 entries.
        /// Bytes 16 to 23 are skipped.
        /// </summary>
        public StandControlC1LifeData(IReadOnlyList<byte> bytes)
        {
            // The top byte is shifted into the sign bit, so a raw value of 0x80000000 or more
            // becomes a negative int, and the Days and Hours values derived from it go negative
            // too.
            TimeUnderVoltage = (bytes[7] << 24) + (bytes[6] << 16) + (bytes[5] << 8) + bytes[4];
            TimeInMove = (bytes[11] << 24) + (bytes[10] << 16) + (bytes[9] << 8) + bytes[8];
            MovesUpwards = (bytes[13] << 8) + bytes[12];
            MovesDownwards = (bytes[15] << 8) + bytes[14];
            MaximumPowerConsumptionWhileMovingUpwardsOfMotor1 = ((bytes[25] << 8) + bytes[24]) * 0.01;
            MaximumPowerConsumptionWhileMovingUpwardsOfMotor2 = ((bytes[27] << 8) + bytes[26]) * 0.01;
            MaximumPowerConsumptionWhileMovingDownwardsOfMotor1 = ((bytes[29] << 8) + bytes[28]) * 0.01;
            MaximumPowerConsumptionWhileMovingDownwardsOfMotor2 = ((bytes[31] << 8) + bytes[30]) * 0.01;
        }
        #endregion
    }
}
