/*
 * Reads module versions from the adapter device and drives the table through manual-set sending,
 * entering config mode where the device needs it. GetAllModuleVersion first reads the HID module's
 * version outside config mode, then enters config mode and polls modules 1 to 14, pausing 250 ms
 * after each successful read, and finally releases config mode. ReceivedModuleVersions is an
 * observable counter raised once per loop step, so a bound view can follow progress.
 */
using MvvmHelpers;
using SELDELIA.Hardware.Common.Interfaces;
using Serilog;
using System;
using System.Threading.Tasks;

namespace SELDELIA.Hardware.UseCases.Common
{
    public class ConfigModeUseCases : ObservableObject, IConfigModeUseCases
    {
        private readonly IAdapterDevice _adapterDevice;

        public ConfigModeUseCases(IAdapterDevice adapterDevice)
        {
            _adapterDevice = adapterDevice ?? throw new ArgumentNullException(nameof(adapterDevice));
        }

        public ILogger Logger { get; set; }

        private int receivedModuleVersions;
        public int ReceivedModuleVersions
        {
            get => receivedModuleVersions;
            set { SetProperty(ref receivedModuleVersions, value); }
        }

        public async Task<IModuleVersion[]> GetAllModuleVersion()
        {
            // This writes the backing field directly, so the reset raises no change notification;
            // observers first see the counter change at the loop's first increment.
            receivedModuleVersions = 0;
            Logger?.ForContext(GetType()).Information("GetAllModuleVersion");

            // Config mode is released first so that the HID module read runs outside it.
            await _adapterDevice.ReleaseConfigMode(Logger);

            // Module i is stored at index i - 1. Index 8, which belongs to the skipped module 9,
            // holds the HID read instead; index 14 is not written by the loop, and a failed read
            // leaves its slot null.
            IModuleVersion[] moduleVersions = new IModuleVersion[15];

            IModuleVersion moduleVersion = await _adapterDevice.GetModuleVersionForHidModule(5);
            moduleVersions[8] = moduleVersion;

            await _adapterDevice.EnterConfigMode(Logger);

            for (int i = 1; i < 15; i++)
            {
                // The counter is incremented before the skip and before the read, so it reaches 14
                // even when module 9 is skipped or reads fail.
                ReceivedModuleVersions++;

                if (i == 9) continue;   // nicht von FE2 abfragen

                try
                {
                    moduleVersion = await _adapterDevice.GetModuleVersion(i);
                    moduleVersions[i - 1] = moduleVersion;

                    await Task.Delay(250);
                }
                catch
                {
                }
            }

            await _adapterDevice.ReleaseConfigMode(Logger);

            return moduleVersions;
        }

        public async void StartMovingTableUp()
        {
            Logger?.ForContext(GetType()).Information("StartMovingTableUp");
            await _adapterDevice.EnterConfigMode(Logger);
            // The device keeps sending until StopMovingTable is called. The down variant differs
            // only in the value passed.
            _adapterDevice.StartSendingManualSet(16);
        }

        public async void StartMovingTableDown()
        {
            Logger?.ForContext(GetType()).Information("StartMovingTableDown");
            await _adapterDevice.EnterConfigMode(Logger);
            _adapterDevice.StartSendingManualSet(32);
        }

        public void StopMovingTable()
        {
            // This does not release config mode, so the device stays in config mode after the
            // table stops.
            _adapterDevice.StopSendingManualSet();
        }
    }

}
