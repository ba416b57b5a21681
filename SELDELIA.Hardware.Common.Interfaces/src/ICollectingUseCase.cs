/*
 * Start and Stop bracket a run reported by IsRunning. CollectPredicate filters IAdcValues, and
 * GetResult returns an untyped IList whose items callers must cast.
 */
using Serilog;
using System;
using System.Collections;

namespace SELDELIA.Hardware.Common.Interfaces
{
    public interface ICollectingUseCase
    {
        bool IsRunning { get; }

        ILogger Logger { get; set; }

        Predicate<IAdcValues> CollectPredicate { get; set; }

        void Start();

        void Stop();

        IList GetResult();
    }
}
