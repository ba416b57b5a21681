/*
 * Login view: the button handler takes focus, then hands the password box text to the
 * DataContext's LoginViewModel.
 */
using Live.Stand.ViewModel.ViewModels;
using System.Windows;
using System.Windows.Controls;

namespace Live.Stand.WPF
{
    public partial class LoginControl
    {
        public LoginControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Yields null, not an exception, when DataContext holds another type.
        /// </summary>
        private LoginViewModel LoginViewModel
        {
            get { return DataContext as LoginViewModel; }
        }

        private void LoginButtonClick(object sender, RoutedEventArgs e)
        {
            Focus();
            LoginViewModel.Login(PasswordBox.Password);
        }
    }
}
