/*
 * Holds the desk state that both adapter cables fill in through protected setters, each change
 * raised via ChangeProperty, and converts heights by IsUnitCm. Setting a known unit hands off to
 * the subclass's SetUnitIsCm, which decides when isUnitCm really changes.
 */
using Live.Stand.Common;

namespace Live.Stand.Hardware.Devices {
    /// <summary>
    /// The state both cables share, raised under the property names that IAdapterDevice's users
    /// switch on, and the unit conversions that depend only on IsUnitCm.
    /// </summary>
    public abstract class AdapterCable : InpcBaseClass {
        #region Fields
        protected bool isConnected;
        protected bool isMoving;
        protected float heightInInch;
        protected bool isAutomaticMoving;
        protected string errorCode;
        protected bool? isUnitCm;
        #endregion

        #region Public Properties
        public bool IsConnected {
            get => isConnected;
            protected set => ChangeProperty(ref isConnected, value);
        }

        public bool IsMoving {
            get => isMoving;
            protected set => ChangeProperty(ref isMoving, value);
        }

        public bool IsAutomaticMoving {
            get => isAutomaticMoving;
            set => ChangeProperty(ref isAutomaticMoving, value);
        }

        public float HeightInInch {
            get => heightInInch;
            protected set => ChangeProperty(ref heightInInch, value);
        }

        public string ErrorCode {
            get => errorCode;
            protected set => ChangeProperty(ref errorCode, value);
        }

        public bool? IsUnitCm {
            get => isUnitCm;
            // A null clears the unit at once; a value goes to SetUnitIsCm, which for the black
            // cable writes the box asynchronously, so IsUnitCm can still read the old value right
            // after this setter.
            set {
                if (value.HasValue) {
                    SetUnitIsCm(value.Value);
                }
                else {
                    ChangeProperty(ref isUnitCm, null);
                }
            }
        }
        #endregion

        #region Public Methods
        public abstract void SetUnitIsCm(bool isUnitCm);

        public float ToUnit(float inch)
        {
            // An unknown unit (null) counts as cm: 30 inch gives 76.2 with null or true, and 30
            // with false.
            return IsUnitCm == false ? inch : inch * 2.54f;
        }

        public float ConvertToCentimeter(float height)
        {
            // Only an explicit inch unit scales, so 30 becomes 76.2; null, like true, returns the
            // height unchanged.
            return IsUnitCm == false ? height * 2.54f : height;
        }
        #endregion
    }
}
