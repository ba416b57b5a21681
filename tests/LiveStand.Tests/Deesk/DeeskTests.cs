/*
 * Drives desk sharing through the view models: login checks, storing the sit and stand positions
 * on the server, and check-out on close and on logout. WithServer picks a free loopback port and
 * points DeeskManager's environment variable at it. It then plugs the simulated black cable,
 * starts a DeeskServer with one user and runs the test body, and at the end clears the variable
 * and unplugs the cable. The first test starts the program twice on one database file to check the
 * automatic login. Server state is read through CheckedInUser and MemoryPositions, with polling
 * wherever the app acts asynchronously.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using Live.Stand.Core;
using Live.Stand.ViewModel.Managers;
using Live.Stand.ViewModel.ViewModels;
using LiveStand.Tests.ViewModels;
using StandConnectSimulator;
using Xunit;
using Resources = Live.Stand.ViewModel.Resources.Resources;

namespace LiveStand.Tests.Deesk
{
    /// <summary>
    /// Desk sharing through the view models on the simulated black cable, against the deeSK
    /// server stand-in that LIVESTAND_DEESK_URL names.
    /// </summary>
    [Collection("SimulatedStandConnect")]
    public class DeeskTests
    {
        private const string Instance = "seldelia";
        private const string Email = "anna@example.com";
        private const string Password = "secret";

        /// <summary>
        /// Set by WithServer for each fact, so tests that move the desk can set its position in
        /// ticks.
        /// </summary>
        private SimulatedStandControlC1 box;

        [Fact]
        public async Task Login_RefusesEachWrongEntry_LogsIn_ThenLogsInAutomaticallyAtTheNextStart()
        {
            await WithServer(async server =>
            {
                string databaseFile;
                using (var program = await TheProgram.Start())
                {
                    databaseFile = program.DatabaseFile;
                    var login = new LoginViewModel(program.Main);
                    // Each entry has one faulty field. Every attempt must show that field's
                    // message and leave the token empty.
                    foreach (var (email, instance, password, error) in new[]
                             {
                                 ("", Instance, Password, Resources.StringEnterAnEmail),
                                 ("anna", Instance, Password, Resources.StringEnterAValidEmail),
                                 (Email, Instance, "", Resources.StringEnterAPassword),
                                 (Email, "nobody", Password, Resources.StringEnterAValidSeltevanInstance),
                                 (Email, Instance, "wrong", Resources.StringPleaseCheckInstanceNameEmailAndPassword)
                             })
                    {
                        login.Email = email;
                        login.Instance = instance;
                        await login.Login(password);
                        Assert.True(program.Windows.Has("Message " + error), error);
                        Assert.Equal(string.Empty, program.Main.DeeskManager.JsonWebToken);
                    }

                    // Set to visible first, so the check below shows that a successful login hides
                    // the login control.
                    program.Main.DeeskLoginControlIsVisible = true;
                    await login.Login(Password);
                    Assert.NotEmpty(program.Main.DeeskManager.JsonWebToken);
                    // The server has the desk checked in for this user under the control box
                    // serial number.
                    Assert.Equal(Email, server.CheckedInUser(Instance, program.Main.ControlBoxSerialNumber));
                    Assert.True(program.Settings.DeeskUserLoggedIn);
                    Assert.Equal(Email, program.Settings.DeeskUser);
                    Assert.False(program.Main.DeeskLoginControlIsVisible);
                    // The password is stored in the database, and the second start below reads it
                    // to log in again.
                    Assert.Equal(Password, program.Main.DatabaseModel.ReadSetting(DatabaseModel.DeeskUserPasswordSettingName));
                    Assert.True(program.Main.DeeskAutomaticLogin);

                    // As WindowManagerWpf.CloseApp does.
                    await program.Main.DeeskManager.CheckOutFromDesk(program.Main.DeeskDeskSerialNumber, Email);
                }

                // The second start reuses the first run's database file, so its settings and
                // stored credentials carry over.
                using (var program = await TheProgram.Start(databaseFile, false))
                {
                    // As MainWindow's Loaded handler does it, before the desk has connected.
                    var login = new LoginViewModel(program.Main);
                    var database = program.Main.DatabaseModel;
                    login.Email = database.ReadSetting(DatabaseModel.DeeskUserEmailSettingName);
                    // The saved connection option is the black cable, not a COM port.
                    Assert.False(database.ReadSetting(DatabaseModel.SelectedConnectionOptionSettingName).StartsWith("COM"));
                    Assert.True(program.Main.DeeskAutomaticLogin);
                    await login.Login(database.ReadSetting(DatabaseModel.DeeskUserPasswordSettingName));
                    Assert.True(program.Settings.DeeskUserLoggedIn);
                    // The check-in arrives at the server after Login returns, so the server is
                    // polled.
                    await TheProgram.Until(() => server.CheckedInUser(Instance, program.Main.ControlBoxSerialNumber) == Email);
                    await program.Main.UpdateDeskStatusModel();
                    Assert.Equal(DeskStatus.checkedIn, program.Main.DeeskManager.DeskStatus);
                }
            });
        }

        [Fact]
        public async Task SavingSitAndStandWhileLoggedIn_SendsThemAsIndexOneAndTwoInWholeCm()
        {
            await WithServer(async server =>
            {
                using (var program = await TheProgram.Start())
                {
                    await LogIn(program.Main);
                    var device = program.Main.AdapterDevice;
                    // The position is in the simulated box's ticks: 3000 for sit and a higher 8000
                    // for stand, so stand must come out above sit.
                    box.Position = 3000;
                    // The command reports back through a synchronization context, so it runs with
                    // one installed.
                    OnTheUiThread(program.Settings.SaveSitPositionCommand);
                    // The upload happens after Execute returns, so the server is polled for slot
                    // 1; slot 2 is polled the same way below.
                    await TheProgram.Until(() => server.MemoryPositions(Instance, Email).ContainsKey(1));

                    box.Position = 8000;
                    OnTheUiThread(program.Settings.SaveStandPositionCommand);
                    await TheProgram.Until(() => server.MemoryPositions(Instance, Email).ContainsKey(2));

                    var positions = server.MemoryPositions(Instance, Email);
                    // The server holds whole centimetres at most 1 cm below the device value in
                    // inch × 2.54: for example, 29.37 in is 74.60 cm, and 74 gives a difference of
                    // -0.60.
                    Assert.InRange(positions[1] - device.MemoryPositionsInInch[0] * 2.54, -1.01, 0.01);
                    Assert.InRange(positions[2] - device.MemoryPositionsInInch[1] * 2.54, -1.01, 0.01);
                    Assert.True(positions[2] > positions[1]);
                }
            });
        }

        [Fact]
        public async Task ClosingTheAppAndLoggingOut_CheckTheDeskOut()
        {
            await WithServer(async server =>
            {
                using (var program = await TheProgram.Start())
                {
                    var main = program.Main;
                    // Read before login because, without a custom desk, the control box serial
                    // number is the desk that gets checked in.
                    var serialNumber = main.ControlBoxSerialNumber;
                    await LogIn(main);
                    Assert.Equal(Email, server.CheckedInUser(Instance, serialNumber));

                    // WindowManagerWpf.CloseApp's call.
                    await main.DeeskManager.CheckOutFromDesk(main.DeeskDeskSerialNumber,
                        main.DatabaseModel.ReadSetting(DatabaseModel.DeeskUserEmailSettingName));
                    Assert.Null(server.CheckedInUser(Instance, serialNumber));
                    await main.UpdateDeskStatusModel();
                    Assert.Equal(DeskStatus.online, main.DeeskManager.DeskStatus);

                    // A custom desk is checked in and out in place of the control box.
                    main.DatabaseModel.WriteSetting(DatabaseModel.DeeskCustomDeskSerialNumberSettingName, "DESK-7");
                    await LogIn(main);
                    Assert.Equal(Email, server.CheckedInUser(Instance, "DESK-7"));
                    // The logout command completes asynchronously, so the logged-in flag is
                    // polled.
                    program.Settings.DeeskLogoutCommand.Execute(null);
                    await TheProgram.Until(() => !program.Settings.DeeskUserLoggedIn);
                    Assert.Null(server.CheckedInUser(Instance, "DESK-7"));
                    // Logout also clears the token and turns off the automatic login, and the desk
                    // then reports offline.
                    Assert.Equal(string.Empty, main.DeeskManager.JsonWebToken);
                    Assert.False(main.DeeskAutomaticLogin);
                    await main.UpdateDeskStatusModel();
                    Assert.Equal(DeskStatus.offline, main.DeeskManager.DeskStatus);
                }
            });
        }

        [Fact]
        public async Task WithTheServiceOutOfReach_LoginSaysAnErrorOccurred()
        {
            await WithServer(async server =>
            {
                // The server is disposed before the program starts, so the login's request finds
                // the port closed.
                server.Dispose();
                using (var program = await TheProgram.Start())
                {
                    await LogIn(program.Main);
                    Assert.True(program.Windows.Has("Message " + Resources.ErrorAnErrorOccured));
                    Assert.False(program.Settings.DeeskUserLoggedIn);
                    Assert.Equal(DeskStatus.offline, program.Main.DeeskManager.DeskStatus);
                }
            });
        }

        /// <summary>
        /// RelayAsyncCommand reports back on the caller's synchronization context, as the WPF
        /// dispatcher's.
        /// </summary>
        private static void OnTheUiThread(ICommand command)
        {
            // Installs a plain SynchronizationContext only for Execute and then restores the
            // previous one, so later code in the test runs as before. Execute returns before the
            // command's work is done, which is why callers poll.
            var previous = SynchronizationContext.Current;
            SynchronizationContext.SetSynchronizationContext(new SynchronizationContext());
            command.Execute(null);
            SynchronizationContext.SetSynchronizationContext(previous);
        }

        private static Task LogIn(MainWindowViewModel main) => new LoginViewModel(main) { Email = Email }.Login(Password);

        /// <summary>
        /// Runs the test with the stand-in at a free port and the simulated black cable plugged in.
        /// </summary>
        private async Task WithServer(Func<DeeskServer.DeeskServer, Task> test)
        {
            // Port 0 lets the system choose a free port. The listener is stopped at once, so the
            // server can bind the port it read.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint) probe.LocalEndpoint).Port;
            probe.Stop();
            // Set before the program starts, so DeeskManager reads this URL.
            Environment.SetEnvironmentVariable(DeeskManager.ServerUrlVariableName, $"http://127.0.0.1:{port}/");
            var adapter = TheProgram.PlugBlackCable();
            box = adapter.ControlBox;
            try
            {
                using (var server = new DeeskServer.DeeskServer(port))
                {
                    server.AddUser(Instance, Email, Password);
                    server.Start();
                    await test(server);
                }
            }
            finally
            {
                // Runs even when the test fails, so the next tests in the collection start with no
                // variable set and no adapter plugged in.
                Environment.SetEnvironmentVariable(DeeskManager.ServerUrlVariableName, null);
                adapter.Unplug();
            }
        }
    }
}
