using System;

namespace SELDELIA.Hardware.Common.Interfaces
{
    /// <summary>
    /// Data of the control box's last travel, as StandControlC1LastTravelData decodes it.
    /// </summary>
    public interface IControlBoxLastTravelData
    {
        DateTime Timestamp { get; }
        int PositionMotor1 { get; }
        int PositionMotor2 { get; }
        double Runtime { get; }
        SELDELIA.Hardware.Enums.LTDMessages Message { get; }
        double AverageCurrentMotor1 { get; }
        double AverageCurrentMotor2 { get; }
        double MaximumCurrentMotor1 { get; }
        double MaximumCurrentMotor2 { get; }
        int HotCounter { get; }
    }
}
