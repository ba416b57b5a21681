/*
 * Reads the button-blockade and command-contradiction flags from bits 0x08 and 0x10 of the first
 * status byte.
 */
using SELDELIA.Hardware.Common.Interfaces;

namespace SELDELIA.Hardware.Common.Entities
{
    public class SystemStatus2 : ISystemStatus2
    {
        public SystemStatus2(byte byte1, byte byte2)
        {
            ButtonBlockade = (byte1 & 0x08) == 0x08;
            CommandContradiction = (byte1 & 0x10) == 0x10;
        }

        public bool ButtonBlockade { get; }

        public bool CommandContradiction { get; }
    }
}
