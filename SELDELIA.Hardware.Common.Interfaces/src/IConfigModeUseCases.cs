/*
 * Groups calls that start moving the table up or down and stop it with an asynchronous fetch
 * returning an IModuleVersion array. The caller injects the Logger.
 */
using Serilog;
using System.Threading.Tasks;

namespace SELDELIA.Hardware.Common.Interfaces
{
    public interface IConfigModeUseCases
    {
        ILogger Logger { get; set; }

        int ReceivedModuleVersions { get; set; }

        Task<IModuleVersion[]> GetAllModuleVersion();

        void StartMovingTableUp();

        void StartMovingTableDown();

        void StopMovingTable();
    }
}
