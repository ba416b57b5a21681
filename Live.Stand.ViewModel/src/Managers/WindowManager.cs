using System;
using System.Threading.Tasks;
using Live.Stand.ViewModel.ViewModels;

namespace Live.Stand.ViewModel.Managers
{
    /// <summary>
    /// What the view models ask of the windows: messages, balloons, hotkeys, the tray icon and the
    /// drive timers. The program sets Instance to its WPF implementation (WindowManagerWpf).
    /// </summary>
    public abstract class WindowManager
    {
        public static WindowManager Instance { get; set; }

        public abstract Version Version { get; }

        public abstract void RegisterHotKeys();

        public abstract void UnRegisterHotKeys();

        public abstract void ReRegisterHotKeys();

        public abstract void ShowMessageBox(string text);

        public abstract void ShowMessageBox(string header, string text);

        /// <summary>
        /// True when the user confirms with OK.
        /// </summary>
        public abstract bool ShowOkCancelMessageBox(string header, string text);

        public abstract void ShowWindow();

        public abstract void CloseApp();

        public abstract void ShowBalloon(BalloonViewModel balloonViewModel, int height = 160, int width = 280);

        public abstract void CloseSitStandNotificationBalloon();

        public abstract Task CloseDrivingBalloonAsync();

        public abstract void SetConnectionStatus(bool connected);

        /// <summary>
        /// True when the combination is registered under the name.
        /// </summary>
        public abstract bool SetHotKey(string name, int modifierKey, int key);

        public abstract void StartDriveDelayTimer();

        public abstract void StopDriveDelayTimer();

        public abstract void OpenUrl(string url);

        public abstract void ShowFaq();
    }
}
