/*
 * Wraps one error code text for listing and printing; ToString turns a null message into an empty
 * string.
 */
using SELDELIA.Hardware.Common.Interfaces;

namespace SELDELIA.Hardware.Common.Entities
{
    public class ControlBoxError : IControlBoxError
    {
        public ControlBoxError(string message)
        {
            Message = message;
        }

        public string Message { get; }

        public override string ToString() => Message ?? "";
    }
}
