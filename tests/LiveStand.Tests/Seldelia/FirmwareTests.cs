/*
 * Builds small Intel HEX images in memory and checks that the firmware readers take project,
 * version, size fields and CRC from them, that a record with a wrong checksum aborts loading, and
 * that a record prints back as its HEX line. Record encodes one line with its checksum, and Hex
 * joins lines with CRLF and closes them with an end-of-file record. The tests feed the resulting
 * stream to FirmwarePic3264K or FirmwarePic16 and read the parsed fields and the Raw memory image.
 */
using System.IO;
using System.Linq;
using System.Text;
using IntelHexFormatReader.Model;
using SELDELIA.Hardware.Common.Entities;
using SELDELIA.Hardware.Common.Extensions;
using Xunit;

namespace LiveStand.Tests.Seldelia
{
    public class FirmwareTests
    {
        /// <summary>One Intel HEX data line (type 0), end-of-file line (type 1) or extended linear address (type 4).</summary>
        public static string Record(int address, int type, params byte[] data)
        {
            // Byte count, address high byte, address low byte and type come first; only the low 16
            // bits of the address are kept, so 10247 (0x2807) becomes 28 07.
            var bytes = new[] { (byte)data.Length, (byte)(address >> 8), (byte)address, (byte)type }.Concat(data).ToArray();
            // The subtraction binds before the mask, so this is (0x100 - sum) & 0xFF: for 02 12 34
            // 00 AB CD the sum is 0x1C0 and the checksum 0x40, the value checked in the last test
            // of this class.
            byte checksum = (byte)(0x100 - bytes.Sum(b => b) & 0xFF);
            return ":" + string.Concat(bytes.Select(b => b.ToString("X2"))) + checksum.ToString("X2");
        }

        public static Stream Hex(params string[] lines)
        {
            // Every image ends with the type 1 record, so callers pass only data and address
            // records.
            return new MemoryStream(Encoding.ASCII.GetBytes(string.Join("\r\n", lines.Concat(new[] { Record(0, 1) }))));
        }

        /// <summary>
        /// A PIC32 64K image: size fields, version 'A' 1.2, Magic1, project "DESK", Magic2, at the
        /// start of the program area (10240).
        /// </summary>
        public static Stream Pic3264KImage()
        {
            // The first six bytes are the size fields (0x40 gives MaxBytes 64, 0x10 gives
            // EEPromBytes 16), 'A' and 0x12 give version "A 1.2", and the project name sits
            // between the two marker runs.
            return Hex(Record(10247, 0, 0x40, 0, 0, 0, 0x10, 0, (byte)'A', 0x12, 0,
                0x3C, 0x3C, 0x3C, 0x3A, (byte)'D', (byte)'E', (byte)'S', (byte)'K', 0x3A, 0x3E, 0x3E, 0x3E));
        }

        [Fact]
        public void Pic32ImageGivesProjectVersionSizeAndCrc()
        {
            var firmware = new FirmwarePic3264K(Pic3264KImage());

            Assert.Equal("DESK", firmware.Project);
            Assert.Equal("A 1.2", firmware.Version);
            Assert.Equal(64u, firmware.MaxBytes);
            Assert.Equal(16, firmware.EEPromBytes);
            Assert.Equal(new byte[] { 0x40, 0, 0, 0, 0x10, 0 }, firmware.MemoryAllocationBits);
            // Zero bytes add nothing to the sum, so only the non-zero written bytes are listed.
            int written = new[] { 0x40, 0x10, 'A', 0x12, 0x3C, 0x3C, 0x3C, 0x3A, 'D', 'E', 'S', 'K', 0x3A, 0x3E, 0x3E, 0x3E }.Sum();
            // The record writes 21 of the 64 program bytes; the other 43 are counted as erased
            // 0xFF.
            int expected = written + (64 - 21) * 0xFF;
            Assert.Equal(expected, firmware.CRC);
            // The CRC is stored low byte first, right behind the 64-byte program area.
            Assert.Equal((byte)expected, firmware.Raw[10240 + 64]);
            Assert.Equal((byte)(expected >> 8), firmware.Raw[10240 + 65]);
        }

        [Fact]
        public void Pic16ImageMasksHighBytesIntoTheCrc()
        {
            // The first record holds the 12 size bytes from 2548, each paired with a 0x34 high
            // byte; the second starts at 2566 with 'B' and 0x21 for version "B 2.1". The type 4
            // record moves the two records after it to 0x10000 and 0x1000E.
            var stream = Hex(
                Record(2548, 0, 0x40, 0x34, 0, 0x34, 0, 0x34, 0, 0x34, 0x08, 0x34, 0, 0x34),
                Record(2566, 0, (byte)'B', 0x34, 0x21, 0x34, 0, 0, 0x3C, 0x34, 0x3C, 0x34, 0x3C, 0x34, 0x3A, 0x34,
                    (byte)'O', 0x34, (byte)'K', 0x34, 0x3A, 0x34, 0x3E, 0x34, 0x3E, 0x34, 0x3E, 0x34),
                // The upper segment's user ID and configuration bits are not part of the image.
                Record(0, 4, 0, 1), Record(0, 0, 0x12, 0x34), Record(14, 0, 0x84, 0x3F));
            var firmware = new FirmwarePic16(stream);

            Assert.Equal("OK", firmware.Project);
            Assert.Equal("B 2.1", firmware.Version);
            Assert.Equal(64u, firmware.MaxBytes);
            Assert.Equal(8, firmware.EEPromBytes);
            // The program area starts behind the 12 size bytes; odd (high) bytes keep 6 bits.
            int expected = 0;
            // Sums the 64 bytes from 2560, keeping only 6 bits of each odd byte, and checks that
            // the stored odd bytes already fit in 6 bits.
            for (int i = 2560; i < 2560 + 64; i++)
            {
                expected += i % 2 == 1 ? firmware.Raw[i] & 0x3F : firmware.Raw[i];
                Assert.True(i % 2 == 0 || firmware.Raw[i] <= 0x3F);
            }
            Assert.Equal(expected, firmware.CRC);
            Assert.Equal(0x34 & 0x3F, firmware.Raw[2567]);
            // The records above 0x10000 did not wrap into the start of Raw, which stays 0xFF.
            Assert.All(firmware.Raw.Take(16), b => Assert.Equal(0xFF, b));
        }

        [Fact]
        public void RecordWithBadChecksumStopsLoading()
        {
            string good = Record(10247, 0, 0x40, 0, 0, 0);
            // Replaces the final two hex digits, the checksum, with 00.
            string bad = good.Substring(0, good.Length - 2) + "00";

            Assert.Throws<InvalidDataException>(() => new FirmwarePic3264K(Hex(bad)));
        }

        [Fact]
        public void RecordPrintsAsItsIntelHexLine()
        {
            var record = new IntelHexRecord
            {
                ByteCount = 2, Address = 0x1234, RecordType = RecordType.Data, Bytes = new byte[] { 0xAB, 0xCD }, CheckSum = 0x40
            };

            // ToString and ToBytes give the same text, ToBytes as ASCII, and it equals what Record
            // builds for the same address and data.
            Assert.Equal(":02123400ABCD40", IntelHexRecordExtension.ToString(record));
            Assert.Equal(Encoding.ASCII.GetBytes(":02123400ABCD40"), record.ToBytes());
            Assert.Equal(Record(0x1234, 0, 0xAB, 0xCD), IntelHexRecordExtension.ToString(record));
        }
    }
}
