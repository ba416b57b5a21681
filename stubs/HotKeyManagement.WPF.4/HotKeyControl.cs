// Stand-in for BondTech.HotKeyManagement.WPF._4.HotKeyControl (the hotkey library is not to be had
// here): the text box of SettingsControl in which the user presses a new key combination. It shows
// the combination as HotKeyShared.CombineShortcut does, each part translated by ResourceManager,
// and keeps UserKey and UserModifier in line with its Text, also when a caller sets the Text.
using System;
using System.Linq;
using System.Resources;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace BondTech.HotKeyManagement.WPF._4
{
    public class HotKeyControl : TextBox
    {
        private const string Separator = " + ";

        /// <summary>
        /// True while a pressed combination is being shown, whose key and modifiers are known.
        /// </summary>
        private bool showingPressedKeys;

        public HotKeyControl()
        {
            IsReadOnly = true;
        }

        /// <summary>
        /// Translates the key names (Keys names, such as "Control" or "Down"); a name it lacks is
        /// shown as it is.
        /// </summary>
        public ResourceManager ResourceManager { get; set; }

        /// <summary>
        /// Shown when a key is pressed without a modifier key.
        /// </summary>
        public string HasToUseModifierKeyWarning { get; set; }

        public Keys UserKey { get; private set; }

        public ModifierKeys UserModifier { get; private set; }

        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            var key = e.Key == Key.System ? e.SystemKey : e.Key;
            var modifier = Keyboard.Modifiers;

            // Tab alone still moves the focus on.
            if (key == Key.Tab && modifier == ModifierKeys.None)
            {
                return;
            }

            e.Handled = true;

            // A modifier key alone waits for the key that completes the combination.
            if (key == Key.LeftCtrl || key == Key.RightCtrl || key == Key.LeftAlt || key == Key.RightAlt
                || key == Key.LeftShift || key == Key.RightShift || key == Key.LWin || key == Key.RWin)
            {
                return;
            }

            if (modifier == ModifierKeys.None)
            {
                if (!string.IsNullOrEmpty(HasToUseModifierKeyWarning))
                {
                    MessageBox.Show(HasToUseModifierKeyWarning);
                }

                return;
            }

            UserKey = (Keys)KeyInterop.VirtualKeyFromKey(key);
            UserModifier = modifier;
            showingPressedKeys = true;
            try
            {
                Text = Translate(HotKeyShared.CombineShortcut(modifier, UserKey));
            }
            finally
            {
                showingPressedKeys = false;
            }
        }

        protected override void OnTextChanged(TextChangedEventArgs e)
        {
            if (!showingPressedKeys)
            {
                ReadCombination(Text);
            }

            base.OnTextChanged(e);
        }

        /// <summary>
        /// A text set from outside (a stored hotkey, in translated or in plain names) gives the
        /// combination it names; a text naming none gives None.
        /// </summary>
        private void ReadCombination(string text)
        {
            UserKey = Keys.None;
            UserModifier = ModifierKeys.None;
            for (var modifier = ModifierKeys.None; modifier <= (ModifierKeys)15; modifier++)
            {
                foreach (Keys key in Enum.GetValues(typeof(Keys)))
                {
                    var shortcut = HotKeyShared.CombineShortcut(modifier, key);
                    if (text == shortcut || text == Translate(shortcut))
                    {
                        UserKey = key;
                        UserModifier = modifier;
                        return;
                    }
                }
            }
        }

        private string Translate(string shortcut)
        {
            return string.Join(Separator, shortcut.Split(new[] { Separator }, StringSplitOptions.None)
                .Select(name => ResourceManager?.GetString(name) ?? name));
        }
    }
}
