/*
 * Wraps a reading together with a time offset. Every measurement property reads and writes through
 * to the wrapped instance, so setting a value here also changes the original reading; only
 * TimeReferenceInMillis is stored locally.
 */
using SELDELIA.Hardware.Common.Interfaces;

namespace SELDELIA.Hardware.UseCases.Entities
{

    public class AdcValuesWithTimeReference : IAdcValues
    {

        private readonly IAdcValues _adcValues;

        public AdcValuesWithTimeReference (double timeReferenceInMillis, IAdcValues adcValues)
        {
            TimeReferenceInMillis = timeReferenceInMillis;
            // The wrapped reading is not checked; if it is null, every pass-through property
            // throws a NullReferenceException.
            _adcValues = adcValues;
        }

        /// <summary>
        /// When CollectingAdcValuesUseCase creates an instance, this holds the milliseconds elapsed
        /// since its run started.
        /// </summary>
        public double TimeReferenceInMillis { get; set; }

        /// <summary>
        /// Read-only here, even though the measurement values can be set.
        /// </summary>
        public int ModuleId => _adcValues.ModuleId;

        public double StromMotor1
        {
            get => _adcValues.StromMotor1;
            set => _adcValues.StromMotor1 = value;
        }

        public double StromMotor2
        {
            get => _adcValues.StromMotor2;
            set => _adcValues.StromMotor2 = value;
        }

        public double DMSMotor1
        {
            get => _adcValues.DMSMotor1;
            set => _adcValues.DMSMotor1 = value;
        }

        public double DMSMotor2
        {
            get => _adcValues.DMSMotor2;
            set => _adcValues.DMSMotor2 = value;
        }

        public double DMSExtern
        {
            get => _adcValues.DMSExtern;
            set => _adcValues.DMSExtern = value;
        }

        public double UNetzteil
        {
            get => _adcValues.UNetzteil;
            set => _adcValues.UNetzteil = value;
        }

    }

}
