// Stand-in for Device.Net (the package is not served here): the members that
// Live.Stand.Hardware.Devices and SELDELIA.Hardware.Communication.HID call. Devices are
// "attached" by a device stand-in (for example the simulated STAND.CONNECT CC) through
// DeviceManager.Current.Attach/Detach, which play the part of plugging a cable in and out.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Device.Net
{
    public enum DeviceType
    {
        Usb,
        Hid
    }

    /// <summary>
    /// What a caller looks for; a null field matches anything. A HID device is a USB device too,
    /// so a Usb filter matches both kinds, a Hid filter only HID devices.
    /// </summary>
    public class FilterDeviceDefinition
    {
        public DeviceType? DeviceType { get; set; }

        public uint? VendorId { get; set; }

        public uint? ProductId { get; set; }

        internal bool Matches(DeviceType deviceType, uint vendorId, uint productId)
        {
            return (VendorId == null || VendorId == vendorId)
                && (ProductId == null || ProductId == productId)
                && (DeviceType == null || DeviceType == global::Device.Net.DeviceType.Usb || DeviceType == deviceType);
        }
    }

    /// <summary>
    /// One report read from a device.
    /// </summary>
    public class ReadResult
    {
        public ReadResult(byte[] data)
        {
            Data = data;
        }

        public byte[] Data { get; }
    }

    public interface IDevice : IDisposable
    {
        bool IsInitialized { get; }

        Task InitializeAsync();
    }

    public class DeviceEventArgs : EventArgs
    {
        public DeviceEventArgs(IDevice device)
        {
            Device = device;
        }

        public IDevice Device { get; }
    }

    /// <summary>
    /// The devices attached to this machine.
    /// </summary>
    public class DeviceManager
    {
        private class Attached
        {
            public IDevice Device;
            public DeviceType DeviceType;
            public uint VendorId;
            public uint ProductId;
        }

        private readonly List<Attached> _attached = new List<Attached>();

        public static DeviceManager Current { get; } = new DeviceManager();

        public void Attach(IDevice device, DeviceType deviceType, uint vendorId, uint productId)
        {
            lock (_attached)
            {
                if (_attached.Any(a => a.Device == device)) return;
                _attached.Add(new Attached { Device = device, DeviceType = deviceType, VendorId = vendorId, ProductId = productId });
            }
        }

        public void Detach(IDevice device)
        {
            lock (_attached)
            {
                _attached.RemoveAll(a => a.Device == device);
            }
        }

        public Task<IEnumerable<IDevice>> GetDevicesAsync(IEnumerable<FilterDeviceDefinition> filters)
        {
            lock (_attached)
            {
                IEnumerable<IDevice> devices = _attached
                    .Where(a => filters.Any(f => f.Matches(a.DeviceType, a.VendorId, a.ProductId)))
                    .Select(a => a.Device)
                    .ToList();
                return Task.FromResult(devices);
            }
        }
    }

    /// <summary>
    /// Polls DeviceManager.Current every pollMilliseconds: a newly found device is initialised and
    /// reported with DeviceInitialized, a vanished one with DeviceDisconnected.
    /// </summary>
    public class DeviceListener : IDisposable
    {
        private readonly List<FilterDeviceDefinition> _filters;
        private readonly int _pollMilliseconds;
        private readonly List<IDevice> _known = new List<IDevice>();
        private Timer _timer;
        private int _polling;

        public DeviceListener(IEnumerable<FilterDeviceDefinition> filterDeviceDefinitions, int? pollMilliseconds)
        {
            _filters = filterDeviceDefinitions.ToList();
            _pollMilliseconds = pollMilliseconds ?? 1000;
        }

        public event EventHandler<DeviceEventArgs> DeviceInitialized;

        public event EventHandler<DeviceEventArgs> DeviceDisconnected;

        public void Start()
        {
            Stop();
            _timer = new Timer(async _ => await Poll(), null, 0, _pollMilliseconds);
        }

        public void Stop()
        {
            _timer?.Dispose();
            _timer = null;
        }

        private async Task Poll()
        {
            // A poll still running when the next tick comes makes that tick skip.
            if (Interlocked.Exchange(ref _polling, 1) == 1) return;
            try
            {
                var devices = (await DeviceManager.Current.GetDevicesAsync(_filters)).ToList();
                foreach (var gone in _known.Where(d => !devices.Contains(d)).ToList())
                {
                    _known.Remove(gone);
                    DeviceDisconnected?.Invoke(this, new DeviceEventArgs(gone));
                }
                foreach (var found in devices.Where(d => !_known.Contains(d)))
                {
                    try
                    {
                        if (!found.IsInitialized) await found.InitializeAsync();
                    }
                    catch (Exceptions.DeviceException)
                    {
                        continue;
                    }
                    _known.Add(found);
                    DeviceInitialized?.Invoke(this, new DeviceEventArgs(found));
                }
            }
            finally
            {
                Interlocked.Exchange(ref _polling, 0);
            }
        }

        public void Dispose()
        {
            Stop();
        }
    }
}

namespace Device.Net.Exceptions
{
    public class DeviceException : Exception
    {
        public DeviceException(string message) : base(message)
        {
        }
    }
}
