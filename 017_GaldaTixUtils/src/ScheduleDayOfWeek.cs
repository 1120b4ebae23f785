using System;

namespace GaldaTix.Utils
{
    /// <summary>
    /// Дни недели расписания (флаги). Значения хранятся в базе ("Дни недели ...") и в файлах планов.
    /// </summary>
    [Flags]
    public enum ScheduleDayOfWeek
    {
        Monday = 1,
        Tuesday = 2,
        Wednesday = 4,
        Thursday = 8,
        Friday = 16,
        Saturday = 32,
        Sunday = 64,

        /// <summary>
        /// Все дни недели.
        /// </summary>
        EveryDay = Monday | Tuesday | Wednesday | Thursday | Friday | Saturday | Sunday,

        /// <summary>
        /// Один раз в день (время задается периодом).
        /// </summary>
        OnceInDay = 128
    }
}
