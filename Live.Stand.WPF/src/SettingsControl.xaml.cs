/*
 * Binds four hotkey input controls to the matching hotkey properties of the SettingsViewModel in
 * the DataContext. The constructor fills each control's text from the view model. On each text
 * change it builds a new HotKey from the control's key, modifier and text and writes it back.
 * Since the DataContext is read right after InitializeComponent, the view model must already be
 * set then, or reading its hotkeys throws. Each time the control becomes visible it asks the view
 * model for the available connection options.
 */
using System.Windows;
using System.Windows.Controls;
using BondTech.HotKeyManagement.WPF._4;
using Live.Stand.Common;
using Live.Stand.ViewModel.ViewModels;
using ViewModelResources = Live.Stand.ViewModel.Resources.Resources;

namespace Live.Stand.WPF
{
    /// <summary>
    ///     Interaction logic for SettingsControl.xaml
    /// </summary>
    public partial class SettingsControl : UserControl
    {
        #region Konstruktor

        public SettingsControl()
        {
            InitializeComponent();

            // All four controls get the same resource manager and modifier-key warning text from
            // the view model's resources.
            this.MoveDownHotKeyControl.ResourceManager = ViewModelResources.ResourceManager;
            this.MoveDownHotKeyControl.HasToUseModifierKeyWarning = ViewModelResources.StringHasToUseModifierKey;
            this.MoveDownHotKeyControl.Text = this.SettingsViewModel.MoveDownHotKey.Text;
            // The view model receives a new HotKey object on every change, not an edited one.
            this.MoveDownHotKeyControl.TextChanged += (sender, e) =>
            {
                var insertedHotKey = ParseToHotKey(this.MoveDownHotKeyControl);
                this.SettingsViewModel.MoveDownHotKey = insertedHotKey;
            };

            this.MoveUpHotKeyControl.ResourceManager = ViewModelResources.ResourceManager;
            this.MoveUpHotKeyControl.HasToUseModifierKeyWarning = ViewModelResources.StringHasToUseModifierKey;
            this.MoveUpHotKeyControl.Text = this.SettingsViewModel.MoveUpHotKey.Text;
            this.MoveUpHotKeyControl.TextChanged += (sender, e) =>
            {
                var insertedHotKey = ParseToHotKey(this.MoveUpHotKeyControl);
                this.SettingsViewModel.MoveUpHotKey = insertedHotKey;
            };

            this.MoveToSitPositionHotKeyControl.ResourceManager = ViewModelResources.ResourceManager;
            this.MoveToSitPositionHotKeyControl.HasToUseModifierKeyWarning = ViewModelResources.StringHasToUseModifierKey;
            this.MoveToSitPositionHotKeyControl.Text = this.SettingsViewModel.MoveToSitPositionHotKey.Text;
            this.MoveToSitPositionHotKeyControl.TextChanged += (sender, e) =>
            {
                var insertedHotKey = ParseToHotKey(this.MoveToSitPositionHotKeyControl);
                this.SettingsViewModel.MoveToSitPositionHotKey = insertedHotKey;
            };

            this.MoveToStandPositionHotKeyControl.ResourceManager = ViewModelResources.ResourceManager;
            this.MoveToStandPositionHotKeyControl.HasToUseModifierKeyWarning = ViewModelResources.StringHasToUseModifierKey;
            this.MoveToStandPositionHotKeyControl.Text = this.SettingsViewModel.MoveToStandPositionHotKey.Text;
            this.MoveToStandPositionHotKeyControl.TextChanged += (sender, e) =>
            {
                var insertedHotKey = ParseToHotKey(this.MoveToStandPositionHotKeyControl);
                this.SettingsViewModel.MoveToStandPositionHotKey = insertedHotKey;
            };
        }

        #endregion

        #region private Eigenschaften

        /// <summary>
        /// Null when the DataContext is not a SettingsViewModel; the members that use it then
        /// throw.
        /// </summary>
        private SettingsViewModel SettingsViewModel => this.DataContext as SettingsViewModel;

        #endregion

        #region private Methoden

        private HotKey ParseToHotKey(HotKeyControl control)
        {
            // Key and modifier are stored as ints next to the text the control shows.
            return new HotKey((int)control.UserKey, (int)control.UserModifier, control.Text);
        }

        #endregion

        private void SettingsControl_OnIsVisibleChanged(object sender, DependencyPropertyChangedEventArgs eventArgs)
        {
            // Only becoming visible runs the command; hiding does nothing.
            if ((bool)eventArgs.NewValue)
            {
                this.SettingsViewModel.GetAvailableConnectionOptionsCommand.Execute(null);
            }
        }
    }
}
