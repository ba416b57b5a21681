/*
 * Wraps an HID device and reports reads, writes and failures through events instead of return
 * values. CommunicateContinuesly starts a read loop that waits Delay milliseconds between reads.
 * The loop runs until Stop clears the shared _continue flag or a read throws. ReadOnceAsync and
 * WriteBytes each do a single operation. Every device exception is swallowed and raised as
 * DeviceNotReachable, and subscribers are called through BeginInvoke, so they run asynchronously.
 */
using Device.Net;
using Device.Net.Exceptions;
using Hid.Net;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace SELDELIA.Hardware.Communication.HID.Handlers
{
    public class CommunicationHandler : IDisposable
    {
        public event StreamWroteEvent StreamWroteEvent;
        public event StreamReadEvent StreamReadEvent;
        public event DeviceNotReachableEvent DeviceNotReachable;

        private readonly IHidDevice _device;
        private bool _continue;
        private Task _readTask;
        public int Delay { get; set; }

        public CommunicationHandler(IHidDevice device)
        {
            _device = device ?? throw new DeviceException("There is no device passed to the write handler");

            // Initialization is started in the background and not awaited, so the constructor can
            // return before the device is ready.
            if (!_device.IsInitialized)
                Task.Run(async () => await _device.InitializeAsync());
        }

        public void CommunicateContinuesly()
        {
            _continue = true;
            // StartNew on an async void method completes once the loop reaches its first await, so
            // _readTask does not track how long the loop runs.
            _readTask = Task.Factory.StartNew(ReadContinuesly);
        }

        /// <summary>
        /// Reads continuesly from the buttons HID
        /// with the delay set in <see cref="Delay"/>
        /// </summary>
        public async void ReadContinuesly()
        {
            while (_continue)
            {
                try
                {
                    var buffer = await _device.ReadAsync();
                    StreamReadEvent?.BeginInvoke(this, new StreamReadEventArgs { Buffer = buffer.Data }, null, null);
                }
                catch
                {
                    // A failed read ends the loop, and CommunicateContinuesly must be called again
                    // to resume reading.
                    _continue = false;
                    DeviceNotReachable?.BeginInvoke(this, EventArgs.Empty, null, null);
                }

                // A Delay of 0 gives back-to-back reads; the pause also runs once after a failed
                // read, before the loop exits.
                await Task.Delay(Delay);
            }
        }

        public async void ReadOnceAsync(CancellationToken ct)
        {
            try
            {
                var buffer = await _device.ReadAsync();
                // The token is only checked after the read finishes: it suppresses the event but
                // never cancels the read.
                if (!ct.IsCancellationRequested)
                    StreamReadEvent?.BeginInvoke(this, new StreamReadEventArgs { Buffer = buffer.Data }, null, null);
            }
            catch
            {
                DeviceNotReachable?.BeginInvoke(this, EventArgs.Empty, null, null);
            }
        }

        /// <summary>
        /// Sends This bytes to the HID
        /// </summary>
        /// <param name="bytes"></param>
        public async void WriteBytes(byte[] bytes)
        {
            try
            {
                await _device.WriteAsync(bytes);
                StreamWroteEvent?.BeginInvoke(this, null, null, null);
            }
            catch
            {
                DeviceNotReachable?.BeginInvoke(this, EventArgs.Empty, null, null);
            }
        }

        /// <summary>
        /// Stops the continues algorithm
        /// </summary>
        public void Stop()
        {
            _continue = false;
        }

        public void Dispose()
        {
            Stop();
            _readTask?.Dispose();
            GC.SuppressFinalize(this);
        }
    }
}
