/*
 * Decodes six version bytes into a letter, major and minor numbers, a build number and a build
 * date. The two classes differ only in where the build number and the date sit. The high nibble of
 * byte 1 is the major number and the low nibble the minor, so 0x23 reads as 2.3.
 */
using System;
using SELDELIA.Hardware.Common.Interfaces;
using SELDELIA.Hardware.Common.Utilities;

namespace SELDELIA.Hardware.Common.Entities
{
    public class SoftwareVersion : ISoftwareVersion
    {
        public SoftwareVersion(byte[] bytes)
        {
            this.Letter = (char)bytes[0];
            this.Major = bytes[1] / 16;
            this.Minor = bytes[1] % 16;
            // The three date bytes must form a valid calendar date, or the DateTime constructor
            // throws.
            this.Build = bytes[2];
            // Bytes[5] to Year, Bytes[4] to Month and Bytes[3] to Day
            this.BuildDate = new DateTime(2000 + bytes[5], bytes[4], bytes[3]);
        }

        public char Letter { get; }

        public int Major { get; }

        public int Minor { get; }

        public int Build { get; }

        public DateTime BuildDate { get; }
    }

    public class SoftwareVersionForHidModule : ISoftwareVersion
    {
        public SoftwareVersionForHidModule(byte[] bytes)
        {
            this.Letter = (char)bytes[0];
            this.Major = bytes[1] / 16;
            this.Minor = bytes[1] % 16;
            // Build comes from byte 5 here, because bytes 2 to 4 hold the date as year, month and
            // day.
            this.Build = bytes[5];
            // Bytes[2] to Year, Bytes[3] to Month and Bytes[4] to Day
            this.BuildDate = new DateTime(2000 + bytes[2], bytes[3], bytes[4]);
        }

        public char Letter { get; }

        public int Major { get; }

        public int Minor { get; }

        public int Build { get; }

        public DateTime BuildDate { get; }
    }
}
