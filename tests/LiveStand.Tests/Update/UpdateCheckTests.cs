using System;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using LiveStand.Tests.ViewModels;
using PCL2PlatformLibrary;
using Xunit;
using Resources = Live.Stand.ViewModel.Resources.Resources;

namespace LiveStand.Tests.Update
{
    /// <summary>
    /// MainWindowViewModel.CheckForUpdate against the update server stand-in at Resources.UpdateURL.
    /// The stand-in's certificate is test data written to ./Resources/seldelia.crt, where
    /// GetVerifiedFile reads it.
    /// </summary>
    [Collection("SimulatedStandConnect")]
    public class UpdateCheckTests
    {
        private const string Installer = "LiveStandSetup.cmd";

        /// <summary>
        /// Under Mono WriteFile cannot set the folder's permissions, so the verified installer is
        /// not written there.
        /// </summary>
        private static readonly bool IsMono = Type.GetType("Mono.Runtime") != null;

        [Fact]
        public async Task TheRunningVersion_IsNoUpdate()
        {
            await CheckForUpdate((program, server) => server.Requests.Count == 1 && !program.Windows.Has("OkCancel " + Resources.StringDownloadNewVersion),
                version => version);
        }

        [Fact]
        public async Task ANewerVersion_IsDownloadedVerifiedWrittenAndStarted()
        {
            await CheckForUpdate((program, server) =>
            {
                Assert.True(program.Windows.Has("OkCancel " + Resources.StringDownloadNewVersion));
                Assert.Equal(new[] { "/live.stand/versions.json", "/live.stand/" + Installer, "/live.stand/" + Installer + ".sig" }, server.Requests);
                if (!IsMono)
                    return File.Exists(Marker) && !program.Windows.Has("Message " + Resources.StringDownloadError);

                if (!program.Windows.Has("Message " + Resources.StringDownloadError))
                    return false;

                // As far as Mono goes: the installer comes back verified by its signature's bytes.
                var file = new Uri(new Uri(Resources.UpdateURL), Installer).AbsoluteUri;
                Assert.Equal(InstallerBytes, new PlatformFetcher().FetchPlatformUnique.GetVerifiedFile(file, file + ".sig", null).Result);
                return true;
            });
        }

        [Fact]
        public async Task ATamperedInstaller_IsRefused()
        {
            await CheckForUpdate((program, server) => program.Windows.Has("Message " + Resources.StringDownloadError) && !File.Exists(Marker),
                tamper: true);
        }

        private static string Marker => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SELDELIA", "installed.txt");

        /// <summary>
        /// A harmless installer: it leaves a file beside itself.
        /// </summary>
        private static byte[] InstallerBytes => Encoding.ASCII.GetBytes("@echo off\r\necho installed> \"%~dp0installed.txt\"\r\n");

        /// <summary>
        /// Serves a newer version (or the one the version function gives), runs the update check
        /// and waits until the outcome holds.
        /// </summary>
        private static async Task CheckForUpdate(Func<TheProgram, UpdateServer.UpdateServer, bool> outcome,
            Func<Version, Version> version = null, bool tamper = false)
        {
            File.Delete(Marker);
            using (var program = await TheProgram.Start(waitForConnection: false, withComPort: false))
            {
                var running = program.Windows.Version;
                using (var server = new UpdateServer.UpdateServer(Resources.UpdateURL,
                           version?.Invoke(running) ?? new Version(running.Major, running.Minor + 1), Installer, InstallerBytes))
                {
                    Directory.CreateDirectory("Resources");
                    File.WriteAllBytes(Path.Combine("Resources", "seldelia.crt"), server.Certificate);
                    if (tamper)
                        server.TamperInstaller();
                    server.Start();
                    await program.Main.CheckForUpdate();
                    await TheProgram.Until(() => outcome(program, server));
                }
            }
        }
    }
}
