namespace SELDELIA.Hardware.Enums
{
    public enum CBBusMode
    {
        Undefined = 0
    }
}
