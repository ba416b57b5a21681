/*
 * Checks the platform functions the program reaches through `PlatformFetcher`: the platform
 * identity and folders, system information files, hot key text, autostart registry values, and
 * file writing and running. Every test takes a fresh platform object from `FetchPlatformUnique`.
 * Tests that touch the file system or the registry remove what they create in `finally` blocks, so
 * a failed assertion leaves nothing behind for the next run.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Microsoft.Win32;
using PCL2PlatformLibrary;
using PCL2PlatformWindows;
using Xunit;

namespace LiveStand.Tests.Platform
{
    /// <summary>
    /// The platform services as the program reaches them, through PlatformFetcher. Under Mono the
    /// registry is Mono's own in the user's home; the collection keeps the autostart values from
    /// other test classes that touch them.
    /// </summary>
    [Collection("Platform registry")]
    public class PlatformServicesTests
    {
        /// <summary>
        /// The current user's Run key, where the autostart value is expected to appear.
        /// </summary>
        private const string RunKey = @"SOFTWARE\Microsoft\Windows\CurrentVersion\Run";

        [Fact]
        public void FetchPlatformUnique_GivesAFreshWindowsPlatformEachRead()
        {
            var fetcher = new PlatformFetcher();
            var platform = fetcher.FetchPlatformUnique;

            Assert.IsType<BaseFunctionality>(platform);
            // Each read of `FetchPlatformUnique` builds a new object, so two reads are never the
            // same instance.
            Assert.NotSame(platform, fetcher.FetchPlatformUnique);
            Assert.Equal("Windows Desktop", platform.PlatformString);
            Assert.Equal(AppDomain.CurrentDomain.FriendlyName, platform.ApplicationName);
            Assert.Contains("SELDELIA", platform.UserSpecificAppDir);
            Assert.True(Directory.Exists(platform.UserSpecificAppDir));
        }

        [Fact]
        public void SystemInformation_WrittenTextReadsBack_MissingFileReadsEmpty()
        {
            var platform = new PlatformFetcher().FetchPlatformUnique;
            // A GUID in the name keeps each run on its own file, so reading before writing finds
            // no file and gives an empty string.
            var file = "test-" + Guid.NewGuid().ToString("N") + ".txt";
            try
            {
                Assert.Equal("", platform.ReadSystemInformation(file));
                platform.WriteSystemInformation("Module 1: 2.4", file);
                // WriteSystemInformation writes a line, so the text comes back with its line end.
                Assert.Equal("Module 1: 2.4" + Environment.NewLine, platform.ReadSystemInformation(file));
            }
            finally
            {
                // The file is looked up under `BaseFunctionality.SystemInformationPath`, because
                // the platform stores it there rather than in the working folder.
                File.Delete(Path.Combine(BaseFunctionality.SystemInformationPath, file));
            }
        }

        [Theory]
        [InlineData(6, 40, "Control + Shift + Down")]
        [InlineData(9, 34, "Alt + Windows + PageDown")]
        [InlineData(6, 999, "Control + Shift + 999")]
        public void GetHotKeyText_GivesReadableShortcut(int modifier, int key, string text)
        {
            // The third case shows that a key code with no name is written as its number.
            Assert.Equal(text, new PlatformFetcher().FetchPlatformUnique.GetHotKeyText(modifier, key));
        }

        [Fact]
        public void AutoStart_FollowsSetAutoStartEnabled_AndLeavesNoValue()
        {
            // Creating the Run key up front means `OpenSubKey` below finds it even in a fresh
            // registry. The empty using block only disposes the handle.
            using (Registry.CurrentUser.CreateSubKey(RunKey))
            {
            }

            var platform = new PlatformFetcher().FetchPlatformUnique;
            try
            {
                platform.SetAutoStartEnabled(true);
                Assert.True(platform.GetAutoStartEnabled());
                using (var run = Registry.CurrentUser.OpenSubKey(RunKey))
                {
                    // The stored command line ends with the quoted program path followed by the
                    // `/autostart` argument.
                    Assert.EndsWith("\" /autostart", (string)run.GetValue("LIVE.STAND-Autostart"));
                }

                platform.SetAutoStartEnabled(false);
                Assert.False(platform.GetAutoStartEnabled());
            }
            finally
            {
                // Autostart is disabled again even if an assertion failed.
                platform.SetAutoStartEnabled(false);
                using (var key = Registry.CurrentUser.OpenSubKey(@"Software\SELDELIA\LIVE.STAND\", true))
                {
                    // The stored `AutoStartEnabled` setting is also removed. `key?` covers a key
                    // that was never created, and `false` stops `DeleteValue` from throwing when
                    // the value is already gone.
                    key?.DeleteValue("AutoStartEnabled", false);
                }
            }
        }

        [Fact]
        public void WriteFile_IsFalseUnderMono_AsTheAccessControlCallIsNotSupported()
        {
            var platform = new PlatformFetcher().FetchPlatformUnique;
            var folder = Path.Combine(Path.GetTempPath(), "livestand-" + Guid.NewGuid().ToString("N"));
            var path = Path.Combine(folder, "update", "setup.exe");
            try
            {
                // The folder is made before DirectoryInfo.GetAccessControl, which Mono does not
                // support; the catch then turns that into false and the file is not written.
                Assert.False(platform.WriteFile(path, new byte[] { 1, 2, 3 }));
                // The folder exists but the file does not, which shows the failure came after the
                // folder was created.
                Assert.True(Directory.Exists(Path.GetDirectoryName(path)));
                Assert.False(File.Exists(path));
            }
            finally
            {
                // Deleting recursively removes the folder along with the `update` subfolder made
                // during the test.
                Directory.Delete(folder, true);
            }
        }

        [Fact]
        public void ExecuteFile_StartsTheFile_AndIsFalseOnABadPath()
        {
            var platform = new PlatformFetcher().FetchPlatformUnique;
            var folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "livestand-" + Guid.NewGuid().ToString("N"))).FullName;
            var script = Path.Combine(folder, "setup.sh");
            var marker = Path.Combine(folder, "ran");
            try
            {
                File.WriteAllText(script, "#!/bin/sh\ntouch '" + marker + "'\n");
                // The script has to be executable before it can be started, and `WaitForExit`
                // makes sure `chmod` has finished first.
                Process.Start("chmod", "+x '" + script + "'").WaitForExit();

                Assert.True(platform.ExecuteFile(script));
                // The started script runs on its own, so the test polls for its marker file for up
                // to 200 × 100 ms, which is 20 seconds.
                for (var i = 0; i < 200 && !File.Exists(marker); i++) Thread.Sleep(100);
                Assert.True(File.Exists(marker));
                // An empty path cannot be started, and `ExecuteFile` reports that as false rather
                // than throwing.
                Assert.False(platform.ExecuteFile(""));
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }
    }
}
