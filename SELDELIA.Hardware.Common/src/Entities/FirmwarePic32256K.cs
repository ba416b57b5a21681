/*
 * Configures the HEX loader for a 256K PIC32 image with byte-wide markers (Factor 1) and reads the
 * size header stored just before the first marker.
 */
using System.IO;
using Serilog;

namespace SELDELIA.Hardware.Common.Entities
{
    /// <summary>
    ///     Loads a firmware (*.hex) with following defaults.<para />
    ///     Pic32, 256Kbytes.
    /// </summary>
    public class FirmwarePic32256K : AFirmware
    {
        public FirmwarePic32256K(Stream fileStream, ILogger logger = null)
        {
            Magic1 = new byte[] {0x3C, 0x3C, 0x3C, 0x3A};
            Magic2 = new byte[] {0x3A, 0x3E, 0x3E, 0x3E};

            Segment = 0x1D00;
            FirstAddress = 16384; //0x4000

            Factor = 1;

            // Raw covers addresses 0 to 262081; a record beyond that makes the loader throw.
            Size = 262082; // 0x3FFC2

            Raw = new byte[Size];

            Logger = logger;

            InitializeFirmware(fileStream);
        }

        public override void AllocateMemory()
        {
            // M1 already points past the four marker bytes here, so M1 - 13 is nine bytes before
            // the marker. The six header bytes end four bytes before the marker.
            MaxBytes = (uint) (Raw[M1 - 13] | (Raw[M1 - 12] << 8) | (Raw[M1 - 11] << 16) | (Raw[M1 - 10] << 24));

            EEPromBytes = Raw[M1 - 9] | (Raw[M1 - 8] << 8);

            MemoryAllocationBits = new byte[]
            {
                Raw[M1 - 13], Raw[M1 - 12], Raw[M1 - 11], Raw[M1 - 10], Raw[M1 - 9], Raw[M1 - 8]
            };
        }
    }
}
