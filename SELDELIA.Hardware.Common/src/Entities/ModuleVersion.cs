/*
 * Parses module version replies into an ID, a serial number, a software version and a project
 * name. ModuleVersion reads a frame with a length in byte 2 and the ID in byte 3, and its payload
 * starts at byte 4. ModuleVersionForHidModule reads a length from byte 1 and a payload starting at
 * byte 2, uses the fixed ID 10, and builds its project name from the serial type and subtype. Both
 * take five serial bytes and then six version bytes from the start of the payload.
 */
using System;
using SELDELIA.Hardware.Common.Interfaces;
using SELDELIA.Hardware.Common.Utilities;

namespace SELDELIA.Hardware.Common.Entities
{
    public class ModuleVersion : IModuleVersion
    {
        public ModuleVersion(byte[] bytes)
        {
            Id = bytes[3];

            // The payload is three bytes shorter than the length field; e.g. a length of 30 gives
            // 27 payload bytes.
            int dataLength = bytes[2] - 3;
            var data = Utilities.Utilities.SliceBytes(bytes, 4, dataLength);

            // The serial number uses payload bytes 0 to 4, and the software version uses bytes 5
            // to 10.
            SerialNumber = new SerialNumber(Utilities.Utilities.SliceBytes(data, 0, 5));

            SoftwareVersion = new SoftwareVersion(Utilities.Utilities.SliceBytes(data, 5, 6));

            // The project text starts at payload byte 12 and runs for the payload length minus 14;
            // e.g. 27 payload bytes yield 13 ASCII characters, leaving the last two bytes out.
            Project = System.Text.Encoding.ASCII.GetString(Utilities.Utilities.SliceBytes(data, 12, dataLength - 14));
        }

        /// <summary>
        ///     ID of Modul with serial number
        /// </summary>
        public int Id { get; }

        public ISerialNumber SerialNumber { get; }

        public ISoftwareVersion SoftwareVersion { get; }

        public string Project { get; }

        public override string ToString()
        {
            return
                $"Modul ID: {Id} \r\nSeriennummer: {SerialNumber.SerialNumberString} \r\nTyp: {SerialNumber.Type} \r\nSubtyp: {SerialNumber.SubType} \r\nDatum: {SerialNumber.BuildDate:dd.MM.yyyy HH:mm:ss} \r\nPrüfplatz: {SerialNumber.TestingStation} \r\nProjekt: {Project} \r\n Software Version: {SoftwareVersion.Letter}{SoftwareVersion.Major}.{SoftwareVersion.Minor}b{SoftwareVersion.Build}\r\n Datum: {SoftwareVersion.BuildDate:dd.MM.yy}\r\n";
        }
    }


    public class ModuleVersionForHidModule : IModuleVersion
    {
        public ModuleVersionForHidModule(byte[] bytes)
        {
            Id = 10; // Idendification for HidModule (Module with ID 10 does not exist)

            var length = bytes[1];
            // Here the length byte counts the payload directly, with no offset subtracted.
            var data = Utilities.Utilities.SliceBytes(bytes, 2, length);

            SerialNumber = new SerialNumber(Utilities.Utilities.SliceBytes(data, 0, 5));

            SoftwareVersion = new SoftwareVersionForHidModule(Utilities.Utilities.SliceBytes(data, 5, 6));

            // Both numbers are printed with two digits, so type 3 and subtype 1 give "03/01".
            Project = $"{SerialNumber.Type:00}/{SerialNumber.SubType:00}";
        }

        /// <summary>
        ///     ID of Modul with serial number
        /// </summary>
        public int Id { get; }

        public ISerialNumber SerialNumber { get; }

        public ISoftwareVersion SoftwareVersion { get; }

        public string Project { get; }

        public override string ToString()
        {
            return
                $"Modul ID: {Id} \r\nSeriennummer: {SerialNumber.SerialNumberString} \r\nTyp: {SerialNumber.Type} \r\nSubtyp: {SerialNumber.SubType} \r\nDatum: {SerialNumber.BuildDate:dd.MM.yyyy HH:mm:ss} \r\nPrüfplatz: {SerialNumber.TestingStation} \r\nProjekt: {Project} \r\n Software Version: {SoftwareVersion.Letter}{SoftwareVersion.Major}.{SoftwareVersion.Minor}b{SoftwareVersion.Build}\r\n Datum: {SoftwareVersion.BuildDate:dd.MM.yy}\r\n";
        }
    }
}
