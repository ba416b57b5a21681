/*
 * Describes a firmware image whose Raw bytes, Size, CRC, MaxBytes and EEPromBytes are read-only.
 * Layout values such as Segment, FirstAddress, Factor, M1, M2 and both magic byte arrays remain
 * settable.
 */
namespace SELDELIA.Hardware.Common.Interfaces
{
    public interface IFirmware
    {
        string Project { get; }

        string Version { get; }

        uint MaxBytes { get; }

        byte[] Magic2 { get; set; }

        byte[] Magic1 { get; set; }

        uint M1 { get; set; }

        uint M2 { get; set; }

        uint Segment { get; set; }

        uint FirstAddress { get; set; }

        uint Factor { get; set; }

        uint Size { get; }

        byte[] Raw { get; }

        int CRC { get; }

        int EEPromBytes { get; }

        byte[] MemoryAllocationBits { get; }
    }
}
