using Hid.Net;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace SELDELIA.Hardware.Communication.HID.Handlers
{
    /// <summary>
    /// Handles keeping devices awake
    /// </summary>
    public class AwakeHandler : IDisposable
    {
        /// <summary>
        /// Raised if the device cannot be reached
        /// </summary>
        public event DeviceNotReachableEvent DeviceNotReachable;
        /// <summary>
        /// The instance responsible for the connection to the device
        /// </summary>
        private readonly IHidDevice _device;
        /// <summary>
        /// Whether to keep awake or not
        /// </summary>
        private bool _keepAwake;
        /// <summary>
        /// Counter of keep-awake cycles, wrapping at 15
        /// </summary>
        private int _alive;
        /// <summary>
        /// Returns if it was activated
        /// </summary>
        public bool IsActive => _keepAwake;

        public AwakeHandler(IHidDevice device)
        {
            _device = device;
        }

        /// <summary>
        /// Will continually send requests to the device to keep it awake
        /// </summary>
        /// <param name="ct">Token that stops the keep awake process</param>
        public async void KeepAwake(CancellationToken ct)
        {
            _keepAwake = true;
            // The flag and token are only checked before each write, so Stop or cancellation takes
            // effect after the current write and delay finish, up to about 500 ms later.
            while (_keepAwake && !ct.IsCancellationRequested)
            {
                // Cycles through 0 to 14, so after 15 cycles it returns to 0.
                _alive = (_alive + 1) % 15;
                try
                {
                    await _device.WriteAsync(new byte[] { 11, 1, 2 });
                    // Cancelling the token here ends the delay with TaskCanceledException, which
                    // stops the loop without raising DeviceNotReachable.
                    await Task.Delay(500, ct);
                }
                catch (TaskCanceledException)
                {
                    _keepAwake = false;
                }
                catch
                {
                    // Any other failure, including one from the write, raises the event once and
                    // ends the loop; a later call to KeepAwake is needed to restart it.
                    DeviceNotReachable?.Invoke(this, EventArgs.Empty);
                    _keepAwake = false;
                }
            }
        }

        /// <summary>
        /// Safely stops the awake process
        /// </summary>
        public void Stop()
        {
            _keepAwake = false;
        }

        /// <summary>
        /// Safely stops the keep awake process
        /// </summary>
        public void Dispose()
        {
            Stop();
            GC.SuppressFinalize(this);
        }
    }
}
