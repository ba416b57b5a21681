using System;
using SELDELIA.Hardware.Common.Interfaces;
using SELDELIA.Hardware.Common.Utilities;

namespace SELDELIA.Hardware.Common.Entities
{
    /// <summary>
    ///     Versions- und Serienummern der Module, 4.3.9 des Pflichtenheft <para/>
    ///     Objekt ist aus serialNumberHex erstellt und liefert nun entsprechenden Daten
    /// </summary> 
    public class SerialNumber : ISerialNumber
    {
        public SerialNumber(byte[] bytes )
        {
            SerialNumberString = BitConverter.ToString(bytes).Replace("-", "").ToLower();
            Type = (bytes[0] >> 3) & 0x0F;
            SubType = bytes[0] & 0x07;
            BuildDate = Utilities.Utilities.SliceBuildDate(bytes);
            TestingStation = bytes[4] & 0x0F;
        }

        public string SerialNumberString { get; }

        public int Type { get; }

        public int SubType { get; }

        public DateTime BuildDate { get; }

        public int TestingStation { get; }
    }
}
