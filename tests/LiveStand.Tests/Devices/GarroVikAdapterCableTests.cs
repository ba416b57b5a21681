/*
 * Exercises GarroVikAdapterCable against a SimulatedControlBox on a port name of its own. The
 * constructor sets the process-wide port variable before the box opens that port, and it records
 * every PropertyChanged name so facts can check notifications. Each fact connects first, which
 * asserts that the port is listed both statically and by the cable, and that the cable reports
 * centimetres. HeightInCm reads the current height by saving spare slot 5, and Dispose disconnects
 * the cable.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Garrovik.Communication;
using Live.Stand.Hardware.Devices.GarroVik;
using Xunit;

namespace LiveStand.Tests.Devices
{
    /// <summary>
    /// The blue cable on a simulated GarroVik box of its own port (group 1: impulses 0 to 6000 shown
    /// as 65.0 to 125.0 cm). The port variable belongs to the process, so these tests run in one
    /// collection with the other device tests.
    /// </summary>
    [Collection("SimulatedStandConnect")]
    public sealed class GarroVikAdapterCableTests : IDisposable
    {
        /// <summary>
        /// An 8-character hex suffix gives every class instance a port name of its own.
        /// </summary>
        private readonly string port = "COM" + Guid.NewGuid().ToString("N").Substring(0, 8);
        private readonly GarroVikAdapterCable cable = new GarroVikAdapterCable();
        private readonly List<string> changes = new List<string>();
        private readonly SimulatedControlBox box;

        public GarroVikAdapterCableTests()
        {
            // Set before OnPort and before any listing of ports, so both see this port.
            Environment.SetEnvironmentVariable(SimulatedControlBox.PORT_VARIABLE, port);
            box = SimulatedControlBox.OnPort(port);
            cable.PropertyChanged += (sender, args) => changes.Add(args.PropertyName);
        }

        private async Task Connect()
        {
            Assert.Contains(port, GarroVikAdapterCable.GetAvailableConnectionOptions());
            Assert.Contains(port, await cable.GetConnectionOptions());
            Assert.True(await cable.Connect(port));
            Assert.Contains("IsConnected", changes);
            Assert.True(cable.IsUnitCm);
        }

        private async Task<float> HeightInCm()
        {
            // Saving to a spare slot gives the current height.
            return cable.ConvertToCentimeter(await cable.SaveMemoryPosition(5));
        }

        [Fact]
        public async Task Connect_Move_MemorySlots_Unit_KeepAwake_Disconnect()
        {
            await Connect();
            var start = await HeightInCm();
            cable.MoveUp();
            Assert.True(cable.IsMoving);
            await Task.Delay(1000);
            cable.EndMove();
            Assert.False(cable.IsMoving);
            await Task.Delay(600);
            // The height follows the handset's display, before anything reads the settings.
            var shown = cable.ToUnit(cable.HeightInInch);
            // One second of upward movement shows more than 5 cm of gain, and saving a slot agrees
            // with it to within 1 cm.
            Assert.True(shown > start + 5);
            Assert.InRange(await HeightInCm() - shown, -1f, 1f);

            // 30 in = 76.2 cm = 1120 impulses, 45 in = 114.3 cm = 4930 impulses.
            Assert.Equal(1120, cable.ConvertToMotorPosition(30f));
            await cable.WriteMemoryPosition(0, 0, cable.ConvertToMotorPosition(30f));
            await cable.WriteMemoryPosition(0, 1, cable.ConvertToMotorPosition(45f));
            Assert.Contains("MemoryPositionsInInch", changes);
            var slots = await cable.ReadMemoryPositionsInInch();
            Assert.Equal(30f, slots[0], 2);
            Assert.Equal(45f, slots[1], 2);

            // Enabled before the memory moves, as in the black cable test.
            cable.IsAutomaticMoving = true;
            foreach (var slot in new[] { 1, 0 })
            {
                cable.MoveToMemoryPosition(slot);
                Assert.True(cable.IsMoving);
                await SeldeliaAdapterCableTests.Until(() => !cable.IsMoving, 15000);
                // Each automatic move ends within 1 cm of its slot, in centimetres.
                Assert.Equal(slots[slot] * 2.54f, await HeightInCm(), 1);
            }

            // The loop ends at slot 0, 30 in or 76.2 cm, so saving slot 2 returns 76.2 and slot 2
            // reads back as 30 in.
            Assert.Equal(76.2f, await cable.SaveMemoryPosition(2), 1);
            Assert.Equal(30f, (await cable.ReadMemoryPositionsInInch())[2], 2);

            // An automatic move stopped on the way stands still short of the slot.
            cable.MoveToMemoryPosition(1);
            await Task.Delay(500);
            cable.EndMove();
            Assert.False(cable.IsMoving);
            await Task.Delay(600);
            var stopped = await HeightInCm();
            // The stop lies more than 5 cm short of slot 1's 114.3 cm, and it stays put 500 ms
            // later. EndMove therefore halted the automatic move.
            Assert.True(stopped < slots[1] * 2.54f - 5);
            await Task.Delay(500);
            Assert.Equal(stopped, await HeightInCm(), 1);

            Assert.Equal(76.2f, cable.ToUnit(30f), 3);
            // In inch, ToUnit returns its input unchanged.
            cable.SetUnitIsCm(false);
            Assert.False(cable.IsUnitCm);
            Assert.Equal(30f, cable.ToUnit(30f));
            Assert.Contains("IsUnitCm", changes);

            cable.ControlBoxKeepAwakeIsEnabled = true;
            Assert.True(cable.ControlBoxKeepAwakeIsEnabled);
            Assert.Contains("ControlBoxKeepAwakeIsEnabled", changes);
            cable.ControlBoxKeepAwakeIsEnabled = false;
            Assert.False(cable.ControlBoxKeepAwakeIsEnabled);

            cable.Disconnect();
            Assert.False(cable.IsConnected);
            // Once disconnected, move commands throw InvalidOperationException.
            Assert.Throws<InvalidOperationException>(() => cable.MoveUp());
        }

        [Fact]
        public async Task BoxFault_EndsTheAutomaticMoveAndShowsAsErrorCode()
        {
            await Connect();
            // 6000 impulses is the top of the range (125.0 cm), so the move is still under way
            // when the fault is raised.
            await cable.WriteMemoryPosition(0, 1, 6000);
            cable.IsAutomaticMoving = true;
            cable.MoveToMemoryPosition(1);
            await Task.Delay(300);
            // FLT_OVERCURRENT_M1 = 6144 = &H1800: the handset shows E24.
            box.RaiseFault(6144);
            // The fault ends the move, and the handset code shows up in ErrorCode.
            await SeldeliaAdapterCableTests.Until(() => !cable.IsMoving, 15000);
            Assert.Equal("E24", cable.ErrorCode);
            // Clears the fault on the box after the check.
            box.ClearFault();
        }

        [Fact]
        public async Task Connect_ToAPortWithoutBox_Fails()
        {
            // A port without a box makes Connect return false rather than throw, and commands
            // still throw.
            Assert.False(await cable.Connect("COM_NO_BOX"));
            Assert.False(cable.IsConnected);
            Assert.Throws<InvalidOperationException>(() => cable.MoveToMemoryPosition(0));
        }

        public void Dispose()
        {
            // Runs after every fact, including the one that never connected.
            cable.Disconnect();
        }
    }
}
