/*
 * Returned by GetModuleVersion and GetAllModuleVersion, pairing a module Id and project with
 * serial number and software version.
 */
namespace SELDELIA.Hardware.Common.Interfaces
{
    public interface IModuleVersion
    {
        int Id { get; }

        ISerialNumber SerialNumber { get; }

        ISoftwareVersion SoftwareVersion { get; }

        string Project { get; }
    }
}
