/*
 * Wraps delegates as an ICommand: Execute runs whichever action a constructor stored, and
 * CanExecute defers to an optional check.
 */
using System;
using System.Windows.Input;

namespace SELDELIA.Utilities
{
    public class RelayCommand : ICommand
    {
        readonly Action _action;
        readonly Action<object> _actionWithparam;
        readonly Func<bool> _checkAction;

        public RelayCommand(Action action, Func<bool> check = null)
        {
            _action = action;
            // A missing check becomes a delegate returning true, so CanExecute never tests for
            // null.
            _checkAction = check??(()=>true);
        }

        public RelayCommand(Action<object> action, Func<bool> check = null)
        {
            _actionWithparam = action;
            _checkAction = check ?? (() => true);
        }

        #region ICommand Members

        public event EventHandler CanExecuteChanged;

        /// <summary>
        /// The parameter is ignored; only the check decides.
        /// </summary>
        public bool CanExecute(object parameter)
        {
            return _checkAction.Invoke();
        }

        public void Execute(object parameter)
        {
            // A null parameter-taking action marks use of the parameterless constructor.
            if(_actionWithparam == null)
            {
                _action.Invoke();
                return;
            }
            _actionWithparam.Invoke(parameter);
        }

        #endregion
        /// <summary>
        /// Only derived classes can raise this, so they must call it when the check's result may
        /// change.
        /// </summary>
        protected void OnCanExecuteChanged()
        {
            CanExecuteChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
