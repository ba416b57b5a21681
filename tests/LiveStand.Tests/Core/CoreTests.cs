/*
 * Tests the settings and calorie storage of DatabaseModel, the pause, resume and cancel behaviour
 * of CountdownTimer, and LockedList's enumeration while the list changes. xUnit builds a new class
 * instance for each fact, so each database fact gets its own temporary file, and Dispose deletes
 * it afterwards. The database facts reopen the same file to check what persists across models. The
 * timer facts measure elapsed time with a Stopwatch to check that a finish is never early.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Live.Stand.Core;
using Xunit;

namespace LiveStand.Tests.Core
{
    public sealed class DatabaseModelTests : IDisposable
    {
        /// <summary>
        /// A new name per class instance keeps the facts from sharing a database file.
        /// </summary>
        private readonly string file = Path.Combine(Path.GetTempPath(), "livestand-" + Guid.NewGuid().ToString("N") + ".db");

        [Fact]
        public void Defaults_AreWrittenOnceAndKept_OrReset()
        {
            var database = new DatabaseModel(null, file);
            // Constructing a model on a new file writes the defaults, so the threshold reads back
            // as "35.4" without any write.
            Assert.Equal("35.4", database.ReadSetting(DatabaseModel.ThresholdSettingName));
            // WriteSetting returns the number of settings changed: 1 for a known name, and 0 for
            // an unknown one, which is not created.
            Assert.Equal(1, database.WriteSetting(DatabaseModel.ThresholdSettingName, "40.1"));
            Assert.Equal(0, database.WriteSetting("NO_SUCH_SETTING", "1"));
            Assert.Equal(string.Empty, database.ReadSetting("NO_SUCH_SETTING"));

            // A new model on the same file keeps what was saved; WriteDefaults(true) resets it.
            database = new DatabaseModel(null, file);
            // Without an argument, WriteDefaults keeps the value saved earlier (40.1); with true
            // it overwrites it with the default again.
            database.WriteDefaults();
            Assert.Equal("40.1", database.ReadSetting(DatabaseModel.ThresholdSettingName));
            database.WriteDefaults(true);
            Assert.Equal("35.4", database.ReadSetting(DatabaseModel.ThresholdSettingName));
        }

        [Fact]
        public void Calories_OfToday_TheWeekAndTheMonths()
        {
            var database = new DatabaseModel(null, file);
            Assert.Equal(0d, database.ReadTodayCalories());

            database.WriteCalories(12.5);
            database.WriteCalories(20.75);
            // Today's calories are the latest value written, not a sum: 12.5 and then 20.75 reads
            // as 20.75, not 33.25.
            Assert.Equal(20.75, database.ReadTodayCalories());

            // Shifts DayOfWeek, which has Sunday as 0, to a Monday-first index: Monday (1) gives 0
            // and Sunday (0) gives 6.
            var weekday = ((int)DateTime.Today.DayOfWeek + 6) % 7;
            var weekly = database.ReadWeeklyCalories();
            // The week and month buckets hold 20 for 20.75 and nothing else, so only today's
            // latest value counts there, as a whole number.
            Assert.Equal(20, weekly[weekday]);
            Assert.Equal(20, weekly.Sum());

            var monthly = database.ReadMonthlyCalories();
            // Months are indexed from zero, so the current month is at Month - 1.
            Assert.Equal(20, monthly[DateTime.Today.Month - 1]);
            Assert.Equal(20, monthly.Sum());
        }

        public void Dispose()
        {
            // Runs after each fact, since xUnit disposes every test class instance.
            File.Delete(file);
        }
    }

    public class CountdownTimerTests
    {
        [Fact]
        public async Task FinishesAfterItsTime_AndAPausePushesTheFinishLater()
        {
            var watch = Stopwatch.StartNew();
            var timer = new CountdownTimer(TimeSpan.FromMilliseconds(300));
            Assert.True(await timer.Finish());
            // The Stopwatch proves the finish did not come before the 300 ms.
            Assert.True(timer.IsFinished && watch.ElapsedMilliseconds >= 300);

            CountdownTimer finished = null;
            watch.Restart();
            // The callback receives the finished timer itself, which the Assert.Same below checks.
            timer = new CountdownTimer(TimeSpan.FromMilliseconds(400), t => finished = t);
            // Paused right away for 600 ms, the 400 ms run only after Resume, so the finish comes
            // at least 600 + 400 = 1000 ms after the start; a clock that kept running while paused
            // would finish near 400 ms.
            timer.Pause();
            await Task.Delay(600);
            Assert.False(timer.IsFinished);
            timer.Resume();
            Assert.True(await timer.Finish());
            Assert.True(watch.ElapsedMilliseconds >= 1000);
            Assert.Same(timer, finished);
        }

        [Fact]
        public async Task Cancel_EndsIt_WithFinishFalse()
        {
            // With an infinite time only Cancel can end the timer.
            var timer = new CountdownTimer(Timeout.InfiniteTimeSpan);
            // The Finish task is taken before Cancel, which shows that a Finish already waiting
            // completes with false.
            var finish = timer.Finish();
            timer.Cancel();
            Assert.False(await finish);
            // A canceled timer also counts as finished.
            Assert.True(timer.IsCanceled && timer.IsFinished);
        }

        [Fact]
        public void LockedList_EnumeratesASnapshot()
        {
            var list = new LockedList<int> { 1, 2, 3 };
            // Select is lazy, so the lambda runs during ToList's enumeration and changes the list
            // while it is walked. Walking a copy taken at the start gives 1, 2, 3, and the list
            // ends as 2, 3, 10, then 3, 10, 20, then 10, 20, 30.
            var seen = list.Select(item =>
            {
                list.Remove(item);
                list.Add(item * 10);
                return item;
            }).ToList();
            Assert.Equal(new[] { 1, 2, 3 }, seen);
            Assert.Equal(new[] { 10, 20, 30 }, list);
            Assert.Equal(3, list.Count);
        }
    }
}
