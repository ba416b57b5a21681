/*
 * Despite its prefix this is a class; ErrorCode is typed as object, so readers must cast it.
 */
namespace SELDELIA.Hardware.Common.Interfaces
{
    public class IControlBoxError
    {
        private string Message { get; }
        public object ErrorCode { get; }
    }
}
