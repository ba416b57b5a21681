/*
 * Moves the simulated desk through the move-desk view model: up and down until EndMove, then to
 * the stand and sit slots with automatic movement, and finally a move attempt after the adapter is
 * disconnected. Each move is checked on the control box's position, and the window log shows the
 * balloons and timer calls it caused.
 */
using System.Linq;
using System.Threading.Tasks;
using Xunit;
using Resources = Live.Stand.ViewModel.Resources.Resources;

namespace LiveStand.Tests.ViewModels
{
    [Collection("SimulatedStandConnect")]
    public class MoveDeskTests
    {
        [Fact]
        public async Task MoveUpAndDownUntilEndMove_ThenToTheSitAndStandSlots()
        {
            var adapter = TheProgram.PlugBlackCable();
            var box = adapter.ControlBox;
            try
            {
                using (var program = await TheProgram.Start())
                {
                    var moveDesk = program.MoveDesk;
                    var start = box.Position;
                    moveDesk.MoveUpwardsCommand.Execute(null);
                    // 1000 ticks of travel show the move has started before it is stopped.
                    await TheProgram.Until(() => box.Position > start + 1000);
                    moveDesk.EndMoveCommand.Execute(null);
                    // Both the box and the adapter device must report the stop before the next
                    // command.
                    await TheProgram.Until(() => !box.IsMoving && !program.Main.AdapterDevice.IsMoving);
                    var top = box.Position;
                    Assert.True(moveDesk.MoveUpwardsCommand.CanExecute(null));

                    moveDesk.MoveDownwardsCommand.Execute(null);
                    await TheProgram.Until(() => box.Position < top - 1000);
                    moveDesk.EndMoveCommand.Execute(null);
                    await TheProgram.Until(() => !box.IsMoving);
                    var stopped = box.Position;
                    // The position is unchanged 300 ms later, so the box really stopped rather
                    // than slowing down.
                    await Task.Delay(300);
                    Assert.Equal(stopped, box.Position);
                    // Each manual move shows one balloon naming its direction.
                    Assert.Equal(new[] { Resources.StringDriveUp, Resources.StringDriveDown }, program.Windows.Balloons.Select(b => b.DriveMode));

                    // With automatic movement a move to a slot ends by itself.
                    program.Settings.IsAutomaticMoving = true;
                    moveDesk.MoveToStandPositionCommand.Execute(null);
                    // A slot counts as reached within 100 ticks, and the adapter must have
                    // finished moving before the next command.
                    await TheProgram.Until(() => System.Math.Abs(box.Position - box.MemoryPositions[1]) < 100 && !program.Main.AdapterDevice.IsMoving);
                    moveDesk.MoveToSitPositionCommand.Execute(null);
                    await TheProgram.Until(() => System.Math.Abs(box.Position - box.MemoryPositions[0]) < 100 && !program.Main.AdapterDevice.IsMoving);
                    Assert.True(moveDesk.MoveToStandPositionCommand.CanExecute(null));
                    Assert.Contains(Resources.StringDriveToSitPosition, program.Windows.Balloons.Select(b => b.DriveMode));

                    // After the disconnect the move fails and the program shows a message.
                    program.Main.AdapterDevice.Disconnect();
                    moveDesk.MoveUpwardsCommand.Execute(null);
                    Assert.True(program.Windows.Has("Message " + Resources.StringCouldNotMoveTable));
                    // The failed move neither locks the move commands nor leaves the delay timer running.
                    Assert.True(moveDesk.MoveUpwardsCommand.CanExecute(null));
                    var calls = program.Windows.Calls.ToList();
                    // Calls keeps the order of the calls, so the last stop must come after the
                    // last start.
                    Assert.True(calls.LastIndexOf("StopDriveDelayTimer") > calls.LastIndexOf("StartDriveDelayTimer"));
                }
            }
            finally
            {
                adapter.Unplug();
            }
        }
    }
}
