/*
 * Event argument types that carry a mode byte or a read buffer to event subscribers.
 */
using System;

namespace SELDELIA.Hardware.Communication.HID.Handlers
{
    public class ConfigModeEventArgs : EventArgs
    {
        public byte Mode { get; set; }
    }

    public class StreamReadEventArgs : EventArgs
    {
        public byte[] Buffer { get; set; }
    }
}
