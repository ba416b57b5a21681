namespace SELDELIA.Hardware.Enums
{
    /// <summary>
    /// How the module the adapter is flashing got into its boot loader.
    /// </summary>
    public enum ADBootloaderMode
    {
        Undefined = 0,
        BootLoader = 1,
        LowLevelBootLoader = 2
    }
}
