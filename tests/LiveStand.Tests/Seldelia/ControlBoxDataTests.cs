/*
 * Decodes raw control box byte arrays into typed data and checks the values: history events, life
 * data, last travel data, standard data, and state and error bytes. Each test builds a byte array
 * with only the fields under test set, and the asserted numbers follow from those bytes read
 * little-endian. The tests also check how events are ordered and deduplicated, with the newest
 * event first in both the history sort and the event log.
 */
using System.Linq;
using SELDELIA.Hardware.Common;
using SELDELIA.Hardware.Common.Entities;
using Xunit;
using Code = SELDELIA.Hardware.Common.StandControlC1Error.StandControlC1ErrorCode;

namespace LiveStand.Tests.Seldelia
{
    public class ControlBoxDataTests
    {
        /// <summary>
        /// Builds a 24-byte history event. The timestamp goes into bytes 5 to 8, least significant
        /// byte first, bytes 9 and 10 hold the position 0x0210, and the three error bytes sit at 18
        /// to 20.
        /// </summary>
        private static byte[] Event(int number, int timestamp, byte error2, byte error3, byte error4)
        {
            return new byte[] { 37, 0, 0, 1, (byte)number, (byte)timestamp, (byte)(timestamp >> 8), (byte)(timestamp >> 16), (byte)(timestamp >> 24),
                0x10, 0x02, 5, 0, 96, 0, 15, 0, 20, error2, error3, error4, 0, 0, 0x96 };
        }

        [Fact]
        public void HistoryEventDecodesValuesAndErrorBytes()
        {
            var older = new ControlBoxHistoryEvent(Event(1, 90061, 0, 0, 0));
            var newer = new ControlBoxHistoryEvent(Event(2, 90100, 0x05, 0x80, 0x02));

            // A timestamp of 90061 seconds is 86400 + 3600 + 60 + 1, which is 1 day, 1 hour, 1
            // minute and 1 second.
            Assert.Equal(1, older.Days);
            Assert.Equal(1, older.Hours);
            Assert.Equal(1, older.Minutes);
            Assert.Equal(1, older.Seconds);
            Assert.Equal(0x0210, newer.Position);
            Assert.Equal(5, newer.Moves);
            Assert.Equal(24.0, newer.UBat);
            Assert.Equal(1.5, newer.IMotor1, 6);
            Assert.Equal(2.0, newer.IMotor2, 6);
            Assert.True(newer.MovesUp);
            Assert.False(older.MovesUp);
            // The three set error bytes give three codes joined with ", ". With no error bits set,
            // the text is "---".
            Assert.Equal("C34, C27, C01", newer.ControlBoxErrors.ToString());
            Assert.Equal("---", older.ControlBoxErrors.ToString());
            // Newest first.
            var sorted = new[] { older, newer }.OrderBy(e => e).ToArray();
            // Events compare by time, so the later timestamp 90100 sorts ahead of 90061.
            Assert.Same(newer, sorted[0]);
        }

        [Fact]
        public void LifeDataAndLastTravelDataDecodeLittleEndianFields()
        {
            byte[] bytes = new byte[32];
            // Bytes 4 to 6 read little-endian give 0x015FCD, which is 90061 seconds, or 1 day, 1
            // hour, 1 minute and 1 second.
            bytes[4] = 0xCD; bytes[5] = 0x5F; bytes[6] = 0x01;   // 90061 s
            bytes[8] = 120;                                         // TimeInMove
            bytes[12] = 0x2C; bytes[13] = 0x01;                     // 300 moves up
            bytes[14] = 42;                                         // moves down
            bytes[24] = 153;                                        // 1.53 A
            // 0x2710 is 10000, read in hundredths of an ampere, like the 153 in byte 24 that gives
            // 1.53 A.
            bytes[30] = 0x10; bytes[31] = 0x27;                     // 100.00 A

            var lifeData = new ControlBoxLifeData(bytes);
            var c1LifeData = new StandControlC1LifeData(bytes);

            // Both life data classes, read through the shared interface, must decode the same 32
            // bytes to the same values.
            foreach (var data in new SELDELIA.Hardware.Common.Interfaces.IControlBoxLifeData[] { lifeData, c1LifeData })
            {
                Assert.Equal(90061, data.TimeUnderVoltage);
                Assert.Equal(new[] { 1, 1, 1, 1 }, new[] { data.Days, data.Hours, data.Minutes, data.Seconds });
                Assert.Equal(120, data.TimeInMove);
                Assert.Equal(300, data.MovesUpwards);
                Assert.Equal(42, data.MovesDownwards);
                Assert.Equal(1.53, data.MaximumPowerConsumptionWhileMovingUpwardsOfMotor1, 6);
                Assert.Equal(100.0, data.MaximumPowerConsumptionWhileMovingDownwardsOfMotor2, 6);
            }

            byte[] travel = new byte[22];
            // Bytes 4 and 5 form motor 1's position 0x0210, which is 528, and byte 6 alone gives
            // motor 2's position of 32.
            travel[4] = 0x10; travel[5] = 0x02; travel[6] = 0x20;
            travel[8] = 250; travel[10] = 3; travel[12] = 153; travel[18] = 0x2C; travel[19] = 0x01; travel[20] = 7;
            var lastTravel = new StandControlC1LastTravelData(travel);

            Assert.Equal(528, lastTravel.PositionMotor1);
            Assert.Equal(32, lastTravel.PositionMotor2);
            Assert.Equal(2.0, lastTravel.Runtime, 6);
            Assert.Equal(3, (int)lastTravel.Message);
            Assert.Equal(1.53, lastTravel.AverageCurrentMotor1, 6);
            Assert.Equal(3.0, lastTravel.MaximumCurrentMotor2, 6);
            Assert.Equal(7, lastTravel.HotCounter);
        }

        [Fact]
        public void ControlBoxStateAndErrorBytesGiveMovingReferencingAndCodes()
        {
            var box = new StandControlC1ModuleControlBox { Position = 700 };
            box.State1 = (byte)(StandControlC1ModuleControlBox.StandControlC1State1.MovesDownwards);
            Assert.True(box.IsMoving);
            Assert.Equal(700, box.Position);

            // While referencing is active, `Position` reads 0 even though 700 was set, and the
            // stopped bit counts as not moving.
            box.State1 = (byte)(StandControlC1ModuleControlBox.StandControlC1State1.ReferencingActive | StandControlC1ModuleControlBox.StandControlC1State1.Stopped);
            Assert.False(box.IsMoving);
            Assert.True(box.IsReferencing);
            Assert.True(box.HasStopped);
            Assert.Equal(0, box.Position);

            box.Error1 = 0x81;
            box.Error2 = 0x20;
            box.Error3 = 0x10;
            // Two bits in `Error1` and one each in `Error2` and `Error3` give four codes, in byte
            // order.
            Assert.Equal(new[] { Code.C34, Code.C22, Code.C81, Code.C52 }, box.Errors.Cast<StandControlC1Error>().Select(e => e.ErrorCode).ToArray());
            Assert.Equal("C34", box.Errors.First().ToString());
            // Read again, a byte's codes are replaced, and a cleared byte leaves none.
            box.Error1 = 0x01;
            box.Error2 = 0;
            Assert.Equal(new[] { Code.C34, Code.C52 }, box.Errors.Cast<StandControlC1Error>().Select(e => e.ErrorCode).ToArray());
        }

        [Fact]
        public void EventLogErrorBytesAndLogOrder()
        {
            // Each set bit in the given error byte gives one code: 0x81 has two bits set and gives
            // two codes, 0x31 has three and gives three. Byte index 5 gives no codes even when
            // every bit is set.
            Assert.Equal(new[] { Code.C30, Code.C27 }, StandControlDataEvent.ExtractErrorsFromEventData(3, 0x81).Select(e => e.ErrorCode).ToArray());
            Assert.Equal(new[] { Code.C61, Code.C81, Code.C15 }, StandControlDataEvent.ExtractErrorsFromEventData(4, 0x31).Select(e => e.ErrorCode).ToArray());
            Assert.Empty(StandControlDataEvent.ExtractErrorsFromEventData(5, 0xFF));

            var log = new StandControlDataEventLog();
            var first = new StandControlDataEvent { Timestamp = 10 };
            var second = new StandControlDataEvent { Timestamp = 20 };
            Assert.True(log.AddDataEvent(first));
            // A second add is refused both for the same instance and for a different event with
            // the same timestamp.
            Assert.False(log.AddDataEvent(first));
            Assert.False(log.AddDataEvent(new StandControlDataEvent { Timestamp = 10 }));
            Assert.True(log.AddDataEvent(second));
            log.SortDataEvents();
            // Sorting puts the newest timestamp first.
            Assert.Equal(new[] { second, first }, log.DataEvents);
        }

        [Fact]
        public void StandardDataDecodesPositionsButtonsAndStatus()
        {
            byte[] bytes = new byte[27];
            bytes[3] = 1;
            // Bytes 8 and 9 read little-endian give 0x0210, which is 528.
            bytes[8] = 0x10; bytes[9] = 0x02;
            bytes[16] = 200;
            // These two status bytes set the `SystemStatus1` flags checked below.
            // `ReferencingRequired` stays false because its bit is not set.
            bytes[18] = 0x22; bytes[19] = 0x82;
            bytes[22] = 0x18;
            bytes[24] = 5;
            bytes[26] = 1;

            var data = new StandardData(bytes);

            Assert.Equal(1, data.ModuleId);
            Assert.Equal(528, data.PositionMotor1);
            Assert.Equal(50, data.ButtonUp);
            Assert.True(data.SystemStatus1.TableIsMoving);
            Assert.True(data.SystemStatus1.MaxPositionReachedOrExceeded);
            Assert.False(data.SystemStatus1.ReferencingRequired);
            Assert.True(data.SystemStatus1.TableIsHot);
            Assert.True(data.SystemStatus1.MotorCablePulled);
            Assert.True(data.SystemStatus2.ButtonBlockade);
            Assert.True(data.SystemStatus2.CommandContradiction);
            Assert.Equal(5, data.HotCounter);
            Assert.True(data.Digital);
        }
    }
}
