using System;
using SELDELIA.Hardware.Common.Interfaces;

namespace SELDELIA.Hardware.Common.Entities
{
    /// <summary>
    ///     Implementation of IControlBoxHistoryEvent
    /// </summary>
    public class ControlBoxHistoryEvent : IControlBoxHistoryEvent, IComparable
    {

        /// <summary>
        /// 	Parameters: [0, 1, 2, 3, 4, 5, 6, 7,(8)...]<br/>
		///     Values:   [16,(0), 0, 0, 1, x, x, x,(y)...]<br/>
        ///		→ length = 28 | Type = 0 | Header
        ///
        /// 	Parameters: [0, 1, 2, 3, 4, 5, 6, 7, 8,	9,10,11,12,13,14, 15,	  16,	 17,	  18,      19,      20,      21,  22,  23]<br/>                                  
        /// 	Values:     [37, 0, 0, 1, 4, t, t, t, t, p, p,wl,wh,uc,ml, mlh, ua, uah, ilo1, ihi1, ilo2, ihi2, 00h, 00h, 96h]<br/>
        /// 	→ Length = 37 | Adr = 1 | Type = 4 | Event Log Data | Checksum        
        /// </summary>
        /// <param name="bytes">The full data of the message</param>
        public ControlBoxHistoryEvent(byte[] bytes)
        {
            Number = bytes[4];
            Timestamp = (bytes[8] << 24) | (bytes[7] << 16) | (bytes[6] << 8) | bytes[5];
            Position = (bytes[10] << 8) | bytes[9];
            MovesUp = (bytes[18] & 0x04) == 0x04;
            Moves = (bytes[12] << 8) | bytes[11];
            UBat = bytes[13] * 0.25d;
            IMotor1 = bytes[15] * 0.1d;
            IMotor2 = bytes[17] * 0.1d;

            ControlBoxErrors.Add(2,bytes[18]);
            ControlBoxErrors.Add(3, bytes[19]);
            ControlBoxErrors.Add(4, bytes[20]);
        }

        /// <summary>
        ///     Bytenumber 4
        /// </summary>
        public int Number { get; }

        /// <summary>
        ///     Seconds since 01.01.2000
        ///     Byte 8,7,6,5
        /// </summary>
        public int Timestamp { get; }

        public int Days => Timestamp / 60 / 60 / 24;

        public int Hours => Timestamp % 86400 / 60 / 60;

        public int Minutes => Timestamp % 86400 % 3600 / 60;

        public int Seconds => Timestamp % 86400 % 3600 % 60;

        /// <summary>
        ///     Bytes 10/9
        /// </summary>
        public int Position { get; }

        /// <summary>
        ///     Byte 18
        /// </summary>
        public bool MovesUp { get; }

        /// <summary>
        ///     Bytes 12/11
        /// </summary>
        public int Moves { get; }

        /// <summary>
        ///     Byte 13
        /// </summary>
        public double UBat { get; }

        /// <summary>
        ///     Byte 15
        /// </summary>
        public double IMotor1 { get; }

        /// <summary>
        ///     Byte 17
        /// </summary>
        public double IMotor2 { get; }

        public IControlBoxHistoryEventErrors ControlBoxErrors { get; } = new ControlBoxHistoryEventErrors();

        public override string ToString()
        {
            var dir = MovesUp ? "hoch" : "runter";
            return
                $"Tage: {Days:0000}, Std.: {Hours:00}, Min.: {Minutes:00}, Sek.: {Seconds:00}\r\nPosition: {Position} \r\nRichtung: {dir} \r\nFahrten: {Moves} \r\nU: {UBat} \r\nI: {IMotor1}; {IMotor2} \r\nFehler: {ControlBoxErrors} \r\n";
        }

        /// <inheritdoc />
        public int CompareTo(object obj)
        {
            if (obj == null) return 0;

            if (obj.GetType() != typeof(ControlBoxHistoryEvent)) return 0;

            var otherEvent = (IControlBoxHistoryEvent)obj;

            if (Timestamp > otherEvent.Timestamp) return -1;

            if (Timestamp < otherEvent.Timestamp) return 1;

            return 0;
        }
    }
}
