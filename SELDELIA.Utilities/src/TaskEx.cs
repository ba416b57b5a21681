using System;
using System.Threading;
using System.Threading.Tasks;

namespace SELDELIA.Utilities
{
    public static class TaskEx
    {
        public static async Task<bool> WaitWhile(Func<bool> condition,
            int frequency = 25, int timeout = -1, bool throwException = true)
        {
            // The condition is polled on the thread pool every frequency milliseconds, until it
            // ends or the wait is over.
            var waitOver = new CancellationTokenSource();
            var waitTask = Task.Run(async () =>
            {
                while (!waitOver.IsCancellationRequested && condition()) await Task.Delay(frequency);
            });
            // A timeout of -1 makes Task.Delay wait forever, so only the condition ends the wait.
            Task t = await Task.WhenAny(waitTask, Task.Delay(timeout));
            waitOver.Cancel();
            // A reference comparison tells whether the polling task finished before the delay; a
            // condition that threw rethrows here.
            if (waitTask == t) { await waitTask; return true; }
            else if (throwException) throw new TimeoutException();
            else return false;
        }

        public static async Task<bool> WaitUntil(Func<bool> condition,
            int frequency = 25, int timeout = -1, bool throwException = true)
        {
            var waitOver = new CancellationTokenSource();
            var waitTask = Task.Run(async () =>
            {
                while (!waitOver.IsCancellationRequested && !condition()) await Task.Delay(frequency);
            });
            Task t = await Task.WhenAny(waitTask, Task.Delay(timeout));
            waitOver.Cancel();
            if (waitTask == t) { await waitTask; return true; }
            else if (throwException) throw new TimeoutException();
            else return false;
        }
    }
}
