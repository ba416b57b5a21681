/*
 * Per-module status listed in IAdapterDevice.ControlBoxModules, mirroring device-level Position,
 * IsReferencing, IsMoving, HasStopped and Errors; only IsCalibrating and Id are settable.
 */
using System.Collections.Generic;

namespace SELDELIA.Hardware.Common.Interfaces
{
    public interface IControlBoxModule
    {
        SELDELIA.Hardware.Enums.ModuleType Type { get; }

        int Position { get; }

        bool IsReferencing { get; }

        bool IsMoving { get; }

        bool HasStopped { get; }

        IEnumerable<IControlBoxError> Errors { get; }

        bool IsCalibrating { get; set; }

        int Id { get; set; }
    }
}
