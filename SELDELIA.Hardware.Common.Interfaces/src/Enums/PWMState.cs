namespace SELDELIA.Hardware.Enums
{
    /// <summary>
    /// Duty of a motor in percent, as SetPwm sends it.
    /// </summary>
    public enum PWMState
    {
        OFF = 0,
        LOW = 25,
        MEDIUM = 50,
        HIGH = 75,
        FULL = 100
    }
}
