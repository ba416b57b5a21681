/*
 * Same loader setup as the 256K variant, but with a 65474-byte image starting at 10240; the
 * markers and header layout are identical.
 */
using System.IO;
using Serilog;

namespace SELDELIA.Hardware.Common.Entities
{
    public class FirmwarePic3264K : AFirmware
    {
        public FirmwarePic3264K(Stream fileStream, ILogger logger = null)
        {
            Magic1 = new byte[] {0x3C, 0x3C, 0x3C, 0x3A};
            Magic2 = new byte[] {0x3A, 0x3E, 0x3E, 0x3E};

            Segment = 0x1D00;
            FirstAddress = 10240;

            Size = 65474;
            Factor = 1;

            Raw = new byte[Size];

            Logger = logger;

            InitializeFirmware(fileStream);
        }

        public override void AllocateMemory()
        {
            // The limit and EEPROM count are read little-endian from the six bytes that end four
            // before the marker, since M1 has already advanced past it.
            MaxBytes = (uint) (Raw[M1 - 13] | (Raw[M1 - 12] << 8) | (Raw[M1 - 11] << 16) | (Raw[M1 - 10] << 24));

            EEPromBytes = Raw[M1 - 9] | (Raw[M1 - 8] << 8);

            MemoryAllocationBits = new byte[]
            {
                Raw[M1 - 13], Raw[M1 - 12], Raw[M1 - 11], Raw[M1 - 10], Raw[M1 - 9], Raw[M1 - 8]
            };
        }
    }
}
