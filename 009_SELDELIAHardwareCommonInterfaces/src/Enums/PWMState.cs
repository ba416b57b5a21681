namespace SELDELIA.Hardware.Enums
{
    public enum PWMState
    {
        OFF = 0
    }
}
