/*
 * Delegate signatures for the handlers' events: configuration mode, unreachable device, a finished
 * read carrying its buffer, and a finished write.
 */
namespace SELDELIA.Hardware.Communication.HID.Handlers
{
    public delegate void ConfigModeEvent(object sender, ConfigModeEventArgs args);
    public delegate void DeviceNotReachableEvent(object sender, System.EventArgs args);
    public delegate void StreamReadEvent(object sender, StreamReadEventArgs args);
    public delegate void StreamWroteEvent(object sender, System.EventArgs args);
}
