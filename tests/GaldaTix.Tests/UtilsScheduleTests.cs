/*
 * Checks the schedule text format and its helpers. Parsing then printing a schedule gives back the
 * same text, and bad text fails TryParse. Old minute-based settings convert to the new form,
 * ScheduleIterator steps through run times, and Formater writes dates and numbers. The iterator
 * cases pass and expect UTC instants built from local clock times, so they hold in any time zone.
 */
using System;
using GaldaTix.Utils;
using Xunit;

namespace GaldaTix.Tests
{
    public class UtilsScheduleTests
    {
        /// <summary>
        /// The day set that the third field 031 is expected to parse to in the first test.
        /// </summary>
        private const ScheduleDayOfWeek WorkDays = ScheduleDayOfWeek.Monday | ScheduleDayOfWeek.Tuesday |
            ScheduleDayOfWeek.Wednesday | ScheduleDayOfWeek.Thursday | ScheduleDayOfWeek.Friday;

        [Fact]
        public void ScheduleIsParsedFormattedAndDescribed()
        {
            // The text reads [begin;end],period,day set. Here the schedule runs from 08:00 to
            // 20:00 every 30 minutes, on the day set that reads back as WorkDays.
            var schedule = Schedule.Parse("[08:00;20:00],00:30,031");

            Assert.Equal(new ScheduleTime(8, 0), schedule.Begin);
            Assert.Equal(new ScheduleTime(20, 0), schedule.End);
            Assert.Equal(30, schedule.Period.TotalMinutes);
            Assert.Equal(WorkDays, schedule.DayOfWeek);
            Assert.Equal("[08:00;20:00],00:30,031", schedule.ToString());
            Assert.Equal("В дни недели понедельник, вторник, среда, четверг, пятница, с 08:00 до 20:00, с периодом 00:30",
                schedule.ToTextDescription());

            // A fourth field adds a day of the month. With the window 00:00 to 00:00 and day set
            // 255, the schedule counts as both once a day and every day. The 10:15 then becomes
            // the time of the run on the 15th of each month, and the text round-trips unchanged.
            var monthly = Schedule.Parse("[00:00;00:00],10:15,255,15");
            Assert.True(monthly.IsOnceInDay && monthly.IsEveryDay);
            Assert.Equal("Каждый месяц 15 числа, в 10:15", monthly.ToTextDescription());
            Assert.Equal("[00:00;00:00],10:15,255,15", monthly.ToString());

            // With OnceInDay among the day flags, the first argument is printed as the time of the
            // single run, 10:00, and begin and end stay zero.
            var once = new Schedule(new ScheduleTime(10, 0), ScheduleTime.Zero, ScheduleTime.Zero,
                ScheduleDayOfWeek.Sunday | ScheduleDayOfWeek.OnceInDay);
            Assert.Equal("В день недели воскресенье, в 10:00", once.ToTextDescription());
        }

        /// <summary>
        /// Each case fails for one reason: an empty day set 000, a day set 256 (one past the 255
        /// accepted above), hour 25, or a missing opening bracket.
        /// </summary>
        [Theory]
        [InlineData("[08:00;20:00],00:30,000")]
        [InlineData("[08:00;20:00],00:30,256")]
        [InlineData("[25:00;20:00],00:30,031")]
        [InlineData("08:00;20:00],00:30,031")]
        public void BadScheduleTextIsRejected(string text)
        {
            Schedule schedule;
            Assert.False(Schedule.TryParse(text, out schedule));
        }

        [Fact]
        public void OldScheduleIsConvertedWhenARunFallsInsideItsWindow()
        {
            // старый вид, 10:00 - 13:00 с периодом 4 часа: запуск в 12:00 попадает в окно
            var schedule = Schedule.FromOldVersion(240, 600, 780, ScheduleDayOfWeek.EveryDay);
            // All three arguments are minutes. 240 becomes the period 04:00, 600 the begin 10:00
            // and 780 the end 13:00.
            Assert.Equal("[10:00;13:00],04:00,127", schedule.ToString());
        }

        [Fact]
        public void IteratorFindsNextRunInsideIntervalAndOnScheduledDays()
        {
            // Starting at 07:10, before the window opens, the first run is the window's begin,
            // 08:00. Next adds one period to reach 08:30. TryNext from 20:10, past the 20:00 end,
            // rolls over to 08:00 the next day.
            var everyDay = Schedule.Parse("[08:00;20:00],00:30,127");
            var iterator = new ScheduleIterator(everyDay, Utc(2024, 1, 10, 7, 10));
            Assert.Equal(Utc(2024, 1, 10, 8, 0), iterator.Current);
            iterator.Next();
            Assert.Equal(Utc(2024, 1, 10, 8, 30), iterator.Current);
            iterator.TryNext(Utc(2024, 1, 10, 20, 10));
            Assert.Equal(Utc(2024, 1, 11, 8, 0), iterator.Current);

            // 10.01.2024 - среда, следующий понедельник - 15.01.2024
            var mondays = new Schedule(new ScheduleTime(9, 0), ScheduleTime.Zero, ScheduleTime.Zero,
                ScheduleDayOfWeek.Monday | ScheduleDayOfWeek.OnceInDay);
            // A once-a-day Monday run looked up from Wednesday noon skips five days, to 09:00 on
            // the 15th.
            Assert.Equal(Utc(2024, 1, 15, 9, 0), new ScheduleIterator(mondays, Utc(2024, 1, 10, 12, 0)).Current);
        }

        [Theory]
        [InlineData(DateTimeFormat.ddMMyy_HHmmss, ".", "05.03.24 07:08:09")]
        [InlineData(DateTimeFormat.ddmmyyyy, ".", "05.03.2024")]
        [InlineData(DateTimeFormat.UsFmt, "-", "03-05-2024")]
        [InlineData(DateTimeFormat.ISO, ".", "20240305")]
        [InlineData(DateTimeFormat.SqlDateTime, "-", "2024-03-05 07:08:09")]
        [InlineData(DateTimeFormat.LocalDateTime1, ".", "05.03.2024 07:08")]
        [InlineData(DateTimeFormat.HHmmssfff, ".", "07:08:09.010")]
        public void FormaterWritesEveryDateFormat(DateTimeFormat format, string separator, string expected)
        {
            // Every case formats 5 March 2024 07:08:09.010, so day 05 and month 03 show where each
            // format places them. ISO ignores the separator and gives 20240305.
            Assert.Equal(expected, Formater.ToString(new DateTime(2024, 3, 5, 7, 8, 9, 10), format, separator));
        }

        [Fact]
        public void FormaterWritesDatesAndNumbersIndependentOfCulture()
        {
            // The decimal overload writes a point. Passing true with the double writes a comma
            // instead. The expected text does not depend on the thread culture.
            Assert.Equal("05.03.2024", Formater.ToString(new DateTime(2024, 3, 5)));
            Assert.Equal("1234.5", Formater.ToString(1234.5m));
            Assert.Equal("1234,5", Formater.ToString(1234.5, true));
        }

        private static DateTime Utc(int year, int month, int day, int hour, int minute)
        {
            // Builds the local wall-clock time and converts it to UTC, the form in which the
            // iterator takes and returns instants.
            return new DateTime(year, month, day, hour, minute, 0, DateTimeKind.Local).ToUniversalTime();
        }
    }
}
