namespace SELDELIA.Hardware.Enums
{
    public enum ADBootloaderMode
    {
        Undefined = 0
    }
}
