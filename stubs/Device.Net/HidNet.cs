// Stand-in for Hid.Net (the package is not served here): the HID device interface that
// SELDELIA.Hardware.Communication.HID reads and writes reports through.
using System.Threading.Tasks;
using Device.Net;

namespace Hid.Net
{
    public interface IHidDevice : IDevice
    {
        /// <summary>
        /// Waits for the next input report.
        /// </summary>
        Task<ReadResult> ReadAsync();

        /// <summary>
        /// Sends one output report.
        /// </summary>
        Task WriteAsync(byte[] data);
    }
}
