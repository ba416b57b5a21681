// Stand-in for Hardcodet.Wpf.TaskbarNotification.TaskbarIcon (the Hardcodet.NotifyIcon.Wpf package is
// not served here): the tray icon that App.xaml declares as the resource "TrayIcon" and that
// WindowManagerWpf.SetConnectionStatus gives its Icon. It wraps a Windows Forms NotifyIcon: the icon
// shows in the tray once it has an Icon, a double click runs DoubleClickCommand, a right click opens
// the element's ContextMenu (its items bind to the icon's DataContext), Dispose removes the icon.
using System;
using System.Drawing;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Forms;
using System.Windows.Input;

namespace Hardcodet.Wpf.TaskbarNotification
{
    public class TaskbarIcon : FrameworkElement, IDisposable
    {
        private readonly NotifyIcon notifyIcon = new NotifyIcon();

        public static readonly DependencyProperty DoubleClickCommandProperty = DependencyProperty.Register(
            nameof(DoubleClickCommand), typeof(ICommand), typeof(TaskbarIcon), new PropertyMetadata(null));

        public TaskbarIcon()
        {
            notifyIcon.MouseDoubleClick += (sender, e) =>
            {
                if (e.Button == MouseButtons.Left && DoubleClickCommand?.CanExecute(null) == true)
                {
                    DoubleClickCommand.Execute(null);
                }
            };
            notifyIcon.MouseUp += (sender, e) =>
            {
                if (e.Button == MouseButtons.Right && ContextMenu != null)
                {
                    ContextMenu.DataContext = DataContext;
                    ContextMenu.Placement = PlacementMode.MousePoint;
                    ContextMenu.IsOpen = true;
                }
            };
        }

        /// <summary>
        /// The tray shows the icon only while one is set; null removes it from the tray.
        /// </summary>
        public Icon Icon
        {
            get => notifyIcon.Icon;
            set
            {
                notifyIcon.Icon = value;
                notifyIcon.Visible = value != null;
            }
        }

        public ICommand DoubleClickCommand
        {
            get => (ICommand)GetValue(DoubleClickCommandProperty);
            set => SetValue(DoubleClickCommandProperty, value);
        }

        public void Dispose()
        {
            notifyIcon.Visible = false;
            notifyIcon.Dispose();
        }
    }
}
