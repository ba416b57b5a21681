/*
 * Sends a fixed four-byte report holding a chosen mode byte to the device, either once or every
 * 1.5 seconds until stopped. The _continueWrite flag, exposed as IsRunning, controls the loop, and
 * Stop or a cancelled token ends it. Device errors raise DeviceNotReachable synchronously on the
 * writing path.
 */
using Device.Net;
using Hid.Net;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace SELDELIA.Hardware.Communication.HID.Handlers
{
    internal class ConfigurationModeHandler : IDisposable
    {
        public event DeviceNotReachableEvent DeviceNotReachable;
        private bool _continueWrite;
        private readonly IHidDevice _device;

        public ConfigurationModeHandler(IHidDevice device)
        {
            _device = device;
        }

        public bool IsRunning => _continueWrite;

        public async void WriteContinuously(byte mode, CancellationToken ct)
        {
            _continueWrite = true;
            while (_continueWrite && !ct.IsCancellationRequested)
            {
                try
                {
                    await _device.WriteAsync(new byte[4] { 0x0A, 0x02, mode, 0x00 });
                    // Cancelling during the delay throws, so the catch runs and DeviceNotReachable
                    // is raised before the loop ends.
                    await Task.Delay(1500, ct);
                }
                catch
                {
                    DeviceNotReachable?.Invoke(this, EventArgs.Empty);
                    _continueWrite = false;
                }
            }
        }

        /// <summary>
        /// No loop state is touched, so this can be called while WriteContinuously is running.
        /// </summary>
        public async void WriteOnce(byte mode)
        {
            try
            {
                await _device.WriteAsync(new byte[4] { 0x0A, 0x02, mode, 0x00 });
            }
            catch
            {
                DeviceNotReachable?.Invoke(this, EventArgs.Empty);
            }
        }

        public void Stop()
        {
            _continueWrite = false;
        }

        public void Dispose()
        {
            GC.SuppressFinalize(this);
        }
    }
}
