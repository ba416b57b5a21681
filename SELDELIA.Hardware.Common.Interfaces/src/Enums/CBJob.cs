namespace SELDELIA.Hardware.Enums
{
    /// <summary>
    /// Job the control box runs on CBConfigModeCommand.ExecuteJob.
    /// </summary>
    public enum CBJob
    {
        None = 0,
        ClearErrors = 1,
        ClearEventHistory = 2,
        ReferenceRun = 3
    }
}
