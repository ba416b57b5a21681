/*
 * Polls the adapter device for ADC readings every 200 ms while running, and stores each accepted
 * reading with the milliseconds elapsed since Start. Start enters config mode, clears the stored
 * list, records the start time and then enables the timer. Stop disables the timer first and then
 * releases config mode. On each tick the device is asked to fetch values; on success, its current
 * AdcValues go to AddAdcValues, which filters them by CollectPredicate and the running state. The
 * list is shared between timer threads and callers, so every access locks on it.
 */
using SELDELIA.Hardware.Common.Interfaces;
using SELDELIA.Hardware.UseCases.Common;
using SELDELIA.Hardware.UseCases.Entities;
using Serilog;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Timers;

namespace SELDELIA.Hardware.UseCases.Collecting
{

    public class CollectingAdcValuesUseCase : ICollectingUseCase
    {

        private readonly IAdapterDevice _adapterDevice;
        private readonly List<IAdcValues> _adcValuesList;
        private readonly Timer _collectTimer;

        /// <summary>
        /// Filter run on each fetched reading before it is stored. The default accepts everything,
        /// and a rejected reading is dropped rather than kept for later.
        /// </summary>
        public Predicate<IAdcValues> CollectPredicate { get; set; } = values => true;

        public CollectingAdcValuesUseCase (IAdapterDevice adapterDevice)
        {
            _adapterDevice = adapterDevice ?? throw new ArgumentNullException(nameof(adapterDevice));
            _adcValuesList = new List<IAdcValues>();
            // The timer starts disabled so that no tick fires before Start has entered config
            // mode. At 200 ms, that is about five polls a second.
            _collectTimer = new Timer()
            {
                Enabled = false,
                Interval = 200,
            };
            _collectTimer.Elapsed += async (object sender, ElapsedEventArgs args) =>
            {
                // A failed fetch skips only this tick, and the next tick tries again.
                if (!await _adapterDevice.GetAdcValues())
                {
                    return;
                }
                AddAdcValues(_adapterDevice.AdcValues);
            };
        }

        public DateTime StartDate { get; set; }

        public bool IsRunning => _collectTimer.Enabled;

        public ILogger Logger { get; set; }

        public async void Start()
        {
            Logger?.ForContext(GetType()).Information("Start");
            await _adapterDevice.EnterConfigMode(Logger);
            // Clearing the list before setting StartDate and enabling the timer means a new run
            // holds only its own readings.
            lock (_adcValuesList) _adcValuesList.Clear();
            StartDate = DateTime.Now;
            _collectTimer.Enabled = true;
        }

        public async void Stop()
        {
            Logger?.ForContext(GetType()).Information("Stop");
            _collectTimer.Enabled = false;
            await _adapterDevice.ReleaseConfigMode(Logger);
        }

        public IList GetResult()
        {
            Logger?.ForContext(GetType()).Information("GetResult");
            // Returns a copy, as timer ticks on other threads go on adding to the list.
            lock (_adcValuesList) return new List<IAdcValues>(_adcValuesList);
        }

        private void AddAdcValues (IAdcValues adcValues)
        {
            bool measure = CollectPredicate(adcValues);
            // Checking IsRunning here drops a reading whose fetch finished after Stop disabled the
            // timer. The predicate is still evaluated in that case.
            if (!IsRunning || !measure)
            {
                return;
            }
            // For example, a reading accepted 1.5 s after Start is stored with 1500.
            double timeReferenceInMillis = DateTime.Now.Subtract(StartDate).TotalMilliseconds;
            lock (_adcValuesList) _adcValuesList.Add(new AdcValuesWithTimeReference(timeReferenceInMillis, adcValues));
        }

    }

}
