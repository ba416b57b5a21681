/*
 * Checks that calories written to the database show in the stats view model by weekday and month,
 * and that the tray commands and a lost connection reach the window manager. Each test starts its
 * own program, acts through the view models, and reads back what they expose or what the recording
 * window manager holds.
 */
using System;
using System.Threading.Tasks;
using Xunit;

namespace LiveStand.Tests.ViewModels
{
    /// <summary>
    /// xUnit runs tests in one collection one after another, which matters because starting a
    /// program sets process-wide state.
    /// </summary>
    [Collection("SimulatedStandConnect")]
    public class StatsAndTrayTests
    {
        [Fact]
        public async Task Stats_ShowTheWrittenCaloriesByWeekdayAndMonth()
        {
            using (var program = await TheProgram.Start())
            {
                // Sitting (the threshold above any desk), so the session writes no calories of its own.
                program.Main.SessionModel.Threshold = 1000;
                program.Main.DatabaseModel.WriteCalories(47.5);
                program.Settings.CalorieDayGoal = 120;

                // Shifts the weekday so Monday is 0 and Sunday is 6: Sunday gives (0 + 6) % 7 = 6,
                // Monday gives (1 + 6) % 7 = 0.
                Assert.Equal(47, program.Stats.WeeklyCalories[((int)DateTime.Today.DayOfWeek + 6) % 7]);
                // The 47.5 written is expected to show as 47.
                Assert.Equal(47, program.Stats.MonthlyCalories[DateTime.Today.Month - 1]);
                Assert.Equal(120, program.Stats.CalorieDayGoal);
                Assert.Equal(50, program.Stats.MaxProgressBarValue);
                program.Main.DatabaseModel.WriteCalories(130);
                program.Settings.CalorieDayGoal = 100;
                program.Stats.WeekMode = false;
                Assert.Equal(200, program.Stats.MaxProgressBarValue);
            }
        }

        [Fact]
        public async Task Tray_ShowsTheWindowClosesTheAppAndForwardsTheConnection()
        {
            using (var program = await TheProgram.Start())
            {
                // The recorder only logs these commands, so CloseApp does not end the test
                // process.
                program.Tray.ShowWindowCommand.Execute(null);
                program.Tray.CloseAppCommand.Execute(null);
                program.Main.AdapterDevice.Disconnect();
                // The recorder writes bool as "False", so the expected text must match that
                // spelling exactly.
                await TheProgram.Until(() => program.Windows.Has("Connected False"));
                Assert.True(program.Windows.Has("ShowWindow") && program.Windows.Has("CloseApp"));
            }
        }
    }
}
