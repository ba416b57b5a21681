/*
 * Second status flag group from IStandardData, holding button blockade and command contradiction.
 */
namespace SELDELIA.Hardware.Common.Interfaces
{
    public interface ISystemStatus2
    {
        bool ButtonBlockade { get; }

        bool CommandContradiction { get; }
    }
}
