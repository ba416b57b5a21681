/*
 * Exercises SeldeliaAdapterCable on the simulated adapter and control box. The constructor speeds
 * up the box and the adapter's display writes, plugs the adapter and records every PropertyChanged
 * name. Each fact connects through the single connection option first, and Dispose disconnects the
 * cable and unplugs the adapter. Until polls a condition every 20 ms up to a timeout, and the
 * GarroVik tests use it too.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Live.Stand.Hardware.Devices.Seldelia;
using SELDELIA.Utilities;
using StandConnectSimulator;
using Xunit;

namespace LiveStand.Tests.Devices
{
    /// <summary>
    /// The black cable on the simulated STAND.CONNECT CC; it shares Device.Net's DeviceManager with
    /// the HID tests, so it runs in their collection.
    /// </summary>
    [Collection("SimulatedStandConnect")]
    public sealed class SeldeliaAdapterCableTests : IDisposable
    {
        private readonly SimulatedStandConnectCc adapter = new SimulatedStandConnectCc();
        private readonly SeldeliaAdapterCable cable = new SeldeliaAdapterCable();
        private readonly List<string> changes = new List<string>();

        public SeldeliaAdapterCableTests()
        {
            // Fast movement and short display writes keep the polled moves well inside Until's
            // timeout.
            adapter.ControlBox.SpeedTicksPerSecond = 10000;
            adapter.DisplayWriteMs = 50;
            adapter.Plug();
            cable.PropertyChanged += (sender, args) => changes.Add(args.PropertyName);
        }

        private SimulatedStandControlC1 Box => adapter.ControlBox;

        /// <summary>
        /// Internal and static, so the other cable test class can share it.
        /// </summary>
        internal static Task Until(Func<bool> condition, int timeout = 15000) => TaskEx.WaitUntil(condition, 20, timeout);

        private async Task Connect()
        {
            Assert.Equal(new[] { SeldeliaAdapterCable.ConnectionOptionName }, await cable.GetConnectionOptions());
            Assert.True(await cable.Connect(SeldeliaAdapterCable.ConnectionOptionName));
            Assert.Contains("IsConnected", changes);
        }

        [Fact]
        public async Task Connect_MoveUpAndEnd_MoveToMemorySlots_Disconnect()
        {
            await Connect();
            // Slot 0 holds 2000 HALL ticks: 62 cm + 2000 * 100 / 4096 / 10 cm, in inch.
            Assert.Equal((62 + 2000 * 100 / 40960d) / 2.54, cable.MemoryPositionsInInch[0], 3);

            var start = Box.Position;
            cable.MoveUp();
            Assert.True(cable.IsMoving);
            // Manual moves are checked on the box's own tick position, 1000 ticks each way.
            await Until(() => Box.Position > start + 1000);
            cable.EndMove();
            Assert.False(cable.IsMoving);
            // Waits for the box to stop so the stop position is stable before moving down.
            await Until(() => !Box.IsMoving);
            var stopped = Box.Position;
            cable.MoveDown();
            await Until(() => Box.Position < stopped - 1000);
            cable.EndMove();

            cable.IsAutomaticMoving = true;
            foreach (var slot in new[] { 0, 1 })
            {
                cable.MoveToMemoryPosition(slot);
                Assert.True(cable.IsMoving);
                await Until(() => !cable.IsMoving);
                // An automatic move ends exactly on the slot's tick value.
                Assert.Equal(Box.MemoryPositions[slot], Box.Position);
            }

            cable.Disconnect();
            Assert.False(cable.IsConnected);
            Assert.Throws<InvalidOperationException>(() => cable.MoveUp());
        }

        [Fact]
        public async Task SaveAndWriteMemory_Unit_KeepAwake()
        {
            await Connect();
            Box.Position = 12000;
            var saved = await cable.SaveMemoryPosition(2);
            // 12000 × 100 / 40960 = 29.297, so the box reports 91.297 cm, and the box stores the
            // raw 12000 in slot 2.
            Assert.Equal(62 + 12000 * 100 / 40960f, saved, 3);
            Assert.Equal(12000, Box.MemoryPositions[2]);
            // The slot reads back in inch: 91.297 / 2.54 = 35.94.
            Assert.Equal(saved / 2.54f, (await cable.ReadMemoryPositionsInInch())[2], 3);

            await cable.WriteMemoryPosition(0, 3, cable.ConvertToMotorPosition(30f));
            // Checked to one decimal only, since 30 in becomes whole ticks.
            Assert.Equal(30f, (await cable.ReadMemoryPositionsInInch())[3], 1);
            Assert.Contains("MemoryPositionsInInch", changes);

            Assert.True(cable.IsUnitCm);
            Assert.Equal(76.2f, cable.ToUnit(30f), 3);
            cable.SetUnitIsCm(false);
            // The unit change takes effect asynchronously, so it is polled. The box then holds 1
            // as its first display parameter.
            await Until(() => cable.IsUnitCm == false);
            Assert.Equal(1, Box.DisplayParameter1);
            Assert.Equal(30f, cable.ToUnit(30f));
            // ConvertToCentimeter converts from inch whatever the display unit: 30 gives 76.2.
            Assert.Equal(76.2f, cable.ConvertToCentimeter(30f), 3);

            // The box falls asleep 1000 ms after its last command. Keep-awake holds it awake
            // through 2000 ms, and once disabled the box falls asleep again.
            Box.AwakeMs = 1000;
            cable.ControlBoxKeepAwakeIsEnabled = true;
            await Task.Delay(2000);
            Assert.True(Box.IsAwake);
            cable.ControlBoxKeepAwakeIsEnabled = false;
            await Until(() => !Box.IsAwake);
        }

        /// <summary>
        /// The calls and their order as SettingsViewModel.WritePropertiesToControlBox makes them.
        /// </summary>
        [Fact]
        public async Task ConfigModeSequence_OfWritePropertiesToControlBox()
        {
            await Connect();
            await cable.WakeUpControlBox();
            await cable.StartConfigMode();
            // The adapter is in config state 27 after StartConfigMode and back at 0 after
            // StopConfigMode.
            Assert.Equal(27, adapter.ConfigState);
            Assert.Equal("0801234561", await cable.RequestControlBoxSerialNumber());
            // Offset 62 cm and pitch 10 cm match the conversion used above; the inch values divide
            // both by 2.54.
            Assert.Equal(62d, await cable.GetOffsetForCm());
            Assert.Equal(10d, await cable.GetPitchForCm());
            Assert.Equal(62 / 2.54, await cable.GetOffsetForInch(), 6);
            Assert.Equal(10 / 2.54, await cable.GetPitchForInch(), 6);
            await cable.SetKeepControlBoxAwake(true);
            Assert.True(cable.ControlBoxKeepAwakeIsEnabled);
            await cable.EnableAutomaticMovement();
            Assert.True(cable.IsAutomaticMoving);
            // Automatic movement is the box's parameter 2: 1 when enabled and 0 when disabled.
            Assert.Equal(1, Box.Parameters[2]);
            await cable.DisableAutomaticMovement();
            Assert.Equal(0, Box.Parameters[2]);
            await cable.StopConfigMode();
            Assert.Equal(0, adapter.ConfigState);
            await cable.RequestDisplayParameter();
            Assert.True(cable.IsUnitCm);

            // Outside config mode the box refuses changes.
            await Assert.ThrowsAsync<InvalidOperationException>(() => cable.EnableAutomaticMovement());
        }

        [Fact]
        public async Task BoxError_EndsTheMoveAndShowsAsErrorCode()
        {
            await Connect();
            Assert.Null(cable.ErrorCode);
            cable.MoveUp();
            await Until(() => Box.IsMoving);
            // An error byte set during a move ends the move; the same byte shows as C34 in the HID
            // tests.
            Box.Error1 = 0x01;
            await Until(() => !cable.IsMoving);
            Assert.Equal("C34", cable.ErrorCode);
        }

        [Fact]
        public async Task Connect_FailsWithoutAnswerFromTheBox()
        {
            // With the box not answering, Connect returns false.
            Box.Connected = false;
            Assert.False(await cable.Connect(SeldeliaAdapterCable.ConnectionOptionName));
            // A name other than the single connection option also fails.
            Assert.False(await cable.Connect("STAND.CONNECT CC 2"));
            Assert.False(cable.IsConnected);
        }

        public void Dispose()
        {
            cable.Disconnect();
            adapter.Unplug();
        }
    }
}
