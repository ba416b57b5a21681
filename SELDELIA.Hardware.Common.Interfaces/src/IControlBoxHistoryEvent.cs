/*
 * Read-only record of one event, returned in arrays by GetControlBoxHistoryEvents. It holds a
 * number, time fields, position, direction, moves, measured values and decoded errors.
 */
namespace SELDELIA.Hardware.Common.Interfaces
{
    public interface IControlBoxHistoryEvent
    {
        int Number { get; }

        int Timestamp { get; }

        int Days { get; }

        int Hours { get; }

        int Minutes { get; }

        int Seconds { get; }

        int Position { get; }

        bool MovesUp { get; }

        int Moves { get; }

        double UBat { get; }

        double IMotor1 { get; }

        double IMotor2 { get; }

        IControlBoxHistoryEventErrors ControlBoxErrors { get; }
    }
}
