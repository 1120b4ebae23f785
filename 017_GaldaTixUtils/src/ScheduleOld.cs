/*
 * A mutable, minute-based schedule: Period, Begin and End are counts of minutes since midnight,
 * and DayOfWeek is a day mask. IsValid checks the window order, a non-zero period, at least one
 * day, and that some period tick counted from midnight lands inside the window.
 * Schedule.FromOldVersion relies on that check before converting. ToTextDescription and ToString
 * render the same data as Russian text and as a compact form with English enum names.
 */
using System;
using System.Linq;
using System.Text;

namespace GaldaTix.Utils
{
    public struct ScheduleOld
    {
        /// <summary>
        /// These are the same acceptance masks Schedule uses: the day mask passes when it holds
        /// every bit of one entry.
        /// </summary>
        private static readonly ScheduleDayOfWeek[] Days = new[]
                                                               {
                                                                   ScheduleDayOfWeek.Monday, ScheduleDayOfWeek.Tuesday,
                                                                   ScheduleDayOfWeek.Wednesday,
                                                                   ScheduleDayOfWeek.Thursday, ScheduleDayOfWeek.Friday,
                                                                   ScheduleDayOfWeek.Saturday, ScheduleDayOfWeek.Sunday,
                                                                   ScheduleDayOfWeek.EveryDay
                                                               };

        /// <summary>
        /// this() zero-initialises the auto-properties' backing fields, which a struct constructor
        /// must do before it can call the property setters.
        /// </summary>
        public ScheduleOld(int period, int begin, int end, ScheduleDayOfWeek dayOfWeek)
            : this()
        {
            Period = period;
            Begin = begin;
            End = end;
            DayOfWeek = dayOfWeek;
        }

        /// <summary>
        /// Period is in minutes. Ticks fall at multiples of Period counted from midnight, not from
        /// Begin, which is why the description says counting starts at 00:00.
        /// </summary>
        public int Period { get; set; }

        /// <summary>
        /// Begin and End are minutes since midnight; equal values mean there is no time limit.
        /// </summary>
        public int Begin { get; set; }

        public int End { get; set; }

        public ScheduleDayOfWeek DayOfWeek { get; set; }

        public bool EveryDay
        {
            get { return (DayOfWeek & ScheduleDayOfWeek.EveryDay) == ScheduleDayOfWeek.EveryDay; }
        }

        public bool Valid
        {
            get { return IsValid(this); }
        }

        /// <summary>
        /// The rules are checked in order, and the first failing one returns false.
        /// </summary>
        public static bool IsValid(ScheduleOld schedule)
        {
            // время начала больше чем конец
            if (schedule.Begin > schedule.End)
                return false;
            // нуль периода
            if (schedule.Period == 0)
                return false;

            // ни одного дня недели на задано
            var isDayOfWeekValid = false;

            foreach (var flag in Days)
            {
                if ((schedule.DayOfWeek & flag) == flag)
                {
                    isDayOfWeekValid = true;
                    break;
                }
            }

            if (!isDayOfWeekValid)
                return false;
            // This accepts a Begin that lies exactly on a tick, e.g. Begin 600 with Period 60.
            if (schedule.Begin % schedule.Period == 0) // кратно периоду
                return true;
            // Failing that, the final test rounds Begin up to the next multiple of Period and
            // requires it to be before End. For 10:00-13:00 with period 12:00, (600 + 719) / 720 *
            // 720 = 720, and 720 < 780, so the schedule is valid. With End 700 it would be
            // invalid.
            if (schedule.Begin == schedule.End) // и начало и конец суток
                return true;
            // расписание "10:00 - 13:00, период 12:00" Верно
            return (schedule.Begin + schedule.Period - 1) / schedule.Period * schedule.Period < schedule.End; 
        }

        /// <summary>
        /// This has the same shape as Schedule's text, but it always has a window and period part
        /// and always notes that counting starts from 00:00.
        /// </summary>
        public string ToTextDescription()
        {
            var sb = new StringBuilder();
            if (!Valid)
            {
                sb.Append("Не допустимое значение");
            }
            else
            {
                if (EveryDay)
                {
                    sb.Append("Каждый день");
                }
                else
                {
                    // HowMatchDays throws on EveryDay, which the branch above already excludes.
                    sb.Append(HowMatchDays(DayOfWeek) == 1 ? "В день недели " : "В дни недели ");
                    sb.Append(DayOfWeekToText(DayOfWeek));
                }
                if (Begin == End)
                {
                    sb.Append(", без ограничений времени дня");
                }
                else
                {
                    sb.AppendFormat(", с {0} до {1}", MinutesToString(Begin), MinutesToString(End));
                }
                // Minutes are shown as HH:mm, built from the TimeSpan hours and minutes.
                sb.AppendFormat(", с периодом {0}", MinutesToString(Period));
                sb.Append(" (отсчет начинается с 00:00)");
            }
            return sb.ToString();
        }


        /// <summary>
        /// This delegates to Equals(object), so right is boxed.
        /// </summary>
        public static bool operator ==(ScheduleOld left, ScheduleOld right)
        {
            return left.Equals(right);
        }

        public static bool operator !=(ScheduleOld left, ScheduleOld right)
        {
            return !(left == right);
        }

        public override bool Equals(object obj)
        {
            if (!(obj is ScheduleOld)) return false;
            var schedule = (ScheduleOld)obj;
            return Period == schedule.Period 
                && Begin == schedule.Begin 
                && End == schedule.End 
                && DayOfWeek == schedule.DayOfWeek;
        }

        public override int GetHashCode()
        {
            // This XORs the same fields Equals compares.
            return Period.GetHashCode() ^ Begin.GetHashCode() ^ End.GetHashCode() ^ DayOfWeek.GetHashCode();
        }

        /// <summary>
        /// The numbers are unpadded: Period 90, Begin 540, End 1080 give "1:30 [9:0;18:0] (", then
        /// day names or "Every day", then ")".
        /// </summary>
        public override string ToString()
        {

            var period = TimeSpan.FromMinutes(Period);
            var begin = TimeSpan.FromMinutes(Begin);
            var end = TimeSpan.FromMinutes(End);
            var result = new StringBuilder();
            result.AppendFormat("{0}:{1} [{2}:{3};{4}:{5}] (", period.Hours, period.Minutes,
                                begin.Hours, begin.Minutes, end.Hours, end.Minutes);
            if ((DayOfWeek & ScheduleDayOfWeek.EveryDay) == ScheduleDayOfWeek.EveryDay)
            {
                result.Append("Every day");
            }
            else
            {
                var first = true;
                foreach (object value in Enum.GetValues(typeof(ScheduleDayOfWeek)))
                {
                    var day = (ScheduleDayOfWeek)value;
                    // This skips EveryDay and any member containing all its bits. Names come from
                    // Enum.GetName in ascending value order.
                    if ((day & ScheduleDayOfWeek.EveryDay) != ScheduleDayOfWeek.EveryDay)
                    {
                        if ((DayOfWeek & day) == day)
                        {
                            if (!first) result.Append(',');
                            first = false;
                            result.Append(Enum.GetName(typeof(ScheduleDayOfWeek), value));
                        }
                    }
                }
            }
            result.Append(')');
            return result.ToString();
        }

        /// <summary>
        /// This counts the set flags passed on by ForEachScheduleDayOfWeek and rejects the EveryDay
        /// value.
        /// </summary>
        private static int HowMatchDays(ScheduleDayOfWeek dayOfWeek)
        {
            if (ScheduleDayOfWeek.EveryDay == (dayOfWeek & ScheduleDayOfWeek.EveryDay))
                throw new ArgumentException(string.Format("Не правильный аргумент dayOfWeek: {0}", dayOfWeek));
            var count = 0;
            ForEachScheduleDayOfWeek(flag =>
            {
                if ((dayOfWeek & flag) == flag) ++count;
            }
            );
            return count;
        }

        /// <summary>
        /// Unlike Schedule's version, only EveryDay is skipped, so every other member is passed to
        /// the action.
        /// </summary>
        private static void ForEachScheduleDayOfWeek(Action<ScheduleDayOfWeek> action)
        {
            if (action == null) throw new ArgumentNullException("action");
            foreach (var day in Enum.GetValues(typeof(ScheduleDayOfWeek)))
            {
                var result = (ScheduleDayOfWeek)day;
                if (result != ScheduleDayOfWeek.EveryDay)
                    action(result);
            }
        }

        /// <summary>
        /// A set member other than the seven weekdays hits the default branch and throws.
        /// </summary>
        private static string DayOfWeekToText(ScheduleDayOfWeek dayOfWeek)
        {
            var result = new StringBuilder();
            var first = true;
            ForEachScheduleDayOfWeek(flag =>
            {
                if ((dayOfWeek & flag) != flag) return;
                if (!first) result.Append(", ");
                first = false;
                switch (flag)
                {
                    case ScheduleDayOfWeek.Monday:
                        result.Append("понедельник");
                        break;
                    case ScheduleDayOfWeek.Tuesday:
                        result.Append("вторник");
                        break;
                    case ScheduleDayOfWeek.Wednesday:
                        result.Append("среда");
                        break;
                    case ScheduleDayOfWeek.Thursday:
                        result.Append("четверг");
                        break;
                    case ScheduleDayOfWeek.Friday:
                        result.Append("пятница");
                        break;
                    case ScheduleDayOfWeek.Saturday:
                        result.Append("суббота");
                        break;
                    case ScheduleDayOfWeek.Sunday:
                        result.Append("воскресенье");
                        break;
                    default:
                        throw new InvalidCastException(
                                             string.Format("Не допустимое значение ScheduleDayOfWeek: {0}", flag));
                }
            }
            );
            return result.ToString();
        }

        /// <summary>
        /// TimeSpan.Hours ignores whole days, so 1500 minutes prints as "01:00".
        /// </summary>
        private static string MinutesToString(int minutes)
        {
            return TimeSpanToString(TimeSpan.FromMinutes(minutes));
        }

        private static string TimeSpanToString(TimeSpan span)
        {
            var str = new StringBuilder();
            str.Append(span.Hours.ToString("00"));
            str.Append(':');
            str.Append(span.Minutes.ToString("00"));
            return str.ToString();
        }
    }
}
