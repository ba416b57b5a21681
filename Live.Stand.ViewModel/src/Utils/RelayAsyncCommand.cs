/*
 * Runs a relay command's action on a thread-pool task instead of the calling thread. Started is
 * raised synchronously before the task starts. Ended is raised through the synchronization context
 * captured at call time, carrying the unwrapped error and the cancel flag in an
 * AsyncCompletedEventArgs. Execute therefore needs a current SynchronizationContext, such as a UI
 * thread, or FromCurrentSynchronizationContext throws.
 */
using System;
using System.ComponentModel;
using System.Threading.Tasks;

namespace Live.Stand.ViewModel.Utils
{
    public class RelayAsyncCommand : RelayCommand
    {
        public RelayAsyncCommand(Action execute, Func<bool> canExecute) : base(execute, canExecute)
        {
        }

        public RelayAsyncCommand(Action execute) : base(execute)
        {
        }

        public event EventHandler Started;
        public event EventHandler Ended;

        public override void Execute(object parameter)
        {
            Started?.Invoke(this, EventArgs.Empty);

            // The continuation runs whether the action succeeds, faults or is cancelled, so Ended
            // is always raised once the task completes.
            Task.Run(() => base.Execute(parameter))
                .ContinueWith(t =>
                    {
                        var isCanceled = t.IsCanceled;
                        Exception error = t.Exception;

                        // Peels nested AggregateExceptions down to the first real cause. An
                        // AggregateException wrapping an IOException reports the IOException. On
                        // success t.Exception is null and error stays null.
                        while (error is AggregateException && error.InnerException != null)
                            error = error.InnerException;

                        var asyncCompletedEventArgs =
                            new AsyncCompletedEventArgs(error, isCanceled, null);

                        Ended?.Invoke(this, asyncCompletedEventArgs);
                    }, TaskScheduler.FromCurrentSynchronizationContext()
                );
        }
    }
}
