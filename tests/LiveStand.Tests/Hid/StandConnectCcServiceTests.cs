/*
 * Runs the config mode and boot loader services of the HID device against SimulatedDesk, with each
 * fact plugging its own desk and disposing it at the end. Firmware builds a 64-byte image as Intel
 * HEX text in memory. The flash fact goes through the boot loader steps in order: config mode,
 * enter the loader, read its info, allocate, clear, write, make runnable, run and release. It then
 * reads the module version back. The other facts cover serial number, calibration, PWM drive,
 * error clearing, reset, the low-level boot loader and raw HID configuration.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using SELDELIA.Hardware.Common;
using SELDELIA.Hardware.Common.Entities;
using SELDELIA.Hardware.Enums;
using SELDELIA.Hardware.UseCases.Common;
using SELDELIA.Utilities;
using Xunit;

namespace LiveStand.Tests.Hid
{
    [Collection("SimulatedStandConnect")]
    public class StandConnectCcServiceTests
    {
        /// <summary>
        /// A 64-byte PIC32 image at 0x2800: size 64, 16 EEPROM bytes, version V 2.1 build 5,
        /// project DESK between the markers, then code; as Intel HEX lines of 16 bytes.
        /// </summary>
        private static FirmwarePic3264K Firmware()
        {
            // 9 header bytes, the 12-byte marker and 43 code bytes make the 64 bytes that the size
            // field names.
            var image = new byte[] { 64, 0, 0, 0, 16, 0, (byte)'V', 0x21, 5 }
                .Concat(Encoding.ASCII.GetBytes("<<<:DESK:>>>"))
                .Concat(Enumerable.Range(0, 43).Select(i => (byte)(0x80 + i))).ToArray();
            var hex = new StringBuilder();
            // 64 bytes give four data records of 16 bytes each.
            for (int offset = 0; offset < image.Length; offset += 16)
            {
                // Each record holds a byte count of 16, the address high and low bytes, and record
                // type 0 for data. Offset 16 gives address 0x2810, that is 0x28 and 0x10; the low
                // byte comes from the offset alone because 0x2800 ends in zero.
                var record = new byte[] { 16, (byte)((0x2800 + offset) >> 8), (byte)offset, 0 }.Concat(image.Skip(offset).Take(16)).ToList();
                // The Intel HEX checksum is the two's complement of the byte sum, so each record
                // sums to 0 modulo 256.
                record.Add((byte)-record.Sum(b => b));
                // BitConverter gives uppercase hex pairs joined by dashes, which are removed.
                hex.AppendLine(":" + BitConverter.ToString(record.ToArray()).Replace("-", ""));
            }
            // The end-of-file record.
            hex.AppendLine(":00000001FF");
            return new FirmwarePic3264K(new MemoryStream(Encoding.ASCII.GetBytes(hex.ToString())));
        }

        [Fact]
        public async Task FlashFirmware_ModuleReportsTheNewVersionAndRefusesAWrongCrc()
        {
            var firmware = Firmware();
            // The 'V' and 0x21 header bytes read as "V 2.1".
            Assert.Equal("V 2.1", firmware.Version);
            using (var desk = await SimulatedDesk.Plug())
            {
                var device = desk.Device;
                await device.EnterConfigMode();
                Assert.True(await device.EnterBootLoader(1));
                Assert.True(device.BootLoaderIsAlive && !device.FirmwareRunning);
                Assert.Equal(1, device.InBootLoaderModuleId);
                Assert.Equal(ADBootloaderMode.BootLoader, device.BootLoaderMode);

                var info = await device.GetBootLoaderInfo();
                // The start address ends in the image's 0x2800, and 32 bytes per block split the
                // 64 bytes into two blocks.
                Assert.Equal(0x1D002800, info.StartMemoryAddress);
                Assert.Equal(32, info.BytesPerBlock);
                Assert.Equal(ModuleType.ControlBox1, info.Type);
                Assert.Equal(info.SerialNumber, device.InBootLoaderModuleSerialNumber);

                Assert.True(await device.AllocateFlashMemory(firmware.MemoryAllocationBits));
                Assert.True(device.FlashMemoryAllocated);
                Assert.True(await device.ClearFlashMemory(2000));
                Assert.True(device.FlashMemoryCleared);
                Assert.True(await device.WriteFlashMemoryAddress(info.StartMemoryAddress, firmware, info.BytesPerBlock, 500, 0));
                // After the write, the address has advanced by the 64 bytes written.
                Assert.Equal(info.StartMemoryAddress + 64, device.FlashMemoryAddress);
                // Raw is indexed by address, so the box's flash matches the bytes at 0x2800.
                Assert.Equal(firmware.Raw.Skip(0x2800).Take(64), desk.Box.Flash);

                // A wrong CRC is refused by both steps; the right one then passes, with
                // MakeFirmwareRunnable before RunFirmware.
                Assert.False(await device.MakeFirmwareRunnable(firmware.CRC + 1, 1000));
                Assert.False(await device.RunFirmware(firmware.CRC + 1, 1000));
                Assert.True(await device.MakeFirmwareRunnable(firmware.CRC, 1000));
                Assert.True(await device.RunFirmware(firmware.CRC, 1000));
                Assert.True(device.FirmwareRunning);
                Assert.True(await device.ReleaseBootLoader());
                Assert.False(device.BootLoaderIsAlive);
                Assert.Null(device.InBootLoaderModuleId);

                var version = await device.GetModuleVersion(1);
                Assert.Equal("DESK", version.Project);
                // 0x21 reads as major 2 and minor 1, and the header's 5 is the build.
                Assert.Equal(new[] { 2, 1, 5 }, new[] { version.SoftwareVersion.Major, version.SoftwareVersion.Minor, version.SoftwareVersion.Build });
                Assert.Equal(10, (await device.GetModuleVersionForHidModule()).Id);
            }
        }

        [Fact]
        public async Task SetSerialNumber_IsReadBackInTheModuleVersion()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                var serialNumber = General.GenerateSerialNumber(1, 0, 3, new DateTime(2025, 3, 4, 10, 20, 30));
                Assert.True(await desk.Device.WakeControlBox());
                // Outside config mode SetSerialNumber returns false, even with the box awake.
                Assert.False(await desk.Device.SetSerialNumber(serialNumber));

                await desk.Device.EnterConfigMode();
                Assert.True(await desk.Device.SetSerialNumber(serialNumber));
                Assert.True(desk.Device.WroteSerialNumberSuccessful);
                var version = await desk.Device.GetModuleVersion(1);
                // The serial number reads back as lowercase hex of its bytes with no separators,
                // together with the build date passed in.
                Assert.Equal(BitConverter.ToString(serialNumber).Replace("-", "").ToLower(), version.SerialNumber.SerialNumberString);
                Assert.Equal(new DateTime(2025, 3, 4, 10, 20, 30), version.SerialNumber.BuildDate);
            }
        }

        [Fact]
        public async Task SetCalibration_IsReadBack()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                await desk.Device.EnterConfigMode();
                Assert.True(await desk.Device.SetCalibration(1234, 1240, 2950));
                Assert.True(await desk.Device.ReadCalibration());
                Assert.True(desk.Device.ResponseOnLastCalibrationRequest);
                // The three values come back in the order they were set: M1, M2, then U.
                Assert.Equal(new[] { 1234, 1240, 2950 }, new[] { desk.Device.CalibrationValueM1, desk.Device.CalibrationValueM2, desk.Device.CalibrationValueU });
            }
        }

        [Fact]
        public async Task SetPwm_DrivesTheMotorUpAndDownAndOffStops()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                await desk.Device.EnterConfigMode();
                int start = desk.Box.Position;
                // Arguments 1, 0 and HIGH raise the position; 1, 1 and 50 below lower it.
                Assert.True(await desk.Device.SetPwm(1, 0, PWMState.HIGH));
                await SimulatedDesk.Until(() => desk.Box.Position > start + 1000);
                Assert.True(await desk.Device.SetPwm(1, 1, 50));
                await SimulatedDesk.Until(() => desk.Box.Direction < 0);
                int falling = desk.Box.Position;
                await SimulatedDesk.Until(() => desk.Box.Position < falling - 500);
                // After OFF, two standard-data reads 200 ms apart return the same position.
                Assert.True(await desk.Device.SetPwm(1, 0, PWMState.OFF));
                int stopped = await desk.ReadPosition();
                await Task.Delay(200);
                Assert.Equal(stopped, await desk.ReadPosition());
            }
        }

        [Fact]
        public async Task ExecuteJobClearsTheBoxErrorsAndClearForgetsTheAnswers()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                // Set before config mode; the first standard-data read reports it as C34.
                desk.Box.Error1 = 0x01;
                await desk.Device.EnterConfigMode();
                await desk.ReadPosition();
                Assert.Equal("C34", desk.Device.Errors.Single().ToString());
                // Clear only forgets the answers already received; the box still holds the error
                // until the ClearErrors job.
                desk.Device.Clear();
                Assert.Empty(desk.Device.Errors);

                desk.Device.ExecuteJob(CBJob.ClearErrors);
                // ExecuteJob is not awaited, so the acknowledgement of 0 for ExecuteJob is polled
                // before reading again.
                await SimulatedDesk.Until(() => desk.Device.Ack == 0 && desk.Device.AckCommand == CBConfigModeCommand.ExecuteJob);
                await desk.ReadPosition();
                Assert.Empty(desk.Device.Errors);
            }
        }

        [Fact]
        public async Task ResetControlBoxWaitsForTheBoxAndDoResetDropsConfigMode()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                await desk.Device.EnterConfigMode();
                // ResetControlBox returns true once the box is awake again.
                Assert.True(await desk.Device.ResetControlBox());
                Assert.True(desk.Box.IsAwake);

                // DoReset is not awaited, so the adapter's config state is polled until it drops
                // to 0.
                desk.Device.DoReset();
                await SimulatedDesk.Until(() => desk.Adapter.ConfigState == 0);
                Assert.Equal(0, desk.Device.ConfigMode);
                Assert.False(desk.Device.RunConfigMode);
            }
        }

        [Fact]
        public async Task SetLowLevelBootLoader_ThenRelease()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                await desk.Device.EnterConfigMode();
                Assert.True(await desk.Device.SetLowLevelBootLoader(1));
                Assert.True(desk.Box.InBootLoader && desk.Device.BootLoaderIsAlive);
                Assert.Equal(ADBootloaderMode.LowLevelBootLoader, desk.Device.BootLoaderMode);
                // In the low-level boot loader, WriteMemoryPosition returns -1.
                Assert.Equal(-1, await desk.Device.WriteMemoryPosition(100, 0));

                Assert.True(await desk.Device.ReleaseBootLoader());
                Assert.False(desk.Box.InBootLoader);
                // Releasing the low-level loader sets the mode back to Undefined.
                Assert.Equal(ADBootloaderMode.Undefined, desk.Device.BootLoaderMode);
            }
        }

        [Fact]
        public async Task SetHidConfiguration_RawModeWithItsExpectedAnswer()
        {
            using (var desk = await SimulatedDesk.Plug())
            {
                Assert.True(await desk.Device.WakeControlBox());
                // 1 and 27 enter config mode. With 7, 27 and 2 the call returns false and the
                // adapter stays in state 27. 0 and 0 leave config mode.
                Assert.True(await desk.Device.SetHidConfiguration(1, 27));
                Assert.True(desk.Device.RunConfigMode);
                Assert.False(await desk.Device.SetHidConfiguration(7, 27, 2));
                Assert.Equal(27, desk.Adapter.ConfigState);
                Assert.True(await desk.Device.SetHidConfiguration((byte)0, (byte)0));
                Assert.False(desk.Device.RunConfigMode);
            }
        }
    }
}
