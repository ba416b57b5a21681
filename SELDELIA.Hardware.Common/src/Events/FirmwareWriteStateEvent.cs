/*
 * Declares the handler signature that receives a sender and FirmwareWriteStateEventArgs.
 */
namespace SELDELIA.Hardware.Common.Events
{
    public delegate void FirmwareWriteStateEvent(object sender, FirmwareWriteStateEventArgs args);
}
