/*
 * Checks that positions and settings reach the database and the device. Positions read from the
 * control box are stored in inches and set the session threshold halfway between sit and stand,
 * and the save commands write the box's current height into its slots. Settings set in one run
 * come back in a second run over the same database file, and ResetConfig restores the defaults and
 * reconnects the device.
 */
using System.Globalization;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using Live.Stand.Common;
using Live.Stand.Core;
using Xunit;
using Resources = Live.Stand.ViewModel.Resources.Resources;

namespace LiveStand.Tests.ViewModels
{
    [Collection("SimulatedStandConnect")]
    public class SettingsTests
    {
        [Fact]
        public async Task Positions_ReadFromANewBoxBecomeTheSettings_SaveStoresTheDesksHeight()
        {
            var adapter = TheProgram.PlugBlackCable();
            var box = adapter.ControlBox;
            try
            {
                using (var program = await TheProgram.Start())
                {
                    var device = program.Main.AdapterDevice;
                    var inch = device.MemoryPositionsInInch;
                    var database = program.Main.DatabaseModel;
                    // Positions are stored as inch values written with the invariant culture, so
                    // the stored text does not depend on the machine's locale.
                    await TheProgram.Until(() => database.ReadSetting(DatabaseModel.StandPositionSettingName) == inch[1].ToString(CultureInfo.InvariantCulture));
                    Assert.Equal(inch[0].ToString(CultureInfo.InvariantCulture), database.ReadSetting(DatabaseModel.SitPositionSettingName));
                    // The settings show the sit position in the chosen unit through ToUnit.
                    Assert.Equal(device.ToUnit(inch[0]), program.Settings.SitPosition);
                    // The threshold is the midpoint of sit and stand rounded to one decimal: sit
                    // 25.0 and stand 45.0 inches would give 35.0.
                    Assert.Equal(System.Math.Round(inch[0] + (inch[1] - inch[0]) / 2, 1), program.Main.SessionModel.Threshold, 3);

                    // RelayAsyncCommand reports its end on the caller's context, as on the UI thread.
                    SynchronizationContext.SetSynchronizationContext(new SynchronizationContext());
                    // The save command reads the box's current height, so 5000 ends up in slot 0.
                    box.Position = 5000;
                    program.Settings.SaveSitPositionCommand.Execute(null);
                    await TheProgram.Until(() => box.MemoryPositions[0] == 5000);
                    box.Position = 15000;
                    // The second save command runs under a fresh context of its own.
                    SynchronizationContext.SetSynchronizationContext(new SynchronizationContext());
                    program.Settings.SaveStandPositionCommand.Execute(null);
                    await TheProgram.Until(() => box.MemoryPositions[1] == 15000);
                    // Neither save showed an error message.
                    Assert.DoesNotContain(program.Windows.Calls, call => call.StartsWith("Message"));
                }
            }
            finally
            {
                adapter.Unplug();
            }
        }

        [Fact]
        public async Task Settings_AreKeptOverARestart_AndResetConfigRestoresTheDefaults()
        {
            // A unique file in the temp folder lets two starts share their settings without
            // touching other tests; finally deletes it.
            var databaseFile = Path.Combine(Path.GetTempPath(), $"livestand-vm-{System.Guid.NewGuid():N}.db");
            var adapter = TheProgram.PlugBlackCable();
            try
            {
                using (var program = await TheProgram.Start(databaseFile))
                {
                    var settings = program.Settings;
                    // The unit change takes effect asynchronously, so the test waits until it
                    // reads back false.
                    settings.UnitIsCm = false;
                    await TheProgram.Until(() => !settings.UnitIsCm);
                    Assert.Equal("inch", settings.LengthUnitLc);
                    settings.IsWeightInKg = false;
                    settings.Weight = 200;
                    settings.Threshold = 40;
                    settings.StandUpPerHour = 3;
                    settings.StandTimePerHour = 30;
                    settings.CalorieDayGoal = 150;
                    settings.IdleTime = 7;
                    settings.ShowSitStandMessages = false;
                    // With the confirmation refused, KeepAwake and IsAutomaticMoving stay off.
                    program.Windows.Confirm = false;
                    settings.KeepAwake = true;
                    settings.IsAutomaticMoving = true;
                    Assert.False(settings.KeepAwake || settings.IsAutomaticMoving);
                    // Once confirmed, both settings reach the adapter device.
                    program.Windows.Confirm = true;
                    settings.KeepAwake = true;
                    settings.IsAutomaticMoving = true;
                    Assert.True(program.Main.AdapterDevice.ControlBoxKeepAwakeIsEnabled && program.Main.AdapterDevice.IsAutomaticMoving);
                    settings.MoveUpHotKey = new HotKey(39, 3, "Ctrl+Alt+Right");
                    // The hotkey is registered with the window as MoveUp with modifiers 3 and key
                    // 39.
                    Assert.True(program.Windows.Has("SetHotKey MoveUp 3 39"));
                }

                // The second start over the same file must load what the first stored.
                using (var program = await TheProgram.Start(databaseFile))
                {
                    var settings = program.Settings;
                    Assert.False(settings.UnitIsCm || settings.IsWeightInKg);
                    // Threshold is compared as an int.
                    Assert.Equal(new[] { 200, 40, 3, 30, 150, 7 }, new[] { settings.Weight, (int)settings.Threshold, settings.StandUpPerHour, settings.StandTimePerHour, settings.CalorieDayGoal, settings.IdleTime });
                    Assert.Equal(150, program.Main.CalorieDayGoal);
                    Assert.False(settings.ShowSitStandMessages);
                    Assert.True(settings.KeepAwake && settings.IsAutomaticMoving);
                    Assert.Equal(39, settings.MoveUpHotKey.KeyId);
                    Assert.Equal(3, settings.MoveUpHotKey.ModifiersId);

                    var device = program.Main.AdapterDevice;
                    // Reset reconnects, so a new adapter device object shows that it has finished.
                    settings.ResetConfigCommand.Execute(null);
                    await TheProgram.Until(() => program.Main.AdapterDevice != device);
                    Assert.True(settings.IsWeightInKg && settings.ShowSitStandMessages);
                    Assert.False(settings.KeepAwake || settings.IsAutomaticMoving);
                    // The defaults are weight 75, 2 stand-ups, stand time 20, calorie goal 100 and
                    // idle time 5.
                    Assert.Equal(new[] { 75, 2, 20, 100, 5 }, new[] { settings.Weight, settings.StandUpPerHour, settings.StandTimePerHour, settings.CalorieDayGoal, settings.IdleTime });
                    // The default move-up key is 38, and the hotkeys are registered again.
                    Assert.Equal(38, settings.MoveUpHotKey.KeyId);
                    Assert.True(program.Windows.Has("RegisterHotKeys"));
                    Assert.Equal(Resources.StringConnect, settings.ConnectButtonText);
                }
            }
            finally
            {
                adapter.Unplug();
                File.Delete(databaseFile);
            }
        }
    }
}
