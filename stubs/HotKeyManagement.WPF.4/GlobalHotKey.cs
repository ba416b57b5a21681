// Stand-in for BondTech.HotKeyManagement.WPF._4.GlobalHotKey (the hotkey library is not to be had
// here): a named system-wide key combination, as WindowManagerWpf builds them for HotKeyManager.
using System.Windows.Input;

namespace BondTech.HotKeyManagement.WPF._4
{
    public class GlobalHotKey
    {
        public GlobalHotKey(string name, ModifierKeys modifier, Keys key, bool enabled = true)
        {
            Name = name;
            Modifier = modifier;
            Key = key;
            Enabled = enabled;
        }

        /// <summary>
        /// The key as a Windows virtual-key code, the way the settings store it.
        /// </summary>
        public GlobalHotKey(string name, ModifierKeys modifier, int key, bool enabled = true)
            : this(name, modifier, (Keys)key, enabled)
        {
        }

        public string Name { get; }

        public ModifierKeys Modifier { get; }

        public Keys Key { get; }

        /// <summary>
        /// HotKeyManager registers only an enabled hotkey with the system.
        /// </summary>
        public bool Enabled { get; }
    }
}
