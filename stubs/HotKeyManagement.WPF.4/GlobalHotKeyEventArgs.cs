// Stand-in for BondTech.HotKeyManagement.WPF._4.GlobalHotKeyEventArgs (the hotkey library is not to
// be had here): what HotKeyManager.GlobalHotKeyPressed hands its handlers.
using System;

namespace BondTech.HotKeyManagement.WPF._4
{
    public class GlobalHotKeyEventArgs : EventArgs
    {
        public GlobalHotKeyEventArgs(GlobalHotKey hotKey)
        {
            HotKey = hotKey;
        }

        /// <summary>
        /// The hotkey that was pressed.
        /// </summary>
        public GlobalHotKey HotKey { get; }
    }
}
