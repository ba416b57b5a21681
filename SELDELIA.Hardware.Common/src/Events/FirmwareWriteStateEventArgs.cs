/*
 * Event data that reports a total byte count and a count of bytes written so far.
 */
using System;

namespace SELDELIA.Hardware.Common.Events
{
    public class FirmwareWriteStateEventArgs : EventArgs
    {
        public uint TotalByteCount { get; set; }

        public long WroteByteCount { get; set; }
    }
}
