/*
 * Helpers for byte arrays: one copies a sub-range into a new array, and one decodes a packed build
 * timestamp from bytes 1 to 4 into a DateTime.
 */
using System;

namespace SELDELIA.Hardware.Common.Utilities
{
    public static class Utilities
    {
        public static byte[] SliceBytes(byte[] bytes, int startByteIndex, int length)
        {
            byte[] data = new byte[length];
            Array.Copy(bytes, startByteIndex, data, 0, length);

            return data;
        }

        public static DateTime SliceBuildDate(byte[] bytes)
        {
            // Bytes 1 to 3 and the high nibble of byte 4 form a 28-bit count of 5-second steps
            // since 2016, using 31-day months. A day that falls past the real end of its month
            // makes the DateTime constructor throw.
            int building = (bytes[4] >> 4) + (bytes[3] << 4) + (bytes[2] << 12) + (bytes[1] << 20);
            int year = (building / 6428160) + 2016;
            int rest = building % 6428160;
            int month = (rest / 535680) + 1;
            rest %= 535680;
            int day = (rest / 17280) + 1;
            rest %= 17280;
            int hour = (rest / 720);
            rest %= 720;
            int minute = (rest / 12);
            int second = (rest % 12) * 5;

            return new DateTime(year, month, day, hour, minute, second);
        }
    }
}
