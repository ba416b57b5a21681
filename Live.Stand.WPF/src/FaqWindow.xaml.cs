/*
 * Window code-behind whose handlers close the window and let the user drag it by holding the left
 * mouse button.
 */
using System.Windows;
using System.Windows.Input;

namespace Live.Stand.WPF
{
    public partial class FaqWindow
    {
        public FaqWindow()
        {
            InitializeComponent();
        }

        private void Close(object sender, RoutedEventArgs e)
        {
            base.Close();
        }

        private void window_DragOnMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // DragMove works only while the left button is down, which holds inside this handler.
            this.DragMove();
        }
    }
}
