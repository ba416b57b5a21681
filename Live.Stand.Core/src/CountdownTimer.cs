/*
 * Runs a countdown from construction, timing it with a stopwatch that Pause and Resume can halt.
 * CheckForFinishAsync waits out the remaining time, or until Cancel, then runs the callback and
 * signals finishSource. Finish awaits that signal and returns true unless the timer was canceled.
 */
using System;
using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;

namespace Live.Stand.Core
{
  /// <summary>
  /// Holds the necessary data to abort the timer.
  /// </summary>
  public class CountdownTimer
  {
    public TimeSpan ElapsedTime { get { return stopwatch.Elapsed; } } 

    public TimeSpan FinishTime { get; }

    public bool IsFinished { get { return finishSource.IsCancellationRequested; } } 

    public bool IsCanceled { get { return cancelSource.IsCancellationRequested; } }
    

    private readonly CancellationTokenSource cancelSource = new CancellationTokenSource();
    private readonly CancellationTokenSource finishSource = new CancellationTokenSource();
    private readonly Stopwatch stopwatch = new Stopwatch();
    private readonly Action<CountdownTimer> onFinishAction;
    public CountdownTimer(TimeSpan finishTime, Action<CountdownTimer> onFinishAction = null)
    {
      this.FinishTime = finishTime;
      this.onFinishAction = onFinishAction;
      this.stopwatch.Start();
      CheckForFinishAsync();
    }

    public async Task<bool> Finish()
    {
      // ContinueWith swallows the cancellation of the infinite delay, so the await returns
      // normally once finishSource is signalled.
      await Task.Delay(Timeout.InfiniteTimeSpan, finishSource.Token)
              .ContinueWith(t => { });
      return IsCanceled == false;
    }

    public void Pause()
    {
      this.stopwatch.Stop();
    }

    public void Resume()
    {
      this.stopwatch.Start();
    }

    public void Cancel()
    {
      this.cancelSource.Cancel();
    }

    private async void CheckForFinishAsync()
    {
      // With an infinite finish time, only Cancel ends the countdown.
      if (FinishTime == Timeout.InfiniteTimeSpan)
      {
        await Task.Delay(Timeout.InfiniteTimeSpan, cancelSource.Token)
              .ContinueWith(t => { });
      }
      else
      {
        TimeSpan remaining;
        // Remaining is recomputed after each delay because pausing holds elapsed back; e.g. finish
        // 10s, paused 3s during the wait: elapsed reads 7s, so it waits 3s more.
        while ((remaining = FinishTime - stopwatch.Elapsed) > TimeSpan.Zero && !IsCanceled)
        {
          await Task.Delay(remaining, cancelSource.Token)
              .ContinueWith(t => { });
        }
      }
      this.stopwatch.Stop();
      // The callback runs before finishSource is signalled, so IsFinished is still false inside
      // it.
      onFinishAction?.Invoke(this);
      this.finishSource.Cancel();
    }

  } // CountdownTimer
} // Live.Stand.Core
