/*
 * Finds USB devices matching the fixed vendor and product IDs, initializes any that are not yet
 * initialized, and wraps each one as StandConnectCc. Initialization is awaited one device at a
 * time, so a single failing device throws out of Enumerate and no list is returned.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Device.Net;
using Hid.Net;

namespace SELDELIA.Hardware.Communication.HID
{
    public static class StandConnectHelper
    {
        private const int VendorId = 0x2608; // 9736
        private const int ProductId = 0x0002; // 2

        public static async Task<List<StandConnectCc>> Enumerate()
        {
            var filters = new List<FilterDeviceDefinition>();

            filters.Add(new FilterDeviceDefinition { DeviceType = DeviceType.Usb, VendorId = VendorId, ProductId = ProductId });

            var devices = await DeviceManager.Current.GetDevicesAsync(filters);
            var initializedList = new List<StandConnectCc>();
            foreach (var device in devices)
            {
                if (!device.IsInitialized)
                {
                    await device.InitializeAsync();
                }
                // The cast requires every matched device to implement IHidDevice; any other device
                // type throws InvalidCastException.
                initializedList.Add(new StandConnectCc((IHidDevice)device));
            }
            return initializedList;
        }
    }
}
