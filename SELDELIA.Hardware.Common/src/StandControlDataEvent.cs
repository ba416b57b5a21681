/*
 * Models entries from the control box's event memory and the log that collects them. Each entry
 * holds a runtime Timestamp in seconds, split into days, hours, minutes and seconds, along with
 * its readings and a list of errors. ExtractErrorsFromEventData turns the error byte of one event
 * field into error codes. The log drops entries whose Timestamp is already present and can reorder
 * them newest first. Assigning to the derived time parts does nothing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SELDELIA.Hardware.Common.Interfaces;
using SELDELIA.Hardware.Enums;
using System.Xml.Serialization;

namespace SELDELIA.Hardware.Common
{
    /// <summary>
    /// Eintrag aus dem Ereignisspeicher des Stand.Control C1
    /// </summary>
    public class StandControlDataEvent : IEquatable<StandControlDataEvent>
    {
        /// <summary>
        /// These are the masks of event field 2. MovesUpwards is a direction flag, and
        /// ExtractErrorsFromEventData maps no error to it.
        /// </summary>
        public enum Bitfield2
        {
            BlockadeMotor1CurrentTooHigh = 1 << 0,
            BlockadeMotor2CurrentTooHigh = 1 << 1,
            MovesUpwards = 1 << 2,
        }
        /// <summary>
        /// These are the masks of event field 3. The bits for the motor 1, motor 2 and external
        /// strain-gauge sensors (1 &lt;&lt; 4 to 1 &lt;&lt; 6) have no error mapped to them; only
        /// the bus bit does.
        /// </summary>
        public enum Bitfield3
        {
	        BlockadeMotor1Mean = 1 << 0,
	        BlockadeMotor2Mean = 1 << 1,
	        BlockadeMotor1TooSlow = 1 << 2,
	        BlockadeMotor2TooSlow = 1 << 3,
	        BlockadeMotor1StrainGaugeSensor = 1 << 4,
	        BlockadeMotor2StrainGaugeSensor = 1 << 5,
	        BlockadeExternalStrainGaugeSensor = 1 << 6,
	        BlockadeStrainGaugeBus = 1 << 7
        }
        /// <summary>
        /// These are the masks of event field 4. ExtractErrorsFromEventData maps each of the six
        /// bits to an error code.
        /// </summary>
        public enum Bitfield4
        {
	        BlockadeTimeout = 1 << 0,
	        ShortCircuitMotor1 = 1 << 1,
	        ShortCircuitMotor2 = 1 << 2,
	        VoltageTooHigh = 1 << 3,
	        VoltageTooLow = 1 << 4,
	        NoPulses = 1 << 5
        }



        /// <summary>
        /// Ordnungsnummer des Eintrags
        /// </summary>
        [XmlIgnore]
        public int Number { get; set; }
        /// <summary>
        /// Zeitstempel des Eintrags. Die Laufzeit des Stand.Control C1 in Sekunden, wird alle 5 Sekunden hochgezählt.
        /// </summary>
        [XmlIgnore]
        public int Timestamp { get; set; }
        /// <summary>
        /// This is the number of whole days in Timestamp. For example, 90061 s gives 1 day, and
        /// Hours, Minutes and Seconds then give 1, 1 and 1.
        /// </summary>
        public int Days
        {
            get
            {
                return Timestamp / 60 / 60 / 24;
            }
            // The empty setter lets XmlSerializer, which writes only public read/write properties,
            // output the value while Timestamp itself is XmlIgnore. Any value read back into this
            // property is discarded.
            set
            {
            }
        }
        public int Hours
        {
            get
            {
                // This is the remainder after whole days, divided into whole hours, which gives 0
                // to 23 for a non-negative Timestamp. C# % keeps the sign, so a negative Timestamp
                // gives negative parts.
                return (Timestamp % 86400) / 60 / 60;
            }
            set
            {
            }
        }
        public int Minutes
        {
            get
            {
                // This takes the seconds left after whole days and hours and divides them into
                // whole minutes, giving 0 to 59.
                return ((Timestamp % 86400) % 3600) / 60;
            }
            set
            {
            }
        }
        public int Seconds
        {
            get
            {
                // These are the seconds left after whole minutes are removed. Days, Hours, Minutes
                // and Seconds together add back up to Timestamp.
                return ((Timestamp % 86400) % 3600) % 60;
            }
            set
            {
            }
        }
        /// <summary>
        /// Sensorposition in mm
        /// </summary>
        public int Position { get; set; }
        /// <summary>
        /// flag ob der Gerätestand aufwärts bewegt wurde
        /// </summary>
        public bool MovesUp { get; set; }
        /// <summary>
        /// Länge der letzten Fahrt in sek.
        /// </summary>
        public int Moves { get; set; }
        /// <summary>
        /// (Akku-) Spannung in V
        /// </summary>
        public double UBat { get; set; }
        /// <summary>
        /// Stromstärke in A (Motor 1)
        /// </summary>
        public double IMotor1 { get; set; }
        /// <summary>
        /// Stromstärke in A (Motor 2)
        /// </summary>
        public double IMotor2 { get; set; }

        // Error
        public List<StandControlC1Error> Errors { get; } = new List<StandControlC1Error>();

        /// <summary>
        /// Decodes the error byte of event-log field number fieldNumber (2, 3 or 4). Any other
        /// fieldNumber returns an empty list. The bit masks here match Bitfield2 to Bitfield4.
        /// </summary>
        public static List<StandControlC1Error> ExtractErrorsFromEventData(int fieldNumber, byte errorData)
        {
            // A new list is built on each call. Bits without a mapped code are ignored, so an
            // errorData of 0 gives an empty list.
            List<StandControlC1Error> errors = new List<StandControlC1Error>();

            switch (fieldNumber)
            {
                case 2:
                    // Each check tests one mask on its own, so several set bits add several errors
                    // in the order they are tested. For example, field 2 with 0x03 yields C34 and
                    // then C35.
                    if ((errorData & (int)Bitfield2.BlockadeMotor1CurrentTooHigh) == (int)Bitfield2.BlockadeMotor1CurrentTooHigh)
                    {
                        errors.Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C34));
                    }

                    if ((errorData & (int)Bitfield2.BlockadeMotor2CurrentTooHigh) == (int)Bitfield2.BlockadeMotor2CurrentTooHigh)
                    {
                        errors.Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C35));
                    }
                    break;
                case 3:
                    // Field 3 adds C30, C31, C71 and C72 for bits 0 to 3 and C27 for bit 7. Bits 4
                    // to 6 add nothing, so field 3 with 0x70 yields no errors.
                    if ((errorData & (int)Bitfield3.BlockadeMotor1Mean) == (int)Bitfield3.BlockadeMotor1Mean)
                    {
                        errors.Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C30));
                    }

                    if ((errorData & (int)Bitfield3.BlockadeMotor2Mean) == (int)Bitfield3.BlockadeMotor2Mean)
                    {
                        errors.Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C31));
                    }

                    if ((errorData & (int)Bitfield3.BlockadeMotor1TooSlow) == (int)Bitfield3.BlockadeMotor1TooSlow)
                    {
                        errors.Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C71));
                    }

                    if ((errorData & (int)Bitfield3.BlockadeMotor2TooSlow) == (int)Bitfield3.BlockadeMotor2TooSlow)
                    {
                        errors.Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C72));
                    }

                    if ((errorData & (int)Bitfield3.BlockadeStrainGaugeBus) == (int)Bitfield3.BlockadeStrainGaugeBus)
                    {
                        errors.Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C27));
                    }
                    break;
                case 4:
                    // For field 4, bit 0 maps to C61, bits 1 and 2 to C01 and C02, bit 3 to C82,
                    // bit 4 to C81 and bit 5 to C15.
                    if ((errorData & (int)Bitfield4.BlockadeTimeout) == (int)Bitfield4.BlockadeTimeout)
                    {
                        errors.Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C61));
                    }

                    if ((errorData & (int)Bitfield4.ShortCircuitMotor1) == (int)Bitfield4.ShortCircuitMotor1)
                    {
                        errors.Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C01));
                    }

                    if ((errorData & (int)Bitfield4.ShortCircuitMotor2) == (int)Bitfield4.ShortCircuitMotor2)
                    {
                        errors.Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C02));
                    }

                    if ((errorData & (int)Bitfield4.VoltageTooHigh) == (int)Bitfield4.VoltageTooHigh)
                    {
                        errors.Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C82));
                    }

                    if ((errorData & (int)Bitfield4.VoltageTooLow) == (int)Bitfield4.VoltageTooLow)
                    {
                        errors.Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C81));
                    }

                    // For example, field 4 with 0x38 sets bits 3, 4 and 5 and yields C82, C81 and
                    // C15 in that order.
                    if ((errorData & (int)Bitfield4.NoPulses) == (int)Bitfield4.NoPulses)
                    {
                        errors.Add(new StandControlC1Error(StandControlC1Error.StandControlC1ErrorCode.C15));
                    }
                    break;
            }
            

            return errors;   
        }

        /// <summary>
        /// Entries with the same Timestamp are equal; List.Contains in AddDataEvent uses this through
        /// IEquatable. Passing a null other throws a NullReferenceException.
        /// </summary>
        public bool Equals(StandControlDataEvent other)
        {
            return this.Timestamp == other.Timestamp;
        }
    }

    /// <summary>
    /// Holds an event log that has been read out, together with the type, serial number, build date
    /// and firmware strings of the adapter and the control box, and the box's life data.
    /// </summary>
    public class StandControlDataEventLog
    {
        /// <summary>
        /// This has a setter because SortDataEvents replaces the list. Code that kept the old
        /// reference still sees the unsorted list.
        /// </summary>
        public List<StandControlDataEvent> DataEvents { get; set; } = new List<StandControlDataEvent>();

        public ModuleType AdapterDeviceType { get; set; }

        public string AdapterDeviceHardwareSerialNumber { get; set; }

        public string AdapterDeviceBuildDateString { get; set; }

        public string AdapterDeviceFirmwareVersionString { get; set; }


        public ModuleType ControlBoxType { get; set; }

        public string ControlBoxHardwareSerialNumber { get; set; }

        public string ControlBoxBuildDateString { get; set; }

        public string ControlBoxFirmwareVersionString { get; set; }

        /// <summary>
        /// This stays null until it is assigned.
        /// </summary>
        public StandControlC1LifeData LifeData { get; set; }

        /// <summary>
        /// Duplicate checking depends on List.Contains, so an entry with the Timestamp of one in the
        /// log is not added again.
        /// </summary>
        public bool AddDataEvent(StandControlDataEvent dataEvent)
        {
            // Contains walks the whole list, so each add costs time in proportion to the number of
            // entries already stored.
            if(this.DataEvents.Contains(dataEvent))
            {
                return false;
            }

            // Entries are appended in the order they arrive, and the list is ordered only after
            // SortDataEvents runs.
            this.DataEvents.Add(dataEvent);

            return true;
        }

        public void SortDataEvents()
        {
            // The entry with the largest Timestamp comes first. OrderByDescending is a stable
            // sort, so entries with equal Timestamps, which can only get in by adding to
            // DataEvents directly, keep their relative order.
            this.DataEvents = this.DataEvents.OrderByDescending(dataEvents => dataEvents.Timestamp).ToList();
        }
    }
}
