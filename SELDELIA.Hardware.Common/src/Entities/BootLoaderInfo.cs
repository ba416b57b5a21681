using System;
using SELDELIA.Hardware.Common.Interfaces;
using SELDELIA.Hardware.Enums;

namespace SELDELIA.Hardware.Common.Entities
{
    public class BootLoaderInfo : IBootLoaderInfo
    {
        /// <summary>
        ///     From byte 4 on: start address (4 bytes), bytes per block (2), flash bytes (4), EEPROM
        ///     bytes (2), firmware id (2), write mode (1), serial number (5), firmware letter and
        ///     version nibbles (2); all little-endian
        /// </summary>
        public BootLoaderInfo(byte[] bytes)
        {
            StartMemoryAddress = (uint)(bytes[4] | (bytes[5] << 8) | (bytes[6] << 16) | (bytes[7] << 24));
            BytesPerBlock = bytes[8] | (bytes[9] << 8);
            MaxBytes = (uint)(bytes[10] | (bytes[11] << 8) | (bytes[12] << 16) | (bytes[13] << 24));
            EePromBytes = bytes[14] | (bytes[15] << 8);
            FirmwareId = bytes[16] | (bytes[17] << 8);
            WriteMode = bytes[18];

            var serialNumber = new SerialNumber(Utilities.Utilities.SliceBytes(bytes, 19, 5));
            SerialNumber = serialNumber.SerialNumberString;
            Type = (ModuleType)serialNumber.Type;
            SubType = serialNumber.SubType;
            DateTimeStamp = serialNumber.BuildDate;
            TestStation = serialNumber.TestingStation;

            FirmwareVersion = $"{(char)bytes[24]} {bytes[25] >> 4}.{bytes[25] & 15}";
        }

        public long StartMemoryAddress { get; }

        public int BytesPerBlock { get; }

        public string FirmwareVersion { get; }

        public int FirmwareId { get; }

        public string SerialNumber { get; }

        public ModuleType Type { get; }

        public int SubType { get; }

        public DateTime DateTimeStamp { get; }

        public int TestStation { get; }

        public uint MaxBytes { get; }

        public int EePromBytes { get; }

        /// <summary>
        ///     How the boot loader takes the flash data: 1 byte-wise
        /// </summary>
        public byte WriteMode { get; }
    }
}
