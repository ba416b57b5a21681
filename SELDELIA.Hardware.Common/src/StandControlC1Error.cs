/*
 * Wraps one C-code of the box as an IControlBoxError. ToString gives the enum member's name
 * itself, such as "C21".
 */
using SELDELIA.Hardware.Common.Interfaces;

namespace SELDELIA.Hardware.Common
{
    /// <summary>
    /// Error of the STAND.CONTROL C1, named by its C-code as the box's manual lists it.
    /// </summary>
    public class StandControlC1Error : IControlBoxError
    {
        /// <summary>
        /// Members have no explicit values, so they number 0 to 23 in the order listed; adding one
        /// in between shifts the numbers of all those after it.
        /// </summary>
        public enum StandControlC1ErrorCode
        {
            C01,
            C02,
            C11,
            C12,
            C15,
            C21,
            C22,
            C26,
            C27,
            C30,
            C31,
            C34,
            C35,
            C38,
            C39,
            C40,
            C51,
            C52,
            C53,
            C61,
            C71,
            C72,
            C81,
            C82
        }

        public StandControlC1Error(StandControlC1ErrorCode errorCode)
        {
            ErrorCode = errorCode;
        }

        public new StandControlC1ErrorCode ErrorCode { get; }

        public override string ToString() => ErrorCode.ToString();
    }
}
