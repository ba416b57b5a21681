/*
 * Holds one control box parameter as an index and value pair, built directly or from a bus answer.
 */
using SELDELIA.Hardware.Common.Interfaces;

namespace SELDELIA.Hardware.Common.Entities
{
    public class ControlBoxParameter : IControlBoxParameter
    {
        public ControlBoxParameter(int index, int value)
        {
            Index = index;
            Value = value;
        }

        /// <summary>
        ///     Index (bytes 5/4) and value (bytes 7/6), 16-bit little-endian
        /// </summary>
        public ControlBoxParameter(byte[] bytes) : this(bytes[4] | (bytes[5] << 8), bytes[6] | (bytes[7] << 8))
        {
        }

        /// <summary>
        /// Both bytes are unsigned, so values run from 0 to 65535; bytes 6 and 7 of 0x2C and 0x01
        /// give 300.
        /// </summary>
        public int Value { get; }

        public int Index { get; }

        public override string ToString() => $"{Index}: {Value}";
    }
}
