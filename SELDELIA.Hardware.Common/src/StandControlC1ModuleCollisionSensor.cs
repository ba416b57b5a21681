/*
 * A sensor module that takes IsCalibrating from its Data2 byte, which is true only while Data2 is
 * 0xFF. Assigning IsCalibrating goes to the base setter, which this getter does not read.
 */
namespace SELDELIA.Hardware.Common
{
    /// <summary>
    /// SELDELIA - STAND.GUARD (IDF)
    /// </summary>
    public class StandControlC1ModuleCollisionSensor:StandControlC1Module
    {
        private byte data2;

        public override bool IsCalibrating
        {
            get
            {
                return data2 == 0xFF;
            }
        }

        public byte Data2
        {
            get
            {
                return data2;
            }
            set
            {
                data2 = value;
            }
        }
    }
}
