/*
 * The up and down buttons each toggle the desk. If it is already moving, either button ends the
 * move; otherwise Move receives the balloon text and a command that starts the drive.
 */
using Live.Stand.ViewModel.Utils;

namespace Live.Stand.ViewModel.ViewModels
{
    public partial class MoveDeskViewModel
    {
        #region private methods
        private void MoveUpwards()
        {
            this.logger?.ForContext(this.GetType()).Debug("MoveUpwards");

            // Pressing the button while the desk is moving stops it instead of starting a new
            // move.
            if (this.AdapterDevice.IsMoving)
            {
                this.AdapterDevice.EndMove();
            }
            else
            {
                // The drive start is wrapped in a RelayCommand and handed to Move with the balloon
                // text, rather than run here.
                this.Move(Resources.Resources.StringDriveUp, new RelayCommand(() => this.AdapterDevice.MoveUp()));
            }
        }

        private void MoveDownwards()
        {
            this.logger?.ForContext(this.GetType()).Debug("MoveDownwards");

            // As with the up button, a press during any move ends it, even an upward move.
            if (this.AdapterDevice.IsMoving)
            {
                this.AdapterDevice.EndMove();
            }
            else
            {
                this.Move(Resources.Resources.StringDriveDown, new RelayCommand(() => this.AdapterDevice.MoveDown()));
            }
        }
        #endregion
    }
}
