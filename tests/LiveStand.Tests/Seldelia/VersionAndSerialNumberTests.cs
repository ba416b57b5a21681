/*
 * Builds version answers byte by byte and checks what ModuleVersion and ModuleVersionForHidModule
 * decode from them: id, project, the serial number fields and the software version with its build
 * date. The last test packs a tick count by hand and reads it back through SliceBuildDate.
 */
using System;
using System.Linq;
using System.Text;
using SELDELIA.Hardware.Common.Entities;
using SELDELIA.Utilities;
using Xunit;

namespace LiveStand.Tests.Seldelia
{
    public class VersionAndSerialNumberTests
    {
        /// <summary>
        /// Its 37 seconds come back as 35, since build dates count in five-second ticks.
        /// </summary>
        private static readonly DateTime Built = new DateTime(2024, 5, 17, 10, 20, 37);

        [Fact]
        public void ModuleVersionDecodesSerialNumberSoftwareVersionAndProject()
        {
            byte[] serial = General.GenerateSerialNumber(type: 1, subtype: 2, maschineId: 3, date: Built);
            // Letter, then major and minor as the nibbles of 0x23, build 7, and day 17, month 5
            // and year 24 for 2024-05-17.
            byte[] software = { (byte)'B', 0x23, 7, 17, 5, 24 };
            // The project text follows a zero byte and is closed by two more.
            byte[] payload = serial.Concat(software).Concat(new byte[] { 0 }).Concat(Encoding.ASCII.GetBytes("STAND")).Concat(new byte[] { 0, 0 }).ToArray();
            byte[] answer = new byte[] { 0x55, 0, (byte)(payload.Length + 3), 4 }.Concat(payload).ToArray();

            var version = new ModuleVersion(answer);

            Assert.Equal(4, version.Id);
            Assert.Equal("STAND", version.Project);
            Assert.Equal(1, version.SerialNumber.Type);
            Assert.Equal(2, version.SerialNumber.SubType);
            Assert.Equal(3, version.SerialNumber.TestingStation);
            Assert.Equal(new DateTime(2024, 5, 17, 10, 20, 35), version.SerialNumber.BuildDate);
            // SerialNumberString is the raw serial bytes as lowercase hex without separators.
            Assert.Equal(BitConverter.ToString(serial).Replace("-", "").ToLower(), version.SerialNumber.SerialNumberString);
            Assert.Equal('B', version.SoftwareVersion.Letter);
            Assert.Equal(2, version.SoftwareVersion.Major);
            Assert.Equal(3, version.SoftwareVersion.Minor);
            Assert.Equal(7, version.SoftwareVersion.Build);
            Assert.Equal(new DateTime(2024, 5, 17), version.SoftwareVersion.BuildDate);
        }

        [Fact]
        public void HidModuleVersionHasItsOwnLayout()
        {
            byte[] serial = General.GenerateSerialNumber(type: 6, subtype: 1, date: Built);
            // The HID layout orders these bytes differently: 0x15 gives minor 5, then year 23,
            // month 12 and day 31, and the last byte 9 is the build.
            byte[] software = { (byte)'C', 0x15, 23, 12, 31, 9 };
            byte[] answer = new byte[] { 0x02, 11 }.Concat(serial).Concat(software).ToArray();

            var version = new ModuleVersionForHidModule(answer);

            Assert.Equal(10, version.Id);
            // The HID project is type and subtype as two-digit numbers joined by a slash.
            Assert.Equal("06/01", version.Project);
            Assert.Equal(5, version.SoftwareVersion.Minor);
            Assert.Equal(9, version.SoftwareVersion.Build);
            Assert.Equal(new DateTime(2023, 12, 31), version.SoftwareVersion.BuildDate);
        }

        [Fact]
        public void BuildDateCountsFiveSecondTicksInThirtyOneDayMonths()
        {
            // 1 year, 1 month, 1 day, 1 hour, 1 minute and 1 tick after 2016-01-01.
            int ticks = 6428160 + 535680 + 17280 + 720 + 12 + 1;
            // In five-second ticks a minute is 12, an hour 720, a day 17280, a 31-day month 535680
            // and a twelve-month year 6428160. The count goes big-endian into bytes 1 to 4, its
            // low nibble in the top half of the last byte.
            byte[] bytes = { 0, (byte)(ticks >> 20), (byte)(ticks >> 12), (byte)(ticks >> 4), (byte)((ticks & 0x0F) << 4) };

            // 2016-01-01 plus one year, month, day, hour, minute and tick gives 2017-02-02
            // 01:01:05.
            Assert.Equal(new DateTime(2017, 2, 2, 1, 1, 5), SELDELIA.Hardware.Common.Utilities.Utilities.SliceBuildDate(bytes));
        }
    }
}
