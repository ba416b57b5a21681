/*
 * Collects error codes decoded from the status bytes of a history event into a list of
 * ControlBoxError entries. Each Add call maps the set bits of one byte to fixed code texts, chosen
 * by the byte's index (2, 3 or 4), and appends them from the lowest bit upward. Repeated calls
 * accumulate, and duplicate codes are not filtered. ToString joins the collected codes with
 * commas, or prints three dashes when none were found.
 */
using System.Collections.Generic;
using SELDELIA.Hardware.Common.Interfaces;

namespace SELDELIA.Hardware.Common.Entities
{
    /// <summary>
    ///     Implementation of IControlBoxHistoryEventErrors
    /// </summary>
    public sealed class ControlBoxHistoryEventErrors : IControlBoxHistoryEventErrors
    {
        public void Add(int index, byte data)
        {
            // A zero byte adds nothing, and any index other than 2, 3 or 4 also adds nothing
            // because the switch has no default branch.
            if (data == 0) return;

            switch (index)
            {
                case 2:
                    // Bit 0x04 has no code for index 2; e.g. data 0x09 adds C34 and then 2x08.
                    if ((data & 0x01) == 0x01) List.Add(new ControlBoxError("C34"));

                    if ((data & 0x02) == 0x02) List.Add(new ControlBoxError("C35"));

                    if ((data & 0x08) == 0x08) List.Add(new ControlBoxError("2x08"));

                    if ((data & 0x10) == 0x10) List.Add(new ControlBoxError("2x10"));

                    if ((data & 0x20) == 0x20) List.Add(new ControlBoxError("2x20"));

                    if ((data & 0x40) == 0x40) List.Add(new ControlBoxError("2x40"));

                    if ((data & 0x80) == 0x80) List.Add(new ControlBoxError("2x80"));
                    break;
                case 3:
                    if ((data & 0x01) == 0x01) List.Add(new ControlBoxError("C30"));

                    if ((data & 0x02) == 0x02) List.Add(new ControlBoxError("C31"));

                    if ((data & 0x04) == 0x04) List.Add(new ControlBoxError("C71"));

                    if ((data & 0x08) == 0x08) List.Add(new ControlBoxError("C72"));

                    if ((data & 0x10) == 0x10) List.Add(new ControlBoxError("3x10"));

                    if ((data & 0x20) == 0x20) List.Add(new ControlBoxError("3x20"));

                    if ((data & 0x40) == 0x40) List.Add(new ControlBoxError("3x40"));

                    if ((data & 0x80) == 0x80) List.Add(new ControlBoxError("C27"));
                    break;
                case 4:
                    if ((data & 0x01) == 0x01) List.Add(new ControlBoxError("C61"));

                    if ((data & 0x02) == 0x02) List.Add(new ControlBoxError("C01"));

                    if ((data & 0x04) == 0x04) List.Add(new ControlBoxError("C02"));

                    if ((data & 0x08) == 0x08) List.Add(new ControlBoxError("C82"));

                    if ((data & 0x10) == 0x10) List.Add(new ControlBoxError("C81"));

                    if ((data & 0x20) == 0x20) List.Add(new ControlBoxError("C15"));

                    if ((data & 0x40) == 0x40) List.Add(new ControlBoxError("4x40"));

                    if ((data & 0x80) == 0x80) List.Add(new ControlBoxError("4x80"));
                    break;
            }
        }

        public override string ToString()
        {
            // Each entry prints through ControlBoxError.ToString, so two codes appear as "C30,
            // C27".
            return List.Count == 0 ? "---" : string.Join(", ", List);
        }

        public List<IControlBoxError> List { get; } = new List<IControlBoxError>();
    }
}
