/*
 * Read-only figures returned by GetControlBoxLifeData. They include time fields split into days,
 * hours, minutes and seconds, move counts per direction, and maximum power values for each motor
 * and direction.
 */
namespace SELDELIA.Hardware.Common.Interfaces
{
    public interface IControlBoxLifeData
    {
        int TimeUnderVoltage { get; }
        int Days { get; }
        int Hours { get; }
        int Minutes { get; }
        int Seconds { get; }
        int TimeInMove { get; }
        int MovesUpwards { get; }
        int MovesDownwards { get; }
        double MaximumPowerConsumptionWhileMovingUpwardsOfMotor1 { get; }
        double MaximumPowerConsumptionWhileMovingUpwardsOfMotor2 { get; }
        double MaximumPowerConsumptionWhileMovingDownwardsOfMotor1 { get; }
        double MaximumPowerConsumptionWhileMovingDownwardsOfMotor2 { get; }
    }
}
