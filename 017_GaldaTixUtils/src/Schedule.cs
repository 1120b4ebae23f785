/*
 * Models a recurring run plan: a time-of-day window (begin, end) with a step period, active on the
 * days picked by a ScheduleDayOfWeek mask or on one day of the month. Parse reads, and ToString
 * writes, the fixed text layout "[HH:MM;HH:MM],HH:MM,DDD" with an optional ",D" day of month, so a
 * formatted value parses back to an equal one. FromOldVersion converts the minute-based
 * ScheduleOld and recomputes the period when the window is bounded. Validate decides IsValid,
 * which gates ToTextDescription's Russian wording and which ScheduleIterator requires before it
 * walks the actual run times.
 */
using System;
using System.Text;

namespace GaldaTix.Utils
{
    public struct Schedule
    {
        /// <summary>
        /// These are the masks Validate accepts. A day mask passes when it contains every bit of at
        /// least one entry, so a single weekday or the full EveryDay value is enough.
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
        /// This is the step between runs inside the window. When the OnceInDay flag is set, it is
        /// instead the time of day of the single daily run, which is how ToTextDescription and
        /// ScheduleIterator read it.
        /// </summary>
        private readonly ScheduleTime period;
        /// <summary>
        /// This is a local time-of-day window. Begin equal to end means there is no daily limit and
        /// counting is anchored at begin. ScheduleIterator treats an end earlier than begin as a
        /// window that crosses midnight.
        /// </summary>
        private readonly ScheduleTime begin;
        private readonly ScheduleTime end;
        private readonly ScheduleDayOfWeek dayOfWeek;
        /// <summary>
        /// Zero means there is no monthly day, so the day mask decides. A value from 1 to 31 makes
        /// the schedule monthly.
        /// </summary>
        private readonly int dayOfMonth;

        /// <summary>
        /// A day of month of 0 yields a schedule driven only by the day-of-week mask.
        /// </summary>
        public Schedule(ScheduleTime period, ScheduleTime begin, ScheduleTime end, ScheduleDayOfWeek dayOfWeek)
            : this(period, begin, end, dayOfWeek, 0)
        {
        }

        public Schedule(ScheduleTime period, ScheduleTime begin, ScheduleTime end, ScheduleDayOfWeek dayOfWeek, int dayOfMonth)
        {
            this.period = period;
            this.begin = begin;
            this.end = end;
            this.dayOfWeek = dayOfWeek;
            this.dayOfMonth = dayOfMonth;
            // Out-of-range days are reset instead of rejected: 40 or -1 become 0, which turns the
            // value into a weekly schedule.
            if (dayOfMonth > 31 || dayOfMonth < 0) this.dayOfMonth = 0;
        }

        public ScheduleTime Begin
        {
            get { return begin; }
        }

        public ScheduleTime End
        {
            get { return end; }
        }

        public ScheduleTime Period
        {
            get { return period; }
        }

        public ScheduleDayOfWeek DayOfWeek
        {
            get { return dayOfWeek; }
        }

        public int DayOfMonth
        {
            get { return dayOfMonth; }
        }

        /// <summary>
        /// This is recomputed on every read. All fields are readonly, so the answer is fixed for
        /// one instance.
        /// </summary>
        public bool IsValid
        {
            get { return Validate(); }
        }

        public bool IsEveryDay
        {
            // All EveryDay bits must be set; a partial overlap does not count.
            get { return (DayOfWeek & ScheduleDayOfWeek.EveryDay) == ScheduleDayOfWeek.EveryDay; }
        }

        public bool IsOnceInDay
        {
            get { return (dayOfWeek & ScheduleDayOfWeek.OnceInDay) == ScheduleDayOfWeek.OnceInDay; }
        }

        public bool IsMonthly
        {
            // This uses the same 1..31 range the constructor enforces.
            get { return dayOfMonth > 0 && dayOfMonth < 32; }
        }

        /// <summary>
        /// The comparison is field by field and matches Equals, so == and Equals agree.
        /// </summary>
        public static bool operator ==(Schedule a, Schedule b)
        {
            return a.begin == b.begin && a.end == b.end && a.period == b.period 
                && a.dayOfWeek == b.dayOfWeek && a.dayOfMonth == b.dayOfMonth;
        }

        public static bool operator !=(Schedule a, Schedule b)
        {
            return a.begin != b.begin || a.end != b.end || a.period != b.period 
                || a.dayOfWeek != b.dayOfWeek || a.dayOfMonth != b.dayOfMonth;
        }

        /// <summary>
        /// Any exception from Parse, including the one for a null or empty string, becomes false,
        /// and schedule is left as default(Schedule).
        /// </summary>
        public static bool TryParse(string s, out Schedule schedule)
        {
            schedule = new Schedule();
            try
            {
                schedule = Parse(s);
            }
            catch
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Positions are fixed: '[' at 0, begin at 1-5, ';' at 6, end at 7-11, ']' at 12, ',' at
        /// 13, period at 14-18, ',' at 19, a three-digit day mask at 20-22, and an optional day of
        /// month read from index 24 to the end, e.g. "[08:00;20:00],00:30,031,15". Each failing
        /// part is rethrown as FormatException with the inner exception kept.
        /// </summary>
        public static Schedule Parse(string s)
        {
            if (string.IsNullOrEmpty(s))
                throw new ArgumentNullException("s");
            // Length 23 is the layout without a day of month; 25 and 26 add a one- or two-digit
            // day. Any other length fails here before the fixed-index character checks below run.
            if (s.Length != 22 && s.Length != 23 && s.Length != 25 && s.Length != 26)
                throw new FormatException("Не верный формат расписания, длинна не равна 22, 23, 25 или 26");
            if (s[0] != '[')
                throw new FormatException("Не верный формат расписания, не обнаружена открывающаяся скобка '['.");
            ScheduleTime begin;
            try
            {
                begin = ScheduleTime.Parse(s.Substring(1, 5));
            }
            catch (Exception ex)
            {
                throw new FormatException("Не верный формат расписания, ошибка в начальном времени.", ex);
            }
            if (s[6] != ';')
                throw new FormatException("Не верный формат расписания, не обнаружен разделитель ';' между начальным и конечным временем.");
            ScheduleTime end;
            try
            {
                end = ScheduleTime.Parse(s.Substring(7, 5));
            }
            catch (Exception ex)
            {
                throw new FormatException("Не верный формат расписания, ошибка в конечном времени.", ex);
            }
            if (s[12] != ']')
                throw new FormatException("Не верный формат расписания, не обнаружена закрывающаяся скобка ']'.");
            if(s[13] != ',')
                throw new FormatException("Не верный формат расписания, не обнаружена запятая ',' после определения интервала.");
            ScheduleTime period;
            try
            {
                period = ScheduleTime.Parse(s.Substring(14, 5));
            }
            catch (Exception ex)
            {
                throw new FormatException("Не верный формат расписания, ошибка в определении периода.", ex);
            }
            if (s[19] != ',')
                throw new FormatException("Не верный формат расписания, не обнаружена запятая ',' после определения периода.");
            int days;
            try
            {
                // The three characters are parsed as a decimal integer, so "031" gives 31, which
                // is then cast to the day mask.
                days = int.Parse(s.Substring(20, 3));
            }
            catch (Exception ex)
            {
                throw new FormatException("Не верный формат расписания, ошибка в определении дня недели.", ex);
            }
            // The mask must fit 1..255, so 0 (no days) and larger values are rejected.
            if (days > 255 || days <= 0)
                throw new FormatException("Не верный формат расписания, ошибка в определении дня недели, " +
                                          "значение больше 255, или меньше или равно нулю");
            int day = 0;
            // The character at index 23 is taken as the separator and is not inspected. The digits
            // after it go through the constructor, so ",45" ends up as 0 and the result is a
            // weekly schedule.
            if (s.Length > 24)
            {
                try
                {
                    day = int.Parse(s.Substring(24));
                }
                catch (Exception ex)
                {
                    throw new FormatException("Не верный формат расписания, ошибка в определении дня месяца.", ex);
                }
            }
            // The constructor takes the period first, although the text gives the window first.
            return new Schedule(period, begin, end, (ScheduleDayOfWeek)days, day);
        }
        
        public static Schedule FromOldVersion(int period, int begin, int end, ScheduleDayOfWeek daysOfWeek)
        {
            return FromOldVersion(new ScheduleOld(period, begin, end, daysOfWeek));
        }

        /// <summary>
        /// Old schedules count periods from midnight, so for a bounded window the new period is
        /// spread over the ticks that fall inside it. Example: Begin 60, End 180, Period 90 gives
        /// ticks at 0, 90 and 180. Only 90 lies in [60, 180), so count is 1 and p = (int)(1 + 120 /
        /// 1) = 121 minutes, i.e. 02:01. Invalid old schedules throw ArgumentException.
        /// </summary>
        public static Schedule FromOldVersion(ScheduleOld old)
        {
            if (!old.Valid) 
                throw new ArgumentException("Расписания в старом виде не корректное.");
                      
            int p = old.Period;

            // The recomputation runs only for a non-empty window whose period is at least the
            // begin offset. Otherwise the old period is copied unchanged.
            if (old.Begin != old.End && old.Period >= old.Begin)
            {
                var begin = DateTime.MinValue + TimeSpan.FromMinutes(old.Begin);
                var end = DateTime.MinValue + TimeSpan.FromMinutes(old.End);
                var now = DateTime.MinValue;
                var period = TimeSpan.FromMinutes(old.Period);
                var count = 0;
                // This loop counts midnight-anchored ticks t with begin <= t < end.
                while (now < end)
                {
                    if (now >= begin) ++count;
                    now += period;
                }
                p = (int)(TimeSpan.FromMinutes(1).TotalMinutes
                                + (end - begin).TotalMinutes / count);
            }
            // ScheduleTime(int) throws for 1440 minutes or more, so p must stay within one day.
            // The day of month comes out as 0.
            return new Schedule(new ScheduleTime(p), new ScheduleTime(old.Begin), new ScheduleTime(old.End),
                old.DayOfWeek);
        }
    
        /// <summary>
        /// The text is built as a day part (monthly, every day, or listed weekdays) followed by a
        /// time part (a single daily time, or the window and period). An invalid schedule yields
        /// only the invalid-value text.
        /// </summary>
        public string ToTextDescription()
        {
            var sb = new StringBuilder();
            if (!IsValid)
            {
                sb.Append("Не допустимое значение");
            }
            else
            {
                if (IsMonthly)
                {
                    sb.Append(string.Format("Каждый месяц {0} числа", dayOfMonth));
                }
                else if (IsEveryDay)
                {
                    sb.Append("Каждый день");
                }
                else
                {
                    // DaysCount throws on the EveryDay value, which the branch above already
                    // excludes. One set day chooses the singular wording, several the plural.
                    sb.Append(DaysCount(DayOfWeek) == 1 ? "В день недели " : "В дни недели ");
                    sb.Append(DayOfWeekToText(DayOfWeek));
                }

                // For once-in-day schedules, Period is printed as the run time.
                if (IsOnceInDay)
                {
                    sb.AppendFormat(", в {0}", Period);
                }
                else if (Period == ScheduleTime.Zero)
                {
                    sb.Append("Не допустимое значение");
                }
                else
                {
                    if (Begin == End)
                    {
                        sb.Append(", без ограничений времени дня");
                    }
                    else
                    {
                        sb.AppendFormat(", с {0} до {1}", Begin, End);
                    }
                    sb.AppendFormat(", с периодом {0}", Period);
                    // For a whole-day schedule the counting start is Begin, so it is noted after
                    // the period.
                    if (Begin == End)
                    {
                        sb.AppendFormat(" (отсчет начинается с {0})", Begin);
                    }
                }
            }
            return sb.ToString();
        }

        public override bool Equals(object obj)
        {
            if (!(obj is Schedule)) return false;
            var schedule = (Schedule)obj;
            return begin == schedule.begin && end == schedule.end &&
                   period == schedule.period && DayOfWeek == schedule.DayOfWeek && dayOfMonth == schedule.dayOfMonth;
        }

        public override int GetHashCode()
        {
            // This XORs the same fields Equals compares, so equal schedules hash alike.
            return begin.GetHashCode() ^ end.GetHashCode() ^ period.GetHashCode() ^ DayOfWeek.GetHashCode() ^ dayOfMonth.GetHashCode();
        }

        public override string ToString()
        {
            // This produces Parse's layout: the mask is zero-padded to three digits, and the day
            // of month is appended only when positive, e.g. "[08:00;20:00],00:30,031" or
            // "[08:00;20:00],00:30,031,15".
            return string.Format("[{0};{1}],{2},{3:000}{4}", begin, end, period, (int)dayOfWeek, dayOfMonth > 0 ? "," + dayOfMonth : "");
        }

        private bool Validate()
        {
            // A zero period is rejected before the monthly check, so even a monthly schedule needs
            // a period unless OnceInDay is set.
            if (!IsOnceInDay && Period == ScheduleTime.Zero) return false;

            var valid = dayOfMonth > 0 && dayOfMonth < 32;
            // A monthly schedule needs no weekday flags.
            if(valid) return true;

            var isDayOfWeekValid = false;

            foreach (var flag in Days)
            {
                if ((DayOfWeek & flag) == flag)
                {
                    isDayOfWeekValid = true;
                    break;
                }
            }
                
            return isDayOfWeekValid;
        }

        /// <summary>
        /// This counts the individual day flags set in the mask. Callers must exclude the EveryDay
        /// value, which throws here.
        /// </summary>
        private static int DaysCount(ScheduleDayOfWeek dayOfWeek)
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

        private static void ForEachScheduleDayOfWeek(Action<ScheduleDayOfWeek> action)
        {
            if (action == null) throw new ArgumentNullException("action");
            // Enum.GetValues returns members in ascending value order, and EveryDay and OnceInDay
            // are skipped.
            foreach (var day in Enum.GetValues(typeof(ScheduleDayOfWeek)))
            {
                var result = (ScheduleDayOfWeek) day;
                if(result != ScheduleDayOfWeek.EveryDay && result != ScheduleDayOfWeek.OnceInDay)
                    action(result);
            }
        }

        /// <summary>
        /// This joins the Russian names of the set days with ", ", in enum value order.
        /// </summary>
        private static string DayOfWeekToText(ScheduleDayOfWeek dayOfWeek)
        {
            var result = new StringBuilder();
            var first = true;
            ForEachScheduleDayOfWeek(flag =>
                {
                    if((dayOfWeek & flag) != flag) return;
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
                            // Any other enum member whose bits are all set in the mask reaches
                            // this branch and throws.
                            throw new InvalidCastException(
                                                 string.Format("Не допустимое значение ScheduleDayOfWeek: {0}", flag));                
                    }
                }
            );
            return result.ToString();
        }
    }
}
