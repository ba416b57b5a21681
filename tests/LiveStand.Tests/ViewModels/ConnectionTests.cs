/*
 * Checks how the program picks its connection. At the start AUTO finds the plugged black cable;
 * the settings list AUTO, that cable and the COM port; choosing the COM port gives a GarroVik
 * adapter without desk support; AUTO brings back the black cable; unplugging disconnects and a new
 * plug reconnects. Without any cable the start reports that no connection could be made and offers
 * only AUTO.
 */
using System.Linq;
using System.Threading.Tasks;
using Live.Stand.Core;
using Live.Stand.Hardware.Devices.GarroVik;
using Live.Stand.Hardware.Devices.Seldelia;
using Xunit;
using Resources = Live.Stand.ViewModel.Resources.Resources;

namespace LiveStand.Tests.ViewModels
{
    [Collection("SimulatedStandConnect")]
    public class ConnectionTests
    {
        [Fact]
        public async Task Connect_AutoComPortAndAutoAgain_ThenTheBlackCableOutAndIn()
        {
            var adapter = TheProgram.PlugBlackCable();
            try
            {
                using (var program = await TheProgram.Start())
                {
                    // The start connects AUTO: the black cable that is present.
                    Assert.IsType<SeldeliaAdapterCable>(program.Main.AdapterDevice);
                    // Once connected, the button offers to change the connection rather than to
                    // connect.
                    Assert.Equal(Resources.StringChange, program.Settings.ConnectButtonText);
                    Assert.True(program.MoveDesk.MoveDeskButtonsEnabled && program.Main.DeeskIsSupported);
                    // The window log records the connection state as "Connected True" or
                    // "Connected False".
                    Assert.True(program.Windows.Has("Connected True"));
                    var blackCable = program.Main.SelectedConnectionOption;

                    program.Settings.GetAvailableConnectionOptionsCommand.Execute(null);
                    // Listing the options runs asynchronously, so the test waits for all three
                    // entries.
                    await TheProgram.Until(() => program.Settings.ConnectionOptions.Count == 3);
                    Assert.Equal(new[] { "AUTO", blackCable, TheProgram.ComPort }, program.Settings.ConnectionOptions);
                    Assert.Equal(blackCable, program.Settings.SelectedConnectionOption);
                    // The button stays off while the selected option is the connection already in
                    // use.
                    Assert.False(program.Settings.ConnectionButtonIsEnabled);

                    program.Settings.SelectedConnectionOption = TheProgram.ComPort;
                    // Choosing another option enables the connect command.
                    Assert.True(program.Settings.ConnectCommand.CanExecute(null));
                    program.Settings.ConnectCommand.Execute(null);
                    await TheProgram.Until(() => program.Main.SelectedConnectionOption == TheProgram.ComPort);
                    Assert.True(program.Main.AdapterDevice is GarroVikAdapterCable && program.IsConnected);
                    // Desk functions are off on the COM port connection.
                    Assert.False(program.Main.DeeskIsSupported);

                    program.Settings.SelectedConnectionOption = "AUTO";
                    program.Settings.ConnectCommand.Execute(null);
                    await TheProgram.Until(() => program.Main.SelectedConnectionOption == blackCable);
                    Assert.True(program.Main.AdapterDevice is SeldeliaAdapterCable && program.IsConnected);

                    // Unplugging disconnects and disables the move buttons.
                    adapter.Unplug();
                    await TheProgram.Until(() => !program.IsConnected);
                    Assert.Equal(Resources.StringConnect, program.Settings.ConnectButtonText);
                    Assert.False(program.MoveDesk.MoveDeskButtonsEnabled);
                    Assert.True(program.Windows.Has("Connected False"));

                    // Plugged in again, it is a new device to the system.
                    adapter = TheProgram.PlugBlackCable();
                    // The variable now holds the new cable, so finally unplugs that one.
                    await TheProgram.Until(() => program.IsConnected && program.MoveDesk.MoveDeskButtonsEnabled);
                }
            }
            finally
            {
                adapter.Unplug();
            }
        }

        [Fact]
        public async Task Start_WithoutAnyCable_SaysItCouldNotConnect()
        {
            // Starts without waiting for a connection and without the COM port, so no device can
            // be found.
            using (var program = await TheProgram.Start(waitForConnection: false, withComPort: false))
            {
                await TheProgram.Until(() => program.Windows.Has("Message " + Resources.StringCouldNotEstablishConnection));
                Assert.False(program.IsConnected);
                Assert.Equal(new[] { "AUTO" }, await program.Main.GetAvailableConnectionOptions());
            }
        }
    }
}
