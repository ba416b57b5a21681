using Live.Stand.Common;

namespace Live.Stand.ViewModel.ViewModels
{
    /// <summary>
    /// The text of a balloon and how it stays on screen; WindowManagerWpf shows it.
    /// </summary>
    public class BalloonViewModel : InpcBaseClass
    {
        private readonly MainWindowViewModel mainWindowViewModel;
        private DisplayModes displayMode = DisplayModes.StayOpen;
        private string driveMode;

        public BalloonViewModel(MainWindowViewModel mainWindowViewModel)
        {
            this.mainWindowViewModel = mainWindowViewModel;
        }

        /// <summary>
        /// StayOpen: a drive balloon, closed when the move ends. AutoClose: closes by itself.
        /// StayOpenAndWait: the sit or stand message, closed when the position changes.
        /// </summary>
        public enum DisplayModes
        {
            StayOpen,
            AutoClose,
            StayOpenAndWait
        }

        /// <summary>
        /// The text the balloon shows.
        /// </summary>
        public string DriveMode
        {
            get => driveMode;
            set => ChangeProperty(ref driveMode, value);
        }

        public DisplayModes DisplayMode
        {
            get => displayMode;
            set => ChangeProperty(ref displayMode, value);
        }
    }
}
