namespace SELDELIA.Hardware.Enums
{
    public enum CBConfigModeCommand
    {
        None = 0
    }
}
