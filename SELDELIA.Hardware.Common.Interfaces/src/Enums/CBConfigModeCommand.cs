namespace SELDELIA.Hardware.Enums
{
    /// <summary>
    /// Command byte of a bus frame {0x01, command, length, moduleId, data...}; the layouts are
    /// written down at the top of StandConnectCc.
    /// </summary>
    public enum CBConfigModeCommand
    {
        None = 0,
        GetModuleVersion = 0x01,
        GetStandardData = 0x02,
        ManualSet = 0x03,
        ButtonState = 0x04,
        GetAdcValues = 0x05,
        GetDisplayData = 0x06,
        WriteDisplayParameters = 0x07,
        ReadMemoryPositions = 0x08,
        WriteMemoryPosition = 0x09,
        ReadParameter = 0x0A,
        WriteParameter = 0x0B,
        GetLifeData = 0x0C,
        GetHistoryEventCount = 0x0D,
        GetHistoryEvent = 0x0E,
        GetLastTravelData = 0x0F,
        ExecuteJob = 0x10,
        Reset = 0x11,
        SetPwm = 0x12,
        SetSerialNumber = 0x13,
        SetCalibration = 0x14,
        ReadCalibration = 0x15,
        EnterBootLoader = 0x16,
        GetBootLoaderInfo = 0x17,
        AllocateFlashMemory = 0x18,
        ClearFlashMemory = 0x19,
        WriteFlashMemory = 0x1A,
        MakeFirmwareRunnable = 0x1B,
        RunFirmware = 0x1C,
        ReleaseBootLoader = 0x1D,
        SetLowLevelBootLoader = 0x1E
    }
}
