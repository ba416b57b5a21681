using System;
using System.IO;
using System.Linq;
using SELDELIA.Hardware.Common.Interfaces;
using Serilog;

namespace SELDELIA.Hardware.Common.Entities
{
    public abstract class AFirmware : IFirmware
    {
        protected ILogger Logger;


        /// <summary>
        ///     Rectify the number of bytes written corresponds to number of bytes reserved
        /// </summary>
        public abstract void AllocateMemory();

        public byte[] Magic2 { get; set; }

        public byte[] Magic1 { get; set; }

        public uint M1 { get; set; } = 0;

        public uint M2 { get; set; } = 0;

        public uint Segment { get; set; }

        public uint FirstAddress { get; set; }

        public uint Factor { get; set; }

        /// <summary>
        ///     Get the Project from the firmware
        /// </summary>
        public string Project { get; set; }

        /// <summary>
        ///     Get the version from the firmware
        /// </summary>
        public string Version { get; set; }

        public uint MaxBytes { get; set; }

        public uint Size { get; set; }

        public byte[] Raw { get; set; }

        public int CRC { get; set; } = 0;

        /// <summary>
        ///     Get the number of EEPROM bytes
        /// </summary>
        public int EEPromBytes { get; set; }

        public byte[] MemoryAllocationBits { get; set; }

        public void InitializeFirmware(Stream fileStream)
        {
            if (fileStream == null) throw new ArgumentException("fileStream");

            using (var sr = new StreamReader(fileStream))
            {
                for (var i = 0; i < Size;) Raw[i++] = 0xFF; // default to non-programmed
                M1 = M2 = 0; // a second load searches and sums anew
                CRC = 0;

                uint ela = 0; // start with 0 extended linear address

                while (!sr.EndOfStream)
                {
                    var line = sr.ReadLine();

                    if (string.IsNullOrEmpty(line) || line.Substring(0, 1) != ":") // See wikipedia to understand this stuff better
                        continue; // there are blank lines in the file, so skip them

                    var mab = new byte[5 * 8];

                    if (line != null)
                    {
                        var rem = StringToByteArray(line.Substring(1, line.Length - 1)); // convert into byte array

                        if (rem.Length < 5 || rem[0] > mab.Length || rem.Length < 5 + rem[0]) // record too short for its length field
                        {
                            Logger?.Error($"# {GetType()}: Invalid record length.");
                            throw new InvalidDataException("Invalid record length.");
                        }

                        uint length = rem[0]; // length is first byte

                        uint cs = rem[0]; // also do the checksum (add all data bytes)

                        Logger?.Debug($"# {GetType()}: Length = " + length);

                        uint address = (uint) (rem[1] << 8 | rem[2]); // next two are the address

                        cs += rem[1]; // also do the checksum
                        cs += rem[2]; // rest of checksum

                        Logger?.Debug($"# {GetType()}: Address = " + address);

                        uint type = rem[3]; // next is the type

                        cs += rem[3]; // more checksum

                        Logger?.Debug($"# {GetType()}: Type = " + type);

                        var j = 0;

                        for (; j < length; ++j)
                        {
                            cs += rem[4 + j];
                            mab[j] = rem[4 + j]; // 4 offset to get passed the other stuff
                        }

                        var checksum = rem[4 + j]; // the last bit is the checksum

                        Logger?.Debug($"# {GetType()}: Checksum = " + checksum + "; Data checksum = " + cs);

                        if (((cs + checksum) & 0xff) != 0) // if the lower byte is not zero, the record is corrupt
                        {
                            Logger?.Error($"# {GetType()}: Error in check value.");
                            throw new InvalidDataException("Error in check value.");
                        }

                        if (type == 4) // extended linear address
                        {
                            ela = (uint) (mab[0] << 8 | mab[1]);
                            continue; // an address, not data of the image
                        }
                        else if (type == 0 && ela == 1)
                        {
                            if (address == 0)
                                Logger?.Information($"# {GetType()}: User ID data found. Ignored.");
                            else if (address == 14)
                                Logger?.Information($"# {GetType()}: Configuration bits found. Ignored.");
                            continue; // the upper segment is not part of the image
                        }

                        if ((ulong) address + length > (ulong) Raw.Length) // record does not fit into the memory image
                        {
                            Logger?.Error($"# {GetType()}: Record address out of range.");
                            throw new InvalidDataException("Record address out of range.");
                        }

                        for (var i = 0; i < length; ++i)
                        {
                            Raw[address++] = mab[i];
                        }

                        if (length == 0 && type == 1 && address == 0) //End Of File
                        {
                            Logger?.Information($"# {GetType()}: File loaded.");

                            for (var i = FirstAddress; i + 4 * Factor <= Size; i++)
                                if (Raw[i] == Magic1[0] && Convert.ToBoolean(M1) == false)
                                {
                                    M1 = i;
                                    for (var l = 0; l < 4 * Factor; l++)
                                        if (Raw[i + l] != Magic1[l])
                                            M1 = 0;
                                }

                            for (var i = FirstAddress; i + 4 * Factor <= Size; i++)
                                if (Raw[i] == Magic2[0] && Convert.ToBoolean(M2) == false)
                                {
                                    M2 = i;
                                    for (var l = 0; l < 4 * Factor; l++)
                                        if (Raw[i + l] != Magic2[l])
                                            M2 = 0;
                                }

                            if (M1 == 0 || M2 == 0) // No Version found!
                            {
                                Logger?.Error($"# {GetType()}: Version information not found.");
                                throw new InvalidDataException("Version information not found.");
                            }

                            M1 += 4 * Factor; //for next line

                            Project = "";
                            for (var i = M1; i < M2; i += Factor)
                                Project = Project + (char)Raw[i];

                            Version = "";
                            Version = Version + (char)Raw[M1 - 7 * Factor];
                            Version = Version + " ";
                            Version = Version + (char)(0x30 + ((Raw[M1 - 6 * Factor] >> 4) & 15));
                            Version = Version + ".";
                            Version = Version + (char)(0x30 + (Raw[M1 - 6 * Factor] & 15));

                            AllocateMemory();

                            for (var i = FirstAddress + MaxBytes; i < Size; i++) // Tests, ob nach dem softwarebereich noch daten programmiert sind
                                if (Raw[i] != 0xff)
                                {
                                    Logger?.Error($"# {GetType()}: Data above the flash limit.");
                                    throw new InvalidDataException("Data above the flash limit.");
                                }

                            for (var i = FirstAddress; i < FirstAddress + MaxBytes; i++) // checksum calculation for the software
                                CRC = CRC + Raw[i];

                            Raw[FirstAddress + MaxBytes + 1] = (byte)((CRC >> 8) & 0xff); // and written into the last 2 bytes after the software
                            Raw[FirstAddress + MaxBytes] = (byte)(CRC & 0xff);

                            Logger?.Information($"# {GetType()}: Data analysis completed.");
                        }
                    }
                }
            }
        }

        private static byte[] StringToByteArray(string hex)
        {
            return Enumerable.Range(0, hex.Length)
                .Where(x => x % 2 == 0)
                .Select(x => Convert.ToByte(hex.Substring(x, 2), 16))
                .ToArray();
        }

        public override string ToString()
        {
           return "Max. Bytes: " + MaxBytes + "\r\nBytes EEProm: " + EEPromBytes + "\r\nProject: " + Project + "\r\nVersion: " + Version +
                  "\r\nCRC: " + $"{CRC:X}" + "\r\n";
        }
    }
}
