/*
 * Checks that AdapterDeviceFactory maps each cable type to its adapter class and converts display
 * values to inch. It also checks that AdapterDeviceManager raises its initialized and disconnected
 * events as the simulated adapter is plugged in and out.
 */
using System.Threading;
using System.Threading.Tasks;
using Live.Stand.Core;
using Live.Stand.Hardware.Devices;
using Live.Stand.Hardware.Devices.GarroVik;
using Live.Stand.Hardware.Devices.Seldelia;
using StandConnectSimulator;
using Xunit;

namespace LiveStand.Tests.Devices
{
    [Collection("SimulatedStandConnect")]
    public class AdapterDeviceTests
    {
        [Fact]
        public void Factory_CreatesEachCable_AndConvertsDisplayUnitsToInch()
        {
            Assert.IsType<SeldeliaAdapterCable>(AdapterDeviceFactory.CreateAdapterDevice(AdapterDeviceFactory.AdapterDeviceType.BlackCable));
            Assert.IsType<GarroVikAdapterCable>(AdapterDeviceFactory.CreateAdapterDevice(AdapterDeviceFactory.AdapterDeviceType.BlueCable));
            // Auto is resolved by the caller.
            Assert.Null(AdapterDeviceFactory.CreateAdapterDevice(AdapterDeviceFactory.AdapterDeviceType.Auto));

            // Both cases round to one decimal in inch: 80 cm / 2.54 = 31.496 gives 31.5, and 31.46
            // in also gives 31.5.
            Assert.Equal(31.5, AdapterDeviceFactory.ConvertDisplayUnitToInch(80, true));
            Assert.Equal(31.5, AdapterDeviceFactory.ConvertDisplayUnitToInch(31.46, false));
        }

        [Fact]
        public async Task Manager_ReportsTheAdapterPluggedInAndOut()
        {
            // Each semaphore counts the raises of one event. WaitAsync returns false after 10 s if
            // the event never came.
            var adapter = new SimulatedStandConnectCc();
            using (var manager = new AdapterDeviceManager())
            using (var initialized = new SemaphoreSlim(0))
            using (var disconnected = new SemaphoreSlim(0))
            {
                manager.AdapterDeviceInitialized += (sender, args) => initialized.Release();
                manager.AdapterDeviceDisconnected += (sender, args) => disconnected.Release();
                // Listening starts before the plug, so the arrival of the device is seen.
                manager.StartListeningForDevices();
                try
                {
                    adapter.Plug();
                    Assert.True(await initialized.WaitAsync(10000));
                    adapter.Unplug();
                    Assert.True(await disconnected.WaitAsync(10000));
                }
                finally
                {
                    // Stops listening and unplugs again even after a failed assert, so the shared
                    // simulator is left unplugged for the other tests.
                    manager.StopListeningForDevices();
                    adapter.Unplug();
                }
            }
        }
    }
}
