/*
 * Read-only data returned by IAdapterDevice.GetBootLoaderInfo: flash start address, block size,
 * firmware identity, serial number, module type, timestamp and byte limits.
 */
using System;

namespace SELDELIA.Hardware.Common.Interfaces
{
    public interface IBootLoaderInfo
    {
        long StartMemoryAddress { get; }

        int BytesPerBlock { get; }

        string FirmwareVersion { get; }

        int FirmwareId { get; }

        string SerialNumber { get; }

        SELDELIA.Hardware.Enums.ModuleType Type { get; }

        int SubType { get; }

        DateTime DateTimeStamp { get; }

        int TestStation { get; }

        uint MaxBytes { get; }

        int EePromBytes { get; }
    }
}
