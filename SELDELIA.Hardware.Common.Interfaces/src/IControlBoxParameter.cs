/*
 * An index and value pair, read by ReadParameter and written by WriteParameter; both members are
 * read-only.
 */
namespace SELDELIA.Hardware.Common.Interfaces
{
    public interface IControlBoxParameter
    {
        int Value { get; }

        int Index { get; }
    }
}
