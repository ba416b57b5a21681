/*
 * Reads one bit of a byte and returns its masked value, not 0 or 1: with bit 3 set the result is
 * 8, and callers must test it against zero.
 */
namespace SELDELIA.Hardware.Common.Extensions
{
    public static class ByteExtension
    {
        public static int GetBit(this byte b, int bitNumber)
        {
            return b & (1 << bitNumber);
        }
    }
}
