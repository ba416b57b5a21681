// Stand-in for BondTech.HotKeyManagement.WPF._4.HotKeyManager (the hotkey library is not to be had
// here): registers GlobalHotKeys with Windows (RegisterHotKey in user32, on the handle of the window
// it is given) and raises GlobalHotKeyPressed for each WM_HOTKEY the window receives, also for the
// repeats while the keys are held.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;

namespace BondTech.HotKeyManagement.WPF._4
{
    public class HotKeyManager
    {
        private const int WmHotKey = 0x0312;

        private readonly IntPtr handle;
        private readonly Dictionary<int, GlobalHotKey> registered = new Dictionary<int, GlobalHotKey>();
        private int nextId = 1;

        public HotKeyManager(Window window)
        {
            handle = new WindowInteropHelper(window).EnsureHandle();
            HwndSource.FromHwnd(handle)?.AddHook(WndProc);
        }

        public event EventHandler<GlobalHotKeyEventArgs> GlobalHotKeyPressed;

        /// <summary>
        /// When true, a combination that cannot be registered (another program holds it) shows
        /// HotKeyInUseWarning and AddGlobalHotKey returns false; when false, it throws.
        /// </summary>
        public bool SuppressException { get; set; }

        public string HotKeyInUseWarning { get; set; }

        /// <summary>
        /// Returns true when the hotkey is registered (or is disabled, so there is nothing to
        /// register) and false for null or a combination that is in use. Adding a hotkey that is
        /// registered already changes nothing.
        /// </summary>
        public bool AddGlobalHotKey(GlobalHotKey hotKey)
        {
            if (hotKey == null)
            {
                return false;
            }

            if (!hotKey.Enabled || registered.ContainsValue(hotKey))
            {
                return true;
            }

            // ModifierKeys (Alt 1, Control 2, Shift 4, Windows 8) has the values of the MOD_ flags.
            var id = nextId++;
            if (!RegisterHotKey(handle, id, (uint)hotKey.Modifier, (uint)hotKey.Key))
            {
                var error = new Win32Exception(Marshal.GetLastWin32Error());
                if (!SuppressException)
                {
                    throw new InvalidOperationException(HotKeyInUseWarning ?? error.Message, error);
                }

                if (!string.IsNullOrEmpty(HotKeyInUseWarning))
                {
                    MessageBox.Show(HotKeyInUseWarning);
                }

                return false;
            }

            registered[id] = hotKey;
            return true;
        }

        /// <summary>
        /// Unregisters the hotkey; null or one that is not registered is ignored.
        /// </summary>
        public void RemoveGlobalHotKey(GlobalHotKey hotKey)
        {
            foreach (var id in registered.Where(entry => entry.Value == hotKey).Select(entry => entry.Key).ToList())
            {
                UnregisterHotKey(handle, id);
                registered.Remove(id);
            }
        }

        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            if (msg == WmHotKey && registered.TryGetValue(wParam.ToInt32(), out var hotKey))
            {
                GlobalHotKeyPressed?.Invoke(this, new GlobalHotKeyEventArgs(hotKey));
                handled = true;
            }

            return IntPtr.Zero;
        }

        [DllImport("user32.dll", SetLastError = true)]
        private static extern bool RegisterHotKey(IntPtr hWnd, int id, uint fsModifiers, uint vk);

        [DllImport("user32.dll", SetLastError = true)]
        private static extern bool UnregisterHotKey(IntPtr hWnd, int id);
    }
}
