/*
 * Drives the program against a simulated control box on the black cable and checks the sit/stand
 * session: standing burns calories and ends the wait for stand-up, idle time and a Windows session
 * off freeze the session counters, and an overlong period shows balloons and, with automatic
 * movement, moves the desk back to the sit slot. Each test plugs the cable before starting the
 * program and unplugs it in finally, so a failure leaves no cable behind for the next test.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Live.Stand.Core;
using Live.Stand.ViewModel.ViewModels;
using LiveStand.Tests.ViewModels;
using Xunit;
using Resources = Live.Stand.ViewModel.Resources.Resources;

namespace LiveStand.Tests.Session
{
    /// <summary>
    /// Test classes in one xUnit collection run one after another, which these need since they
    /// share the simulated cable.
    /// </summary>
    [Collection("SimulatedStandConnect")]
    public class SessionTests
    {
        [Fact]
        public async Task Standing_CountsCaloriesAndTheRing_IdleAndWindowsSessionOffPauseIt()
        {
            var adapter = TheProgram.PlugBlackCable();
            try
            {
                using (var program = await TheProgram.Start())
                {
                    var session = program.Main.SessionModel;
                    var moveDesk = program.MoveDesk;
                    // The threshold lies between the sit (slot 0) and the stand position (slot 1).
                    Assert.True(session.IsWaitingForStandUp);
                    // Moving to slot 1 takes the desk past the threshold, which ends the wait for
                    // stand-up and starts counting calories.
                    program.Main.AdapterDevice.IsAutomaticMoving = true;
                    program.Main.AdapterDevice.MoveToMemoryPosition(1);
                    await TheProgram.Until(() => !session.IsWaitingForStandUp);
                    await TheProgram.Until(() => moveDesk.BurnedCalories > 0);
                    Assert.Equal(Resources.StringTimeRemainingStanding, moveDesk.TimerText);
                    Assert.Equal(Resources.StringMinutesTillSitDown, moveDesk.WaitTimeText);
                    Assert.Equal(10, moveDesk.WaitTime);
                    Assert.Equal(60, moveDesk.EndAngleGoal);
                    Assert.Equal(0, moveDesk.MinutesPassed);

                    // Six minutes of inactivity, given in milliseconds, pause the session.
                    program.Main.UpdateUserIsActive(6 * 60 * 1000);
                    await AssertPaused(session);
                    // The user is active again before the session-off check, so only the session
                    // switch can explain the second pause.
                    program.Main.UpdateUserIsActive(0);
                    program.Main.WindowsSessionOff();
                    await AssertPaused(session);
                    // A second model over the same database shows the calories were stored;
                    // stopping it keeps it from counting alongside the first.
                    var restarted = new SessionModel(program.Main.DatabaseModel, null);
                    restarted.Stop();
                    Assert.Equal(session.BurnedCalories, restarted.BurnedCalories, 6);
                    program.Main.WindowsSessionOn();
                    // Once the session is back on, the time since the last position change grows
                    // again.
                    var time = session.TimeSinceLastPositionChange;
                    await TheProgram.Until(() => session.TimeSinceLastPositionChange > time);
                }
            }
            finally
            {
                adapter.Unplug();
            }
        }

        [Fact]
        public async Task AnOverPeriod_ShowsTheSitOrStandMessageWhenOn_IdleMovesTheDeskWithAutomaticMovement()
        {
            var adapter = TheProgram.PlugBlackCable();
            var box = adapter.ControlBox;
            try
            {
                using (var program = await TheProgram.Start())
                {
                    var session = program.Main.SessionModel;
                    // With these values a stand-up balloon appears while the desk is still at sit
                    // height, and sitting then runs into overtime.
                    program.Settings.IsAutomaticMoving = true;
                    program.Settings.StandUpPerHour = 60;
                    program.Settings.StandTimePerHour = 59;
                    Assert.True(session.IsWaitingForStandUp);
                    await TheProgram.Until(() => program.Windows.Balloons.Any());
                    var balloon = program.Windows.Balloons.Single();
                    Assert.Equal(Resources.StringYouCanStandUp, balloon.DriveMode);
                    Assert.Equal(BalloonViewModel.DisplayModes.StayOpenAndWait, balloon.DisplayMode);
                    await TheProgram.Until(() => program.MoveDesk.TimerText == Resources.StringOvertimeSitting);

                    // With a short stand time and no sit/stand messages, the open balloon is
                    // closed when the desk reaches stand height, and standing overtime adds no new
                    // balloon.
                    program.Settings.StandTimePerHour = 1;
                    program.Settings.ShowSitStandMessages = false;
                    program.Main.AdapterDevice.MoveToMemoryPosition(1);
                    await TheProgram.Until(() => !session.IsWaitingForStandUp);
                    Assert.True(program.Windows.Has("CloseSitStandNotificationBalloon"));
                    await TheProgram.Until(() => program.MoveDesk.TimerText == Resources.StringOvertimeStanding);
                    Assert.Single(program.Windows.Balloons);

                    // Away while standing, with automatic movement on: the desk goes to the proposed sit position.
                    program.Main.UpdateUserIsActive(6 * 60 * 1000);
                    // The desk counts as back at the sit slot within 100 ticks of it, and the
                    // session waits for stand-up again.
                    await TheProgram.Until(() => Math.Abs(box.Position - box.MemoryPositions[0]) < 100 && session.IsWaitingForStandUp);
                }
            }
            finally
            {
                adapter.Unplug();
            }
        }

        /// <summary>
        /// Waits 100 ms for the pause to take hold, then checks that neither the time nor the
        /// calories change over the next 1.5 seconds.
        /// </summary>
        private static async Task AssertPaused(SessionModel session)
        {
            await Task.Delay(100);
            var time = session.TimeSinceLastPositionChange;
            var calories = session.BurnedCalories;
            await Task.Delay(1500);
            Assert.Equal(time, session.TimeSinceLastPositionChange);
            Assert.Equal(calories, session.BurnedCalories);
        }
    }
}
