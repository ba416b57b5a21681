namespace SELDELIA.Hardware.Enums
{
    /// <summary>
    /// Module kind as SerialNumber.Type decodes it from 4 bits of the serial number.
    /// </summary>
    public enum ModuleType
    {
        Undefined = 0,
        ControlBox1 = 1,
        DriveCapsule1 = 2,
        DriveCapsule2 = 3,
        DriveCapsule3 = 4,
        SensorModule1 = 5,
        AdapterModule = 6,
        Adapter_Module_Alt = 7,
        XXX1 = 8,
        XXX2 = 9,
        XXX3 = 10,
        XXX4 = 11,
        XXX5 = 12,
        XXX6 = 13,
        XXX7 = 14,
        Unknown = 15
    }
}
