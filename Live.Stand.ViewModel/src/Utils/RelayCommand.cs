using System;
using System.Windows.Input;

namespace Live.Stand.ViewModel.Utils
{
    /// <summary>
    /// SELDELIA.Utilities.RelayCommand with an Execute that RelayAsyncCommand can override and a
    /// public RaiseCanExecuteChanged. ICommand is named again so that calls through ICommand reach
    /// the override.
    /// </summary>
    public class RelayCommand : SELDELIA.Utilities.RelayCommand, ICommand
    {
        public RelayCommand(Action execute, Func<bool> canExecute = null) : base(execute, canExecute)
        {
        }

        public new virtual void Execute(object parameter) => base.Execute(parameter);

        public void RaiseCanExecuteChanged() => OnCanExecuteChanged();
    }
}
