using System;
using System.Linq;
using System.Threading.Tasks;
using SELDELIA.Hardware.Communication.HID;
using SELDELIA.Hardware.Enums;
using SELDELIA.Utilities;
using StandConnectSimulator;
using Xunit;

namespace LiveStand.Tests.Hid
{
    /// <summary>
    /// Tests that plug the simulated STAND.CONNECT CC share Device.Net's one DeviceManager, so they
    /// run one after another in this collection.
    /// </summary>
    [CollectionDefinition("SimulatedStandConnect")]
    public class SimulatedStandConnectCollection
    {
    }

    /// <summary>
    /// The simulated adapter and box, plugged in with fast timings, and the StandConnectCc that
    /// StandConnectHelper.Enumerate wraps it in, connected.
    /// </summary>
    internal sealed class SimulatedDesk : IDisposable
    {
        public SimulatedStandConnectCc Adapter { get; } = new SimulatedStandConnectCc();

        public SimulatedStandControlC1 Box => Adapter.ControlBox;

        public StandConnectCc Device { get; private set; }

        public static async Task<SimulatedDesk> Plug()
        {
            var desk = new SimulatedDesk();
            desk.Box.SpeedTicksPerSecond = 10000;
            desk.Adapter.DisplayWriteMs = 50;
            desk.Adapter.Plug();
            desk.Device = (await StandConnectHelper.Enumerate()).Single();
            desk.Device.Connect();
            return desk;
        }

        /// <summary>
        /// Reads the standard data and waits for its answer; the position read back.
        /// </summary>
        public async Task<int> ReadPosition()
        {
            Assert.True(await Device.Do(CBConfigModeCommand.GetStandardData));
            return Device.Position;
        }

        public static Task Until(Func<bool> condition, int timeout = 5000) => TaskEx.WaitUntil(condition, 20, timeout);

        public void Dispose()
        {
            Device?.Dispose();
            Adapter.Unplug();
        }
    }
}
