namespace SELDELIA.Hardware.Enums
{
    /// <summary>
    /// Message code of the last travel data (StandControlC1LastTravelData).
    /// </summary>
    public enum LTDMessages
    {
        None = 0
    }
}
