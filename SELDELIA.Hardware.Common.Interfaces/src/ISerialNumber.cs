/*
 * Read-only serial number string plus its type, subtype, build date and testing station fields.
 */
using System;

namespace SELDELIA.Hardware.Common.Interfaces
{
    public interface ISerialNumber
    {
        string SerialNumberString { get; }
        int Type { get; }
        int SubType { get; }
        DateTime BuildDate { get; }
        int TestingStation { get; }
    }
}
