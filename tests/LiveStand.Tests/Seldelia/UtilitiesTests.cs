/*
 * Checks helpers from SELDELIA.Utilities: serial number text and ISO 8601 week numbers, conversion
 * between Hall ticks and a height in centimetres or inches, polling waits that end on a condition
 * or a timeout, and a SetProperty extension that sets one property by name and waits on another.
 * The nested Relay class gives SetProperty a property whose change reaches Output only while
 * Follows is set.
 */
using System;
using System.Threading.Tasks;
using SELDELIA.Utilities;
using Xunit;

namespace LiveStand.Tests.Seldelia
{
    public class UtilitiesTests
    {
        [Fact]
        public void SerialNumberTextHasLocationGroupDateAndSequence()
        {
            string serial = General.GenerateSerialNumber(42, "DE", "07");
            DateTime today = DateTime.Today;

            // The expected text is location, group, the last digit of the year, the two-digit ISO
            // week, the day-of-week number and the sequence padded to six digits.
            Assert.Equal("DE07" + today.ToString("yyyy").Substring(3) + General.GetIso8601WeekOfYear(today).ToString("D2") + (int)today.DayOfWeek + "000042", serial);
            // Monday 2024-12-30 already belongs to week 1 of 2025, and Sunday 2021-01-03 to week
            // 53 of 2020.
            Assert.Equal(1, General.GetIso8601WeekOfYear(new DateTime(2024, 12, 30)));
            Assert.Equal(53, General.GetIso8601WeekOfYear(new DateTime(2021, 1, 3)));
        }

        [Fact]
        public void HeightInCentimetreAndInchAndBackInHallTicks()
        {
            // 8292 ticks with offset 100 give 3.0 with the flag false and 12.0 with it true; 50
            // ticks, below the offset, give 2.0.
            Assert.Equal(3.0, General.GetPositionInMeasurementUnit(8192 + 100, 100, 5, 20, false), 6);
            Assert.Equal(12.0, General.GetPositionInMeasurementUnit(8192 + 100, 100, 5, 20, true), 6);
            Assert.Equal(2.0, General.GetPositionInMeasurementUnit(50, 100, 5, 20, false), 6);
            // The reverse conversion turns both 3.0 and 12.0 back into the same 8292 ticks.
            Assert.Equal(8292, General.GetPositionInHALLTicks(3.0, 5, 20, 100, false), 6);
            Assert.Equal(8292, General.GetPositionInHALLTicks(12.0, 5, 20, 100, true), 6);
        }

        [Fact]
        public async Task WaitUntilAndWaitWhileEndOnTheConditionOrTimeOut()
        {
            DateTime start = DateTime.Now;
            // The first wait ends after about 50 ms, the second once 100 ms from the same start
            // have passed, both far inside the 5000 ms timeout.
            Assert.True(await TaskEx.WaitUntil(() => DateTime.Now - start > TimeSpan.FromMilliseconds(50), timeout: 5000));
            Assert.True(await TaskEx.WaitWhile(() => DateTime.Now - start < TimeSpan.FromMilliseconds(100), timeout: 5000));

            // On timeout WaitUntil returns false when throwException is false, while the default
            // throws TimeoutException.
            Assert.False(await TaskEx.WaitUntil(() => false, timeout: 50, throwException: false));
            await Assert.ThrowsAsync<TimeoutException>(() => TaskEx.WaitWhile(() => true, timeout: 50));

            // A condition that throws is an error, not the end of the wait.
            await Assert.ThrowsAsync<InvalidOperationException>(() => TaskEx.WaitUntil(() => throw new InvalidOperationException(), timeout: 5000));
            // Even with throwException false, the condition's own exception reaches the caller.
            await Assert.ThrowsAsync<InvalidOperationException>(() => TaskEx.WaitWhile(() => throw new InvalidOperationException(), timeout: 5000, throwException: false));
        }

        public class Relay
        {
            public bool Follows { get; set; } = true;
            private bool input;
            public bool Input { get => input; set { input = value; if (Follows) Output = value; } }
            public bool Output { get; private set; }
        }

        [Fact]
        public async Task SetPropertyWaitsForTheOutputToFollow()
        {
            var relay = new Relay();
            // Sets Input to true by name and waits up to 2000 ms until Output holds the same
            // value.
            Assert.True(await relay.SetProperty(nameof(Relay.Input), nameof(Relay.Output), true, 2000));
            Assert.True(relay.Output);

            relay.Follows = false;
            // With Follows off, Output stays true, so the wait for false ends after 100 ms with
            // false; an unknown property name also gives false instead of throwing.
            Assert.False(await relay.SetProperty(nameof(Relay.Input), nameof(Relay.Output), false, 100));
            Assert.False(await relay.SetProperty("Missing", nameof(Relay.Output), true, 100));
            // This overload waits on a condition instead of a second property: it sets Input to
            // false and ends once !relay.Input holds.
            Assert.True(await relay.SetProperty(nameof(Relay.Input), () => !relay.Input, false, 2000));
        }
    }
}
