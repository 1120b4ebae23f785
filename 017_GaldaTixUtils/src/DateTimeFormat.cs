namespace GaldaTix.Utils
{
  /// <summary>
  /// Форматы вывода даты и времени для <see cref="Formater"/>.
  /// </summary>
  public enum DateTimeFormat
  {
    ddMMyy,
    ddMMyyyy,
    MMddyyyy,
    yyyyMMdd,
    HHmmss,
    HHmmssfff,
    ddMMyy_HHmmss,
    ddMMyy_HHmmssfff,
    MMddyyyy_HHmmss,
    MMddyyyy_HHmmssfff,
    yyyyMMdd_HHmmss,
    yyyyMMdd_HHmmssfff,

    /// <summary>
    /// дд.мм.гггг (как ddMMyyyy).
    /// </summary>
    ddmmyyyy,

    /// <summary>
    /// мм.дд.гггг (как MMddyyyy).
    /// </summary>
    mmddyyyy,

    /// <summary>
    /// ISO (стиль 112 SQL Server): ггггммдд, без разделителя.
    /// </summary>
    ISO,

    /// <summary>
    /// Немецкий (стиль 104 SQL Server): дд.мм.гггг (как ddMMyyyy).
    /// </summary>
    German,

    /// <summary>
    /// США (стиль 101 SQL Server): мм/дд/гггг (как MMddyyyy).
    /// </summary>
    UsFmt,

    /// <summary>
    /// Дата и время для SQL: гггг-мм-дд чч:мм:сс (как yyyyMMdd_HHmmss).
    /// </summary>
    SqlDateTime,

    /// <summary>
    /// Английский: мм.дд.гггг чч:мм:сс (как MMddyyyy_HHmmss).
    /// </summary>
    English,

    /// <summary>
    /// Дата и время: дд.мм.гггг чч:мм:сс.
    /// </summary>
    DateTime,

    /// <summary>
    /// Дата и время без секунд: дд.мм.гггг чч:мм.
    /// </summary>
    LocalDateTime1,

    /// <summary>
    /// Дата и время в 24-часовом формате: дд.мм.гггг чч:мм:сс (как DateTime).
    /// </summary>
    LocalDateTime24
  }
}
