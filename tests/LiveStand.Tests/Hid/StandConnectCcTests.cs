/*
 * Exercises a connected stand adapter and its control box end to end against a simulated desk.
 * Each test plugs a fresh desk with `SimulatedDesk.Plug`, drives `desk.Device` directly or through
 * the config-mode and ADC-collecting use cases, and checks the result on both the device and the
 * simulated `Box` and `Adapter`. Many device calls fill their properties later rather than on
 * return, so tests wait with `SimulatedDesk.Until` before asserting. Config mode has to be entered
 * before writes such as memory positions and parameters take effect, and several tests depend on
 * that order.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using SELDELIA.Hardware.Common;
using SELDELIA.Hardware.Common.Entities;
using SELDELIA.Hardware.Communication.HID;
using SELDELIA.Hardware.Enums;
using SELDELIA.Hardware.UseCases.Collecting;
using SELDELIA.Hardware.UseCases.Common;
using SELDELIA.Hardware.UseCases.Entities;
using Xunit;

namespace LiveStand.Tests.Hid
{
    /// <summary>
    /// xUnit runs the tests of one collection one after another, so no two tests here have a
    /// simulated desk plugged at the same time.
    /// </summary>
    [Collection("SimulatedStandConnect")]
    public class StandConnectCcTests
    {
        [Fact]
        public async Task Enumerate_FindsThePluggedAdapterAndNoneUnplugged()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                Assert.True(desk.Device.IsConnected);
                // The serial number is not there as soon as the device connects, so the test waits
                // for it before comparing.
                await SimulatedDesk.Until(() => desk.Device.SerialNumber != null);
                Assert.Equal("3001234562", desk.Device.SerialNumber);

                desk.Adapter.Unplug();
                // Once unplugged, enumeration finds no adapter at once, but the device's
                // `IsConnected` flag only drops later, so that is awaited rather than asserted.
                Assert.Empty(await StandConnectHelper.Enumerate());
                await SimulatedDesk.Until(() => !desk.Device.IsConnected);
            }
        }

        [Fact]
        public async Task WakeControlBox_WakesItAndKeepBoxAwakeHoldsItAwake()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                // The 1500 ms delay below outlasts the 800 set here, so the box is still awake
                // afterwards only because `StartKeepBoxAwake` keeps it awake.
                desk.Box.AwakeMs = 800;
                Assert.False(desk.Box.IsAwake);
                Assert.True(await desk.Device.WakeControlBox());
                Assert.True(desk.Device.ControlBoxIsActive);

                desk.Device.StartKeepBoxAwake();
                await Task.Delay(1500);
                Assert.True(desk.Box.IsAwake);
                desk.Device.StopKeepBoxAwake();
                // After `StopKeepBoxAwake` the box is left to fall asleep on its own, which takes
                // up to its awake time, so this waits instead of asserting at once.
                await SimulatedDesk.Until(() => !desk.Box.IsAwake);
            }
        }

        [Fact]
        public async Task EnterConfigMode_ThenReleaseConfigMode()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                await desk.Device.EnterConfigMode();
                // In config mode the device takes the bus master role and the control box answers
                // as a bus slave.
                Assert.Equal(27, desk.Device.ConfigMode);
                Assert.True(desk.Device.IsBusMaster && desk.Device.RunConfigMode);
                Assert.True(await desk.Device.WakeControlBox());
                Assert.Equal(CBBusMode.Slave, desk.Device.ControlBoxBusMode);

                await desk.Device.ReleaseConfigMode();
                // Releasing clears the config state on both the device and the simulated adapter.
                Assert.Equal(0, desk.Device.ConfigMode);
                Assert.Equal(0, desk.Adapter.ConfigState);
                Assert.False(desk.Device.RunConfigMode);
            }
        }

        [Fact]
        public async Task EnterConfigMode_FailsWhenTheBoxDoesNotAnswer()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                // A disconnected box never answers the wake call, so `EnterConfigMode` throws
                // before setting `ConfigMode` to 27.
                desk.Box.Connected = false;
                var error = await Assert.ThrowsAsync<Exception>(() => desk.Device.EnterConfigMode());
                Assert.Equal("Could not wake up control box.", error.Message);
                Assert.NotEqual(27, desk.Device.ConfigMode);
            }
        }

        [Fact]
        public async Task GetAllModuleVersion_PutsTheAdapterInSlot8AndTheBoxInSlot0()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                var useCases = new ConfigModeUseCases(desk.Device);
                // The returned array is indexed by slot: the adapter lands in slot 8 with Id 10,
                // the box in slot 0 with Id 1, and every other slot stays null.
                var versions = await useCases.GetAllModuleVersion();

                Assert.Equal(14, useCases.ReceivedModuleVersions);
                Assert.Equal(10, versions[8].Id);
                Assert.Equal("3001234562", versions[8].SerialNumber.SerialNumberString);
                Assert.Equal(new DateTime(2024, 2, 29), versions[8].SoftwareVersion.BuildDate);
                Assert.Equal(1, versions[0].Id);
                Assert.Equal("STAND.CONTROL C1", versions[0].Project);
                Assert.Equal((int)ModuleType.ControlBox1, versions[0].SerialNumber.Type);
                Assert.Equal('V', versions[0].SoftwareVersion.Letter);
                Assert.Equal(2, versions.Count(v => v != null));
                Assert.Equal(ModuleType.ControlBox1, desk.Device.ControlBoxModules.Single().Type);
                // `GetAllModuleVersion` leaves the adapter's config state at 0 again once it is
                // done.
                Assert.Equal(0, desk.Adapter.ConfigState);
            }
        }

        [Fact]
        public async Task MovingTableUpThenDownThenStop_PositionRisesFallsAndStays()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                var useCases = new ConfigModeUseCases(desk.Device);
                int start = desk.Box.Position;

                useCases.StartMovingTableUp();
                // Waiting for the box position to pass `start + 2000` shows a real move before the
                // device's own position and moving flags are checked.
                await SimulatedDesk.Until(() => desk.Box.Position > start + 2000);
                int up = await desk.ReadPosition();
                Assert.True(up > start);
                Assert.True(desk.Device.IsMoving);
                Assert.True(desk.Device.StandardData.SystemStatus1.TableIsMoving);

                useCases.StartMovingTableDown();
                // The `up - 1000` threshold is measured from the position read at the top, so it
                // proves the direction has actually reversed.
                await SimulatedDesk.Until(() => desk.Box.Position < up - 1000);
                Assert.True(await desk.ReadPosition() < up);

                useCases.StopMovingTable();
                await SimulatedDesk.Until(() => !desk.Box.IsMoving);
                int stopped = await desk.ReadPosition();
                // Two reads 300 ms apart that give the same position show the table really
                // stopped, not just that the moving flag was cleared.
                await Task.Delay(300);
                Assert.Equal(stopped, await desk.ReadPosition());
                Assert.False(desk.Device.IsMoving);
                Assert.True(desk.Device.HasStopped);
                await desk.Device.ReleaseConfigMode();
            }
        }

        [Fact]
        public async Task CollectingAdcValues_GivesTimeStampedReadings()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                // The predicate keeps only readings whose `UNetzteil` is above 20. The simulator
                // reports 29.5, so every reading passes.
                var collecting = new CollectingAdcValuesUseCase(desk.Device) { CollectPredicate = v => v.UNetzteil > 20 };
                collecting.Start();
                await SimulatedDesk.Until(() => collecting.GetResult().Count >= 3);
                // The result can be read through while the collecting goes on.
                foreach (var reading in collecting.GetResult()) await Task.Delay(100);
                collecting.Stop();

                var readings = collecting.GetResult().Cast<AdcValuesWithTimeReference>().ToList();
                Assert.All(readings, r => Assert.Equal(29.5, r.UNetzteil, 2));
                Assert.All(readings, r => Assert.Equal(1, r.ModuleId));
                // Zipping the list with itself shifted by one compares each neighbouring pair, so
                // the time references must rise strictly from one reading to the next.
                Assert.True(readings.Zip(readings.Skip(1), (a, b) => a.TimeReferenceInMillis < b.TimeReferenceInMillis).All(x => x));
                Assert.Equal(12, desk.Device.AdcValuesRaw.Length);
            }
        }

        [Fact]
        public async Task GetStandardData_GivesPositionAndMovingState()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                desk.Box.Position = 5000;
                Assert.True(await desk.Device.WakeControlBox());
                // `GetStandardData` is not awaited and `StandardData` fills in later, so the test
                // waits for it to be non-null.
                desk.Device.GetStandardData();
                await SimulatedDesk.Until(() => desk.Device.StandardData != null);

                Assert.Equal(5000, desk.Device.StandardData.PositionMotor1);
                Assert.Equal(5000, desk.Device.Position);
                Assert.False(desk.Device.IsMoving);
                Assert.True(desk.Device.HasStopped);
                Assert.Empty(desk.Device.Errors);
            }
        }

        [Fact]
        public async Task MemoryPositions_WrittenInConfigModeAndReadBack()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                Assert.True(await desk.Device.WakeControlBox());
                // Outside config mode the write is refused: it returns -1 and the device records
                // an Ack of 1.
                Assert.Equal(-1, await desk.Device.WriteMemoryPosition(7000, 2));
                Assert.Equal(1, desk.Device.Ack);

                await desk.Device.EnterConfigMode();
                Assert.Equal(7000, await desk.Device.WriteMemoryPosition(7000, 2));
                // Slot 2 is the third of the four memory positions, so the written 7000 shows at
                // index 2. Reading also updates the device's `MemoryPositions`.
                Assert.Equal(new ushort[] { 2000, 12000, 7000, 0 }, await desk.Device.ReadMemoryPositions());
                Assert.Equal(new ushort[] { 2000, 12000, 7000, 0 }, desk.Device.MemoryPositions);
            }
        }

        [Fact]
        public async Task DisplayData_ReadAndWritten()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                await desk.Device.EnterConfigMode();
                // The first two display values also show as `Offset` and `Pitch`.
                Assert.Equal(new[] { 620, 100, 0, 1 }, await desk.Device.RequestDisplayData());
                Assert.Equal(620, desk.Device.Offset);
                Assert.Equal(100, desk.Device.Pitch);

                // Writing the two display parameters returns the whole set with only the last two
                // values replaced: {620, 100, 0, 1} becomes {620, 100, 1, 0}.
                Assert.Equal(new[] { 620, 100, 1, 0 }, await desk.Device.WriteDisplayParameters(1, 0));
                Assert.Equal(1, desk.Device.DisplayParameter1);
            }
        }

        [Fact]
        public async Task ControlBoxParameter_WrittenMaximumLimitsTheMove()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                await desk.Device.EnterConfigMode();
                Assert.Equal(26000, (await desk.Device.ReadParameter(1)).Value);
                Assert.True(await desk.Device.WriteParameter(new ControlBoxParameter(1, 6000)));
                Assert.Equal(6000, (await desk.Device.ReadParameter(1)).Value);
                Assert.Equal(6000, desk.Device.ControlBoxParameters.Single(p => p.Index == 1).Value);

                desk.Device.StartSendingManualSet(16);
                // With parameter 1 lowered from 26000 to 6000, the move under manual set 16 ends
                // exactly at 6000.
                await SimulatedDesk.Until(() => desk.Box.Position == 6000);
                await SimulatedDesk.Until(() => !desk.Box.IsMoving);
                desk.Device.StopSendingManualSet();
                Assert.Equal(6000, await desk.ReadPosition());
            }
        }

        [Fact]
        public async Task LifeDataHistoryAndLastTravel_FollowTheMoves()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                await desk.Device.EnterConfigMode();
                // Manual sets 16 and then 32 give one upward and one downward move, as the life
                // data counts below confirm.
                foreach (byte toDo in new byte[] { 16, 32 })
                {
                    desk.Device.StartSendingManualSet(toDo);
                    await Task.Delay(300);
                    desk.Device.StopSendingManualSet();
                    await SimulatedDesk.Until(() => !desk.Box.IsMoving);
                }

                var life = await desk.Device.GetControlBoxLifeData();
                Assert.Equal(1, life.MovesUpwards);
                Assert.Equal(1, life.MovesDownwards);
                Assert.Equal(3, life.Days);

                var events = await desk.Device.GetControlBoxHistoryEvents();
                Assert.Equal(4, events.Length);
                // Comparing the timestamps with their descending order checks that the events
                // arrive newest first.
                Assert.Equal(events.OrderByDescending(e => e.Timestamp).Select(e => e.Timestamp), events.Select(e => e.Timestamp));
                Assert.Contains(events.Take(2), e => e.Position == desk.Box.Position);
                Assert.Equal(1, events.Last().Days);

                Assert.True(await desk.Device.GetLastTravelData(1));
                Assert.Equal(desk.Box.Position, desk.Device.LastTravelData.PositionMotor1);
                // The 300 ms manual move should give a last-travel runtime within this range.
                Assert.InRange(desk.Device.LastTravelData.Runtime, 0.2, 2);
            }
        }

        [Fact]
        public async Task BoxError_ShowsAsItsCCodeAndBlocksMoving()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                // An `Error2` value of 0x20 on the box shows on the device as the single error
                // C81.
                desk.Box.Error2 = 0x20;
                await desk.Device.EnterConfigMode();
                int start = await desk.ReadPosition();

                Assert.Equal(StandControlC1Error.StandControlC1ErrorCode.C81, ((StandControlC1Error)desk.Device.Errors.Single()).ErrorCode);
                desk.Device.StartSendingManualSet(16);
                await Task.Delay(300);
                desk.Device.StopSendingManualSet();
                // While the error is set, a manual move leaves the position unchanged.
                Assert.Equal(start, await desk.ReadPosition());
            }
        }
    }
}
