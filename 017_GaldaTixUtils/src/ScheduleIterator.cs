using System;

namespace GaldaTix.Utils
{
    public sealed class ScheduleIterator
    {
        private static readonly TimeSpan OneDay = TimeSpan.FromDays(1);
        private static readonly TimeSpan MidDay = new TimeSpan(12, 0, 0);

        private readonly Schedule schedule;
        private readonly int periodMinutes;

        public ScheduleIterator(Schedule schedule) : this(schedule, DateTime.UtcNow)
        {
            
        }

        public ScheduleIterator(Schedule schedule, DateTime startTimeUtc)
        {
            if (!schedule.IsValid)
                throw new ArgumentException("Расписание в schedule должно быть валидным.");
            if (startTimeUtc.Kind != DateTimeKind.Utc)
                throw new ArgumentException("Время заданое в startTimeUtc должно быть в UTC");
            this.schedule = schedule;
            periodMinutes = this.schedule.Period.TotalMinutes;
            TryNext(startTimeUtc);
        }

        public Schedule Schedule
        {
            get { return schedule; }
        }

        public DateTime Current { get; private set; }

        /// <summary>
        /// переходит к следующей позиции в расписании
        /// </summary>
        public void Next()
        {
            var result = Current + schedule.Period;
            if (schedule.IsOnceInDay) // если задано один раз в день, то переходим к следующему дню
                result = Current + OneDay;
            // если задан период с целыми сутками, то корректируем следующее значение, таким образом,
            // чтобы оно могло оказаться в пределах от начала до (начала + период) следующих суток.
            else if (schedule.Begin == schedule.End 
                &&  Current.ToLocalTime().TimeOfDay < schedule.Begin 
                && result.ToLocalTime().TimeOfDay > schedule.Begin)
                result = (Current.ToLocalTime().Date + schedule.Begin).ToUniversalTime();
            TryNext(result);
        }

        /// <summary>
        /// задает расписанию время на которое нужно переходить
        /// </summary>
        /// <param name="startTimeUtc"></param>
        public void TryNext(DateTime startTimeUtc)
        {
            var result = startTimeUtc.ToLocalTime();
            for (var equal = false; ; )
            {
                // проверка дня месяца
                if (schedule.DayOfMonth > 0)
                {
                    if (schedule.DayOfMonth != result.Day)
                    {
                        if (schedule.DayOfMonth < result.Day)
                            result = result.AddMonths(1);
                        result = result.AddDays(schedule.DayOfMonth - result.Day).Date + schedule.Begin;
                    }
                }
                else if (!schedule.IsEveryDay && !CompareDayOfWeek(result.DayOfWeek, schedule.DayOfWeek))
                {
                    result = result.Date + OneDay + schedule.Begin;
                    equal = false;
                    continue;
                }
                if (equal) break;
                equal = true;

                if (schedule.IsOnceInDay) // если раз в сутки
                {
                    result = result.Date + schedule.Period +
                        (result.TimeOfDay > schedule.Period ? OneDay : TimeSpan.Zero); // добавляем сутки
                    continue;
                }

                var begin = result.Date + schedule.Begin;
                var end = result.Date + schedule.End;

                if (begin == end) // если и начало и конец одинаковы, значит задан полный день
                {
                    if(result < begin) begin -= OneDay;
                }
                else
                {
                    if (end < begin) // если конец раньше начала, значит задан полный переход через сутки
                    {
                        // если текущее значение дальше чем полдень, то добиваем завершение до конца суток, иначе начало 
                        if(result.TimeOfDay > MidDay) 
                            end = end + OneDay; 
                        else 
                            begin = begin - OneDay;
                    }
                    
                    if (result < begin) // если интервал в текущих сутках еще не начался
                    {
                        result = begin;
                        continue;
                    }
                    if (result > end)  // если интервал в текущих сутках уже закончился
                    {
                        result = begin + OneDay; 
                        continue;
                    }
                }
                var minutes = (result - begin).TotalMinutes;
                var aligned = minutes % periodMinutes == 0d;
                var add = aligned ? TimeSpan.Zero : (TimeSpan)schedule.Period;
                equal = aligned;
                result = begin +
                    TimeSpan.FromMinutes((int)(minutes / periodMinutes) * periodMinutes) + add;
            }
            Current = result.ToUniversalTime();
        }

        private static bool CompareDayOfWeek(DayOfWeek dow, ScheduleDayOfWeek sdow)
        {
            if ((sdow & ScheduleDayOfWeek.EveryDay) == ScheduleDayOfWeek.EveryDay)
                return true;
            var converted = CvtToOur(dow); // оригинальный enum не флаг и  опробразует это в флаг
            return ((sdow & converted) == converted); // дальше сравнится флаги
        }

        private static ScheduleDayOfWeek CvtToOur(DayOfWeek dow)
        {
            switch (dow)
            {
                case DayOfWeek.Friday:
                    return ScheduleDayOfWeek.Friday;
                case DayOfWeek.Monday:
                    return ScheduleDayOfWeek.Monday;
                case DayOfWeek.Saturday:
                    return ScheduleDayOfWeek.Saturday;
                case DayOfWeek.Sunday:
                    return ScheduleDayOfWeek.Sunday;
                case DayOfWeek.Thursday:
                    return ScheduleDayOfWeek.Thursday;
                case DayOfWeek.Tuesday:
                    return ScheduleDayOfWeek.Tuesday;
                case DayOfWeek.Wednesday:
                    return ScheduleDayOfWeek.Wednesday;
                default:
                    throw new InvalidCastException(string.Format("Unknown day of week value: {0}", dow));
            }
        }
    }
}
