using System;
using System.Windows.Input;
using System.Windows.Threading;
using Live.Stand.ViewModel.ViewModels;

namespace Live.Stand.WPF
{
    /// <summary>
    /// The balloon WindowManagerWpf shows at the bottom right: the text of
    /// WindowManagerWpf.BalloonViewModel. A click closes it; an AutoClose balloon also closes by
    /// itself, the others are closed by WindowManagerWpf.
    /// </summary>
    public partial class BalloonControl
    {
        private static readonly TimeSpan AutoCloseTime = TimeSpan.FromSeconds(5);

        public BalloonControl()
        {
            InitializeComponent();

            if (WindowManagerWpf.BalloonViewModel?.DisplayMode == BalloonViewModel.DisplayModes.AutoClose)
            {
                var timer = new DispatcherTimer { Interval = AutoCloseTime };
                timer.Tick += (sender, e) =>
                {
                    timer.Stop();
                    Close();
                };
                timer.Start();
            }
        }

        private void BalloonClick(object sender, MouseButtonEventArgs e)
        {
            Close();
        }
    }
}
