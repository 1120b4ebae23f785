/*
 * A minute-precision time of day from 00:00 to 23:59, stored as two bytes. Every constructor and
 * Parse enforce that range, so equality, ordering and hashing can all work on TotalMinutes.
 * Conversions link it to TimeSpan and to raw minute counts, and Schedule uses it for window bounds
 * and periods. default(ScheduleTime) equals Zero.
 */
using System;

namespace GaldaTix.Utils
{ 
    public struct ScheduleTime : IComparable, IComparable<ScheduleTime>, IEquatable<ScheduleTime>
    {
        public static readonly ScheduleTime Zero = new ScheduleTime(0, 0);
        public static readonly ScheduleTime MinValue = Zero;
        public static readonly ScheduleTime MaxValue = new ScheduleTime(23, 59);

        private const int MinutesPerHour = 60;
        
        private readonly byte hour;
        private readonly byte minute;

        /// <summary>
        /// This splits minutes into hour and minute: 125 gives 02:05. Values of 1440 or more, and
        /// negative values, throw.
        /// </summary>
        public ScheduleTime(int minutes)
        {
            if(minutes < 0)
                throw new ArgumentOutOfRangeException("minutes");
            var h = minutes/MinutesPerHour;
            if (h > 23)
                throw new ArgumentOutOfRangeException("minutes");
            this.hour = (byte)h;
            minute = (byte)(minutes - hour * MinutesPerHour);
        }

        public ScheduleTime(int hour, int minute)
        {
            if (hour < 0 || hour > 23)
                throw new ArgumentOutOfRangeException("hour");
            if (minute < 0 || minute > 59)
                throw new ArgumentOutOfRangeException("minute");
            this.hour = (byte)hour;
            this.minute = (byte)minute;
        }

        public int Hour
        {
            get { return hour; }
        }

        public int Minute
        {
            get { return minute; }
        }

        public int TotalMinutes
        {
            get { return hour * MinutesPerHour + minute; }
        }

        /// <summary>
        /// This accepts exactly "HH:MM" with two digits on each side. Subtracting 48 (the code of
        /// '0') turns each digit character into its value, e.g. "09:45" gives 9 and 45.
        /// </summary>
        public static ScheduleTime Parse(string s)
        {
            if(string.IsNullOrEmpty(s))
                throw new ArgumentNullException("s");
            if(s.Length != 5)
                throw new FormatException("Не верный формат времени, длинна не равна 5");
            if(!char.IsDigit(s[0]))
                throw new FormatException("Не верный формат времени, первый символ часов не число");
            if(!char.IsDigit(s[1]))
                throw new FormatException("Не верный формат времени, второй символ часов не число");
            if(s[2] != ':')
                throw new FormatException("Не верный формат времени, не обнаружен разделитель часов и минут");
            if(!char.IsDigit(s[3]))
                throw new FormatException("Не верный формат времени, первый символ минут не число");
            if(!char.IsDigit(s[4]))
                throw new FormatException("Не верный формат времени, второй символ минут не число");
            var hour = (s[0] - 48) * 10 + (s[1] - 48);
            if(hour > 23)
                throw new FormatException("Не верный формат времени, часы больше чем 23");
            var minute = (s[3] - 48) * 10 + (s[4] - 48);
            if (minute > 59)
                throw new FormatException("Не верный формат времени, минуты больше чем 59");
            return new ScheduleTime(hour, minute);
        }

        /// <summary>
        /// Any parse failure, null included, gives false and 00:00.
        /// </summary>
        public static bool TryParse(string s, out ScheduleTime scheduleTime)
        {
            var result = true;
            scheduleTime = new ScheduleTime();
            try
            {
                scheduleTime = Parse(s);
            }
            catch
            {
                result = false;
            }
            return result;
        }

        public static bool operator ==(ScheduleTime a, ScheduleTime b)
        {
            return a.TotalMinutes == b.TotalMinutes;
        }

        public static bool operator !=(ScheduleTime a, ScheduleTime b)
        {
            return a.TotalMinutes != b.TotalMinutes;
        }

        public static bool operator <(ScheduleTime a, ScheduleTime b)
        {
            return a.TotalMinutes < b.TotalMinutes;
        }

        public static bool operator >(ScheduleTime a, ScheduleTime b)
        {
            return a.TotalMinutes > b.TotalMinutes;
        }

        /// <summary>
        /// The widening is lossless, since every value is a valid TimeSpan under one day.
        /// </summary>
        public static implicit operator TimeSpan(ScheduleTime scheduleTime)
        {
            return new TimeSpan(scheduleTime.hour, scheduleTime.minute, 0);
        }

        /// <summary>
        /// Only the Hours and Minutes components are used, so days and seconds are dropped. A
        /// negative span has negative components and throws.
        /// </summary>
        public static explicit operator ScheduleTime(TimeSpan timeSpan)
        {
            return new ScheduleTime(timeSpan.Hours, timeSpan.Minutes);
        }

        /// <summary>
        /// The sign is dropped and the count is capped at 23:59, so -90 gives 01:30 and 5000 gives
        /// 23:59.
        /// </summary>
        public static explicit operator ScheduleTime(int minutes)
        {
            return new ScheduleTime(Math.Min(Math.Abs(minutes), MaxValue.TotalMinutes));
        }

        public override bool Equals(object obj)
        {
            return obj is ScheduleTime && ((ScheduleTime)obj).TotalMinutes == TotalMinutes;
        }

        public override int GetHashCode()
        {
            return TotalMinutes.GetHashCode();
        }

        public override string ToString()
        {
            // The output is two-digit zero-padded "HH:MM", the form Parse reads back.
            return string.Format("{0:00}:{1:00}", hour, minute);
        }

        public int CompareTo(ScheduleTime other)
        {
            return TotalMinutes.CompareTo(other.TotalMinutes);
        }

        public bool Equals(ScheduleTime other)
        {
            return hour == other.hour && minute == other.minute;
        }

        public int CompareTo(object obj)
        {
            // Null sorts before any value, as IComparable requires; other types throw.
            if(obj == null) return 1;
            if (!(obj is ScheduleTime))
                throw new ArgumentException("Тип аргумента obj не ScheduleTime");
            return CompareTo((ScheduleTime) obj);
        }
    }
}
