/*
 * Describes a module in the control box, identified by its Type and Id. Equality and hashing use
 * only those two values, so a module's position and state flags play no part in matching. ToString
 * turns the type into a display name, and most types give an empty string. The state properties
 * are virtual so that subclasses can take their values from device data.
 */
using SELDELIA.Hardware.Common.Interfaces;
using SELDELIA.Hardware.Enums;
using System;
using System.Collections.Generic;

namespace SELDELIA.Hardware.Common
{
    public class StandControlC1Module : IEquatable<StandControlC1Module>, IControlBoxModule
    {
        public ModuleType Type { get; set; }

        public virtual int Position { get; set; }

        /// <summary>
        /// IsReferencing, IsMoving, HasStopped and Errors have no setter here. They stay false or
        /// null unless a subclass overrides them.
        /// </summary>
        public virtual bool IsReferencing { get; }

        public virtual bool IsMoving { get; }

        public virtual bool HasStopped { get; }

        public virtual IEnumerable<IControlBoxError> Errors { get; }

        public virtual bool IsCalibrating { get; set; }

        public virtual int Id { get; set; }

        public bool Equals(StandControlC1Module other)
        {
            if(other == null)
            {
                return false;
            }

            // Two modules with the same Type and Id are equal even if their Position or
            // IsCalibrating differ.
            return Type == other.Type && Id == other.Id;
        }

        public override string ToString()
        {
            // Only ControlBox1, DriveCapsule3, SensorModule1 and AdapterModule get a name. For
            // example, SensorModule1 with Id 2 gives "(2) SELDELIA STAND.GUARD", and every other
            // type gives "".
            switch (Type)
            {
                case ModuleType.Undefined:
                    return "";
                case ModuleType.ControlBox1:
                    return string.Format("({0:D}) SELDELIA STAND.CONTROL", Id);
                case ModuleType.DriveCapsule1:
                    return "";
                case ModuleType.DriveCapsule2:
                    return "";
                case ModuleType.DriveCapsule3:
                    return string.Format("({0:D}) SELDELIA STAND.MOVE", Id);
                case ModuleType.SensorModule1:
                    return string.Format("({0:D}) SELDELIA STAND.GUARD", Id);
                case ModuleType.AdapterModule:
                    return string.Format("({0:D}) SELDELIA STAND.CONNECT CC", Id);
                case ModuleType.Adapter_Module_Alt:
                    return "";
                case ModuleType.XXX1:
                    return "";
                case ModuleType.XXX2:
                    return "";
                case ModuleType.XXX3:
                    return "";
                case ModuleType.XXX4:
                    return "";
                case ModuleType.XXX5:
                    return "";
                case ModuleType.XXX6:
                    return "";
                case ModuleType.XXX7:
                    return "";
                case ModuleType.Unknown:
                    return "";
                default:
                    return "";
            }
        }

        public override bool Equals(object obj)
        {
            // If obj is null or not a module, the cast yields null, and the typed Equals returns
            // false.
            return this.Equals(obj as StandControlC1Module);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // The hash mixes only the fields that Equals compares, so equal modules always
                // hash alike. Unchecked lets the multiplication wrap. For example, a Type with
                // value 3 and Id 5 gives 3*397 = 1191, and 1191 ^ 5 = 1186.
                int hash = (int)Type;
                hash = (hash * 397) ^ Id;

                return hash;
            }
        }
    }
}
