/*
 * Read-only per-module snapshot held in IAdapterDevice.StandardData. It holds PWM, position and
 * pulse width for each motor, button values, stop tick counts, two status groups, HotCounter and a
 * Digital flag.
 */
namespace SELDELIA.Hardware.Common.Interfaces
{
    public interface IStandardData
    {
        int ModuleId { get; }

        int PwmMotor1 { get; }

        int PwmMotor2 { get; }

        int PositionMotor1 { get; }

        int PositionMotor2 { get; }

        int PulseWidthMotor1 { get; }

        int PulseWidthMotor2 { get; }

        int ButtonUp { get; }

        int ButtonDown { get; }

        ISystemStatus1 SystemStatus1 { get; }

        int StopUpTicks { get; }

        int StopDownTicks { get; }

        ISystemStatus2 SystemStatus2 { get; }

        int HotCounter { get; }

        bool Digital { get; }
    }
}
