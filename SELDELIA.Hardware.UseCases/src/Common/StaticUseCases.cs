/*
 * Extension methods that switch the adapter device into and out of config mode, throwing a plain
 * Exception when the device reports failure.
 */
using SELDELIA.Hardware.Common.Interfaces;
using SELDELIA.Hardware.Enums;
using Serilog;
using System;
using System.Threading.Tasks;

namespace SELDELIA.Hardware.UseCases.Common
{

    public static class StaticUseCases
    {

        public static async Task EnterConfigMode(this IAdapterDevice adapterDevice, ILogger logger = null)
        {
            logger?.Information("EnterConfigMode");

            // If ConfigMode already reads 27, nothing is sent, so repeated calls cost nothing.
            // Otherwise the control box must be woken before the HID configuration is set, and
            // either failure throws.
            if (adapterDevice.ConfigMode != 27)
            {
                if (!await adapterDevice.WakeControlBox(5))
                {
                    throw new Exception("Could not wake up control box.");
                }

                if (!await adapterDevice.SetHidConfiguration(ADConfigMode.ConfigMode))
                {
                    throw new Exception("Could not enter config mode.");
                }
            }
        }

        public static async Task ReleaseConfigMode(this IAdapterDevice adapterDevice, ILogger logger = null)
        {
            logger?.Information("ReleaseConfigMode");

            // The release is sent whatever the current ConfigMode is, so it also runs when config
            // mode was never entered.
            if (!await adapterDevice.SetHidConfiguration(ADConfigMode.Undefined))  // Release Config
            {
                throw new Exception("Could not release config mode.");
            }
        }

    }

}
