/*
 * Read-only version made of a letter, major, minor and build numbers, plus a build date.
 */
using System;

namespace SELDELIA.Hardware.Common.Interfaces
{
    public interface ISoftwareVersion
    {
        char Letter { get; }
        int Major { get; }
        int Minor { get; }
        int Build { get; }
        DateTime BuildDate { get; }
    }
}
