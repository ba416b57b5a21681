/*
 * Configures the shared HEX loader for a PIC16 image: two-byte words (Factor 2), a 31746-byte
 * image, data starting at 2548, and eight-byte markers. The constructor sets these values before
 * InitializeFirmware runs, and the loader calls AllocateMemory back once the file is loaded.
 */
using System;
using System.IO;
using Serilog;

namespace SELDELIA.Hardware.Common.Entities
{
    public class FirmwarePic16 : AFirmware
    {
        public FirmwarePic16(Stream fileStream, ILogger logger = null)
        {
            if (fileStream == null) throw new ArgumentException("fileStream");

            Magic1 = new byte[] {0x3C, 0x34, 0x3C, 0x34, 0x3C, 0x34, 0x3A, 0x34};

            Magic2 = new byte[] {0x3A, 0x34, 0x3E, 0x34, 0x3E, 0x34, 0x3E, 0x34};

            Segment = 0x0000;
            FirstAddress = 2548;
            Factor = 2;
            Size = 31746;

            // Raw must exist before loading starts, because the loader fills it with 0xFF and
            // writes the records into it.
            Raw = new byte[Size];

            Logger = logger;

            InitializeFirmware(fileStream);
        }

        public override void AllocateMemory()
        {
            // Header values sit in the even bytes of six consecutive words: a 32-bit byte limit
            // taken from four words, and a 16-bit EEPROM count taken from two.
            MaxBytes = (uint) (Raw[FirstAddress] | (Raw[FirstAddress + 2] << 8) | (Raw[FirstAddress + 4] << 16) |
                               (Raw[FirstAddress + 6] << 24));

            EEPromBytes = Raw[FirstAddress + 8] | (Raw[FirstAddress + 10] << 8);

            MemoryAllocationBits = new byte[]
            {
                Raw[FirstAddress], Raw[FirstAddress + 2], Raw[FirstAddress + 4], Raw[FirstAddress + 6],
                Raw[FirstAddress + 8], Raw[FirstAddress + 10]
            };

            // Moves the start past the twelve header bytes, so the later range check and checksum
            // both begin after the header.
            FirstAddress += 12;

            // Masking each word's high byte to 6 bits keeps 14-bit words.
            for (var i = FirstAddress + 1; i < FirstAddress + 1 + MaxBytes; i += 2) Raw[i] &= 0x3F;
        }
    }
}
