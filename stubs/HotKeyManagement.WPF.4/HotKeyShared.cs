// Stand-in for BondTech.HotKeyManagement.WPF._4.HotKeyShared of the hotkey library (assembly
// HotKeyManagement.WPF.4, not to be had here): CombineShortcut, which PCL2PlatformWindows'
// GetHotKeyText calls to show a stored hotkey as text.
using System.Collections.Generic;
using System.Reflection;
using System.Windows.Input;

namespace BondTech.HotKeyManagement.WPF._4
{
    public static class HotKeyShared
    {
        /// <summary>
        /// Each key code's shown name: the first name Keys declares for it, so that aliases such
        /// as PageDown and Next read the same on every runtime.
        /// </summary>
        private static readonly Dictionary<Keys, string> KeyNames = ReadKeyNames();

        /// <summary>
        /// The readable shortcut: the modifiers in the order Control, Alt, Shift, Windows, then the
        /// key, joined by " + " (modifier 6 with key 40 gives "Control + Shift + Down"). The parts
        /// are Keys names, which the Resources translate. A code that names no key shows as its
        /// number.
        /// </summary>
        public static string CombineShortcut(ModifierKeys modifier, Keys key)
        {
            var parts = new List<string>();
            if ((modifier & ModifierKeys.Control) != 0) parts.Add(KeyNames[Keys.Control]);
            if ((modifier & ModifierKeys.Alt) != 0) parts.Add(KeyNames[Keys.Alt]);
            if ((modifier & ModifierKeys.Shift) != 0) parts.Add(KeyNames[Keys.Shift]);
            if ((modifier & ModifierKeys.Windows) != 0) parts.Add(ModifierKeys.Windows.ToString());
            parts.Add(KeyNames.TryGetValue(key, out var name) ? name : ((int)key).ToString());
            return string.Join(" + ", parts);
        }

        private static Dictionary<Keys, string> ReadKeyNames()
        {
            var names = new Dictionary<Keys, string>();
            foreach (var field in typeof(Keys).GetFields(BindingFlags.Public | BindingFlags.Static))
            {
                var key = (Keys)field.GetValue(null);
                if (!names.ContainsKey(key)) names.Add(key, field.Name);
            }

            return names;
        }
    }
}
