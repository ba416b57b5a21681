/*
 * Read-only flags grouped under IStandardData.SystemStatus1, covering referencing, movement and
 * last direction, blockage per motor, position limits, heat and motor cable state.
 */
namespace SELDELIA.Hardware.Common.Interfaces
{
    public interface ISystemStatus1
    {
        bool ReferencingRequired { get; }

        bool TableIsMoving { get; }

        bool LastMoveWasUp { get; }

        bool BlockadePowerMotor1 { get; }

        bool BlockadePowerMotor2 { get; }

        bool MaxPositionReachedOrExceeded { get; }

        bool MinPositionReachedOrExceeded { get; }

        bool ReferencingIsActive { get; }

        bool TableIsHot { get; }

        bool BlockageAveragingMotor1 { get; }

        bool BlockageAveragingMotor2 { get; }

        bool MotorCablePulled { get; }
    }
}
