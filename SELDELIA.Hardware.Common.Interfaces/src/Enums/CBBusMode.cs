namespace SELDELIA.Hardware.Enums
{
    /// <summary>
    /// Bus role the control box reports in its answer to the wake report.
    /// </summary>
    public enum CBBusMode
    {
        Undefined = 0,
        Master = 1,
        Slave = 2
    }
}
