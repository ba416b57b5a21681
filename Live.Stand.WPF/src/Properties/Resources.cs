using System.Drawing;

namespace Live.Stand.WPF.Properties
{
    /// <summary>
    /// The tray icons, embedded in this assembly from src/Resources (blank placeholders). Each icon
    /// is read once and then reused.
    /// </summary>
    internal class Resources
    {
        private static Icon _connectedIcon;
        private static Icon _disconnectedIcon;

        internal static Icon connectedIcon => _connectedIcon ?? (_connectedIcon = LoadIcon("connectedIcon"));

        internal static Icon disconnectedIcon => _disconnectedIcon ?? (_disconnectedIcon = LoadIcon("disconnectedIcon"));

        private static Icon LoadIcon(string name)
        {
            using (var stream = typeof(Resources).Assembly.GetManifestResourceStream("Live.Stand.WPF.Resources." + name + ".ico"))
            {
                return new Icon(stream);
            }
        }
    }
}
