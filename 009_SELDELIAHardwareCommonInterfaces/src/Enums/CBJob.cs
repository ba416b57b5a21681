namespace SELDELIA.Hardware.Enums
{
    public enum CBJob
    {
        None = 0
    }
}
