using System.Collections.Generic;
using System.ComponentModel;
using System.Threading.Tasks;

namespace Live.Stand.Hardware.Devices.Interfaces {
    /// <summary>
    /// One adapter cable and the control box behind it, as the program's view models drive it.
    /// Heights come in three forms: inch (what the program stores), the box's display unit (cm or
    /// inch, see IsUnitCm) and the motor position (the box's own position count).
    /// Property changes are raised under the property names (IsConnected, IsMoving, IsUnitCm,
    /// MemoryPositionsInInch, ...).
    /// </summary>
    public interface IAdapterDevice : INotifyPropertyChanged {
        #region Connection

        bool IsConnected { get; }

        /// <summary>
        /// The connections this kind of cable offers at the moment (for the blue cable the COM
        /// ports, for the black cable the adapters found).
        /// </summary>
        Task<List<string>> GetConnectionOptions();

        /// <summary>
        /// Connects to the box behind <paramref name="connectionOption"/> (one of
        /// GetConnectionOptions); true when connected.
        /// </summary>
        Task<bool> Connect(string connectionOption);

        void Disconnect();

        #endregion

        #region State

        bool IsMoving { get; }

        /// <summary>
        /// The desk's height in inch as last read from the box (when connecting and while the desk
        /// moves); the session tells sitting from standing by it.
        /// </summary>
        float HeightInInch { get; }

        /// <summary>
        /// When true, a move to a memory position runs to its end by itself; otherwise it runs
        /// until EndMove.
        /// </summary>
        bool IsAutomaticMoving { get; set; }

        /// <summary>
        /// The box's current error as the box shows it, null when there is none.
        /// </summary>
        string ErrorCode { get; }

        /// <summary>
        /// The box's display unit; null until it is known.
        /// </summary>
        bool? IsUnitCm { get; set; }

        bool ControlBoxKeepAwakeIsEnabled { get; set; }

        /// <summary>
        /// The memory positions last read from the box, in inch (slot 0 sit, slot 1 stand).
        /// </summary>
        float[] MemoryPositionsInInch { get; }

        #endregion

        #region Moving

        /// <summary>
        /// Starts moving up until EndMove. Throws when the desk cannot be moved.
        /// </summary>
        void MoveUp();

        /// <summary>
        /// Starts moving down until EndMove. Throws when the desk cannot be moved.
        /// </summary>
        void MoveDown();

        /// <summary>
        /// Starts moving to the memory position <paramref name="memoryNumber"/> (0-based). Throws
        /// when the desk cannot be moved.
        /// </summary>
        void MoveToMemoryPosition(int memoryNumber);

        void EndMove();

        #endregion

        #region Memory Positions

        /// <summary>
        /// Saves the current height in memory slot <paramref name="memoryNumber"/> and returns it
        /// in the display unit.
        /// </summary>
        Task<float> SaveMemoryPosition(int memoryNumber);

        Task WriteMemoryPosition(int motorGroup, int memoryNumber, int motorPosition);

        /// <summary>
        /// Reads the memory positions from the box into MemoryPositionsInInch and returns them.
        /// </summary>
        Task<float[]> ReadMemoryPositionsInInch();

        #endregion

        #region Units

        /// <summary>
        /// Asks the box to switch its display unit; IsUnitCm follows when the box has done it.
        /// </summary>
        void SetUnitIsCm(bool isUnitCm);

        /// <summary>
        /// Converts a height in inch into the display unit.
        /// </summary>
        float ToUnit(float inch);

        /// <summary>
        /// Converts a height in inch into the box's motor position.
        /// </summary>
        int ConvertToMotorPosition(float inch);

        /// <summary>
        /// Converts a height in the display unit into cm.
        /// </summary>
        float ConvertToCentimeter(float height);

        #endregion
    }
}
