/*
 * Add takes an index and a data byte; List exposes the resulting IControlBoxError entries.
 */
using System.Collections.Generic;

namespace SELDELIA.Hardware.Common.Interfaces
{
    public interface IControlBoxHistoryEventErrors
    {
        void Add(int index, byte data);

        List<IControlBoxError> List { get; }
    }
}
