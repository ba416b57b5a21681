/*
 * Holds one module's ADC readings as doubles, tagged by a read-only ModuleId while each reading
 * stays settable.
 */
namespace SELDELIA.Hardware.Common.Interfaces
{
    public interface IAdcValues
    {
        int ModuleId { get; }

        double StromMotor1 { get; set; }

        double StromMotor2 { get; set; }

        double DMSMotor1 { get; set; }

        double DMSMotor2 { get; set; }

        double DMSExtern { get; set; }

        double UNetzteil { get; set; }
    }
}
