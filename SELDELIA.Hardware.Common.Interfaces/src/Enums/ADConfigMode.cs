namespace SELDELIA.Hardware.Enums
{
    /// <summary>
    /// Mode byte of the adapter's configuration report {0x0A, 0x02, mode, 0x00}.
    /// </summary>
    public enum ADConfigMode : byte
    {
        Undefined = 0,
        ConfigMode = 1
    }
}
