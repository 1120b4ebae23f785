-- Замена MS SQL Server (stubs/SqlServer): затравка базы Маркет для заданий Менеджера (008) — права на новые
-- объекты после скрипта, отключение обменов после восстановления базы, анализ загрузки (010): протоколы загрузки
-- ЦП (по трассировке сервера) и блокировок (по sysprocesses), их запуск, завершение и рейтинги.

-- Права роли Market_Client на все таблицы, представления и процедуры базы (после выполнения скрипта)
CREATE PROCEDURE [dbo].[Предоставление_прав_для_новых_объектов]
AS
	DECLARE @Объект nvarchar(128), @Тип char(2)
	SELECT name, type INTO #Объекты FROM sysobjects WHERE type IN ('U', 'V', 'P') AND name NOT LIKE N'sys%'
	WHILE EXISTS (SELECT * FROM #Объекты)
	BEGIN
		SELECT TOP 1 @Объект = name, @Тип = type FROM #Объекты
		IF @Тип = 'P'
			EXEC (N'GRANT EXECUTE ON [' + @Объект + N'] TO [Market_Client]')
		ELSE
			EXEC (N'GRANT SELECT, INSERT, UPDATE, DELETE ON [' + @Объект + N'] TO [Market_Client]')
		DELETE FROM #Объекты WHERE name = @Объект
	END
GO

-- Восстановленная база не начинает обмены сама: все настройки обменов выключаются
CREATE PROCEDURE [dbo].[Отключение_служб_обмена]
AS
	UPDATE [mb_Обмен_с_КПК] SET [Активный] = 0
	UPDATE [chicagoНастройки] SET [Активный] = 0
	UPDATE [vedkНастройки] SET [Активный] = 0
	UPDATE [VeerouteНастройки] SET [Активный] = 0
	UPDATE [egaisExchange] SET [Активный] = 0
	UPDATE [Веб магазины] SET [Активный] = 0
	UPDATE [Схемы Обмена] SET [Активная] = 0
GO

-- Протокол загрузки: операции сервера, превысившие критерии по ЦП и времени выполнения
CREATE TABLE [dbo].[Протокол загрузки сервера] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Время] datetime NOT NULL DEFAULT (GETDATE()),
	[Пользователь] nvarchar(128) NULL,
	[Компьютер] nvarchar(128) NULL,
	[Начало выполнения] datetime NULL,
	[Конец выполнения] datetime NULL,
	[ЦП] int NOT NULL DEFAULT (0),
	[Время выполнения, ms] int NOT NULL DEFAULT (0),
	[Операция] nvarchar(128) NULL,
	[Текст] nvarchar(max) NULL,
	[Приложение] nvarchar(128) NULL
)
GO

-- Протокол блокировок: процессы базы, ждущие другой процесс
CREATE TABLE [dbo].[Протокол блокировок] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Время] datetime NOT NULL DEFAULT (GETDATE()),
	[Пользователь] nvarchar(128) NULL,
	[Компьютер] nvarchar(128) NULL,
	[Операция] nvarchar(128) NULL,
	[Блокирующий процесс] int NULL,
	[Ожидание, ms] int NOT NULL DEFAULT (0)
)
GO

-- Идущие протоколирования: вид ('ЦП', 'Блокировки'), процесс, который его ведёт, трассировка и её файл
CREATE TABLE [dbo].[Протоколирование] (
	[Вид] nvarchar(20) NOT NULL PRIMARY KEY,
	[Код процесса] int NOT NULL,
	[Код трассировки] int NULL,
	[Файл] nvarchar(260) NULL,
	[Завершить] bit NOT NULL DEFAULT (0)
)
GO

-- Протоколирование загрузки ЦП: трассировка пакетов и вызовов процедур базы с ЦП не меньше @Критерии_ЦП_ms и
-- временем не меньше @Критерии_Время_выполнения_ms (кроме самого анализа); каждые полсекунды новые события
-- переносятся в протокол. Процедура работает до завершения (Протоколирование_загрузки_ЦП_завершение).
CREATE PROCEDURE [dbo].[Протоколирование_загрузки_ЦП_запуск]
	@Критерии_ЦП_ms int,
	@Критерии_Время_выполнения_ms int,
	@Сообщение varchar(300) OUTPUT
AS
	DECLARE @Трассировка int, @Результат int, @Файл nvarchar(260), @Длительность bigint, @База nvarchar(128), @Последнее bigint, @Завершить bit
	IF EXISTS (SELECT * FROM [Протоколирование] x JOIN master.dbo.sysprocesses p ON p.spid = x.[Код процесса] WHERE x.[Вид] = N'ЦП')
	BEGIN
		SET @Сообщение = 'Протоколирование загрузки уже запущено'
		RETURN 1
	END
	DELETE FROM [Протоколирование] WHERE [Вид] = N'ЦП'
	SET @Файл = N'Протокол_ЦП_' + DB_NAME() + N'_' + CONVERT(nvarchar(8), GETDATE(), 112) + REPLACE(CONVERT(nvarchar(12), GETDATE(), 114), N':', N'')
	EXEC @Результат = sp_trace_create @Трассировка OUTPUT, 0, @Файл
	IF @Результат <> 0
	BEGIN
		SET @Сообщение = 'Не удалось создать трассировку, код ' + CONVERT(varchar(10), @Результат)
		RETURN 1
	END
	SET @Длительность = @Критерии_Время_выполнения_ms * 1000
	SET @База = DB_NAME()
	EXEC sp_trace_setevent @Трассировка, 10, 1, 1
	EXEC sp_trace_setevent @Трассировка, 12, 1, 1
	EXEC sp_trace_setfilter @Трассировка, 18, 0, 4, @Критерии_ЦП_ms
	EXEC sp_trace_setfilter @Трассировка, 13, 0, 4, @Длительность
	EXEC sp_trace_setfilter @Трассировка, 35, 0, 0, @База
	EXEC sp_trace_setfilter @Трассировка, 10, 0, 7, N'Market Manager Analysis%'
	EXEC sp_trace_setstatus @Трассировка, 1
	INSERT INTO [Протоколирование] ([Вид], [Код процесса], [Код трассировки], [Файл]) VALUES (N'ЦП', @@SPID, @Трассировка, @Файл + N'.trc')
	SET @Последнее = 0
	SET @Завершить = 0
	WHILE @Завершить = 0
	BEGIN
		WAITFOR DELAY '00:00:00.500'
		-- флаг читается до переноса: перенос после него берёт всё, что было до завершения
		IF EXISTS (SELECT * FROM [Протоколирование] WHERE [Вид] = N'ЦП' AND [Завершить] = 1) SET @Завершить = 1
		INSERT INTO [Протокол загрузки сервера] ([Время], [Пользователь], [Компьютер], [Начало выполнения], [Конец выполнения], [ЦП],
			[Время выполнения, ms], [Операция], [Текст], [Приложение])
		SELECT GETDATE(), LoginName, HostName, StartTime, EndTime, CPU, Duration / 1000, ISNULL(ObjectName, LEFT(LTRIM(TextData), 128)), TextData, ApplicationName
		FROM fn_trace_gettable(@Файл + N'.trc', DEFAULT) WHERE EventSequence > @Последнее
		SELECT @Последнее = ISNULL(MAX(EventSequence), @Последнее) FROM fn_trace_gettable(@Файл + N'.trc', DEFAULT)
	END
	EXEC sp_trace_setstatus @Трассировка, 0
	EXEC sp_trace_setstatus @Трассировка, 2
	DELETE FROM [Протоколирование] WHERE [Вид] = N'ЦП'
	RETURN 0
GO

-- Завершение протоколирования загрузки: ждёт, пока процесс протоколирования перенесёт последние события
-- (до 10 с); если он прерван, закрывает трассировку сама
CREATE PROCEDURE [dbo].[Протоколирование_загрузки_ЦП_завершение]
	@Сообщение varchar(300) OUTPUT
AS
	DECLARE @Трассировка int, @Ждать int
	UPDATE [Протоколирование] SET [Завершить] = 1 WHERE [Вид] = N'ЦП'
	SET @Ждать = 0
	WHILE @Ждать < 100 AND EXISTS (SELECT * FROM [Протоколирование] x JOIN master.dbo.sysprocesses p ON p.spid = x.[Код процесса] WHERE x.[Вид] = N'ЦП')
	BEGIN
		WAITFOR DELAY '00:00:00.100'
		SET @Ждать = @Ждать + 1
	END
	SELECT @Трассировка = [Код трассировки] FROM [Протоколирование] WHERE [Вид] = N'ЦП'
	IF @Трассировка IS NOT NULL
	BEGIN
		EXEC sp_trace_setstatus @Трассировка, 0
		EXEC sp_trace_setstatus @Трассировка, 2
		DELETE FROM [Протоколирование] WHERE [Вид] = N'ЦП'
		SET @Сообщение = 'Протоколирование загрузки было прервано'
	END
	RETURN 0
GO

-- Протоколирование блокировок: каждые полсекунды процессы базы, ждущие другой процесс (sysprocesses.blocked),
-- записываются в протокол; процедура работает до завершения
CREATE PROCEDURE [dbo].[Протоколирование_блокировок_запуск]
	@Сообщение varchar(300) OUTPUT
AS
	DECLARE @Завершить bit
	IF EXISTS (SELECT * FROM [Протоколирование] x JOIN master.dbo.sysprocesses p ON p.spid = x.[Код процесса] WHERE x.[Вид] = N'Блокировки')
	BEGIN
		SET @Сообщение = 'Протоколирование блокировок уже запущено'
		RETURN 1
	END
	DELETE FROM [Протоколирование] WHERE [Вид] = N'Блокировки'
	INSERT INTO [Протоколирование] ([Вид], [Код процесса]) VALUES (N'Блокировки', @@SPID)
	SET @Завершить = 0
	WHILE @Завершить = 0
	BEGIN
		IF EXISTS (SELECT * FROM [Протоколирование] WHERE [Вид] = N'Блокировки' AND [Завершить] = 1) SET @Завершить = 1
		INSERT INTO [Протокол блокировок] ([Время], [Пользователь], [Компьютер], [Операция], [Блокирующий процесс], [Ожидание, ms])
		SELECT GETDATE(), RTRIM(loginame), RTRIM(hostname), RTRIM(cmd), blocked, waittime
		FROM master.dbo.sysprocesses WHERE blocked <> 0 AND dbid = DB_ID()
		IF @Завершить = 0 WAITFOR DELAY '00:00:00.500'
	END
	DELETE FROM [Протоколирование] WHERE [Вид] = N'Блокировки'
	RETURN 0
GO

CREATE PROCEDURE [dbo].[Протоколирование_блокировок_завершение]
	@Сообщение varchar(300) OUTPUT
AS
	DECLARE @Ждать int
	UPDATE [Протоколирование] SET [Завершить] = 1 WHERE [Вид] = N'Блокировки'
	SET @Ждать = 0
	WHILE @Ждать < 100 AND EXISTS (SELECT * FROM [Протоколирование] x JOIN master.dbo.sysprocesses p ON p.spid = x.[Код процесса] WHERE x.[Вид] = N'Блокировки')
	BEGIN
		WAITFOR DELAY '00:00:00.100'
		SET @Ждать = @Ждать + 1
	END
	DELETE FROM [Протоколирование] WHERE [Вид] = N'Блокировки'
	RETURN 0
GO

-- Рейтинг операций по ЦП за период: группировка по операции (подробно — и по тексту), по пользователю или по обоим;
-- сортировка 'По ЦП' — по суммарному ЦП, иначе по суммарному времени выполнения
CREATE PROCEDURE [dbo].[RS_Рейтинг_загрузки_ЦП]
	@Период_начало datetime,
	@Период_конец datetime,
	@Группировка nvarchar(50),
	@Сортировка nvarchar(50) = N'По ЦП'
AS
	SELECT CASE WHEN @Группировка IN (N'По пользователю', N'По пользователю и операции', N'По операции и пользователю') THEN [Пользователь] END AS [Пользователь],
		CASE WHEN @Группировка <> N'По пользователю' THEN [Операция] END AS [Операция],
		CASE WHEN @Группировка = N'По операции подробно' THEN CONVERT(nvarchar(4000), [Текст]) END AS [Текст],
		[ЦП], [Время выполнения, ms]
	INTO #Протокол
	FROM [Протокол загрузки сервера]
	WHERE [Конец выполнения] >= @Период_начало AND [Начало выполнения] <= @Период_конец
	SELECT [Пользователь], [Операция], [Текст], COUNT(*) AS [Количество], CAST(SUM([ЦП]) AS int) AS [Суммарное процессорное время],
		CAST(SUM([ЦП]) / COUNT(*) AS int) AS [Среднее процессорное время], CAST(SUM([Время выполнения, ms]) AS int) AS [Суммарное время выполнения, ms]
	INTO #Рейтинг
	FROM #Протокол GROUP BY [Пользователь], [Операция], [Текст]
	IF @Группировка = N'По операции'
		SELECT [Операция], [Количество], [Суммарное процессорное время], [Среднее процессорное время], [Суммарное время выполнения, ms] FROM #Рейтинг
		ORDER BY CASE WHEN @Сортировка = N'По ЦП' THEN [Суммарное процессорное время] ELSE [Суммарное время выполнения, ms] END DESC
	ELSE IF @Группировка = N'По операции подробно'
		SELECT [Операция], [Текст], [Количество], [Суммарное процессорное время], [Среднее процессорное время], [Суммарное время выполнения, ms] FROM #Рейтинг
		ORDER BY CASE WHEN @Сортировка = N'По ЦП' THEN [Суммарное процессорное время] ELSE [Суммарное время выполнения, ms] END DESC
	ELSE IF @Группировка = N'По пользователю'
		SELECT [Пользователь], [Количество], [Суммарное процессорное время], [Среднее процессорное время], [Суммарное время выполнения, ms] FROM #Рейтинг
		ORDER BY CASE WHEN @Сортировка = N'По ЦП' THEN [Суммарное процессорное время] ELSE [Суммарное время выполнения, ms] END DESC
	ELSE IF @Группировка = N'По пользователю и операции'
		SELECT [Пользователь], [Операция], [Количество], [Суммарное процессорное время], [Среднее процессорное время], [Суммарное время выполнения, ms] FROM #Рейтинг
		ORDER BY [Пользователь], CASE WHEN @Сортировка = N'По ЦП' THEN [Суммарное процессорное время] ELSE [Суммарное время выполнения, ms] END DESC
	ELSE
		SELECT [Операция], [Пользователь], [Количество], [Суммарное процессорное время], [Среднее процессорное время], [Суммарное время выполнения, ms] FROM #Рейтинг
		ORDER BY [Операция], CASE WHEN @Сортировка = N'По ЦП' THEN [Суммарное процессорное время] ELSE [Суммарное время выполнения, ms] END DESC
GO

-- Рейтинг блокировок за период: 'По времени' — сами записи протокола, иначе число и суммарное ожидание по группе
CREATE PROCEDURE [dbo].[RS_Рейтинг_блокировок]
	@Период_начало datetime,
	@Период_конец datetime,
	@Группировка nvarchar(50)
AS
	IF @Группировка = N'По времени'
	BEGIN
		SELECT [Время], [Операция], [Пользователь], [Компьютер], [Блокирующий процесс], [Ожидание, ms] FROM [Протокол блокировок]
		WHERE [Время] BETWEEN @Период_начало AND @Период_конец ORDER BY [Время]
		RETURN
	END
	SELECT CASE WHEN @Группировка <> N'По операции' THEN [Пользователь] END AS [Пользователь],
		CASE WHEN @Группировка <> N'По пользователю' THEN [Операция] END AS [Операция], [Ожидание, ms]
	INTO #Протокол
	FROM [Протокол блокировок] WHERE [Время] BETWEEN @Период_начало AND @Период_конец
	SELECT [Пользователь], [Операция], COUNT(*) AS [Количество], CAST(SUM([Ожидание, ms]) AS int) AS [Суммарное ожидание, ms]
	INTO #Рейтинг
	FROM #Протокол GROUP BY [Пользователь], [Операция]
	IF @Группировка = N'По операции'
		SELECT [Операция], [Количество], [Суммарное ожидание, ms] FROM #Рейтинг ORDER BY [Суммарное ожидание, ms] DESC
	ELSE IF @Группировка = N'По пользователю'
		SELECT [Пользователь], [Количество], [Суммарное ожидание, ms] FROM #Рейтинг ORDER BY [Суммарное ожидание, ms] DESC
	ELSE IF @Группировка = N'По пользователю и операции'
		SELECT [Пользователь], [Операция], [Количество], [Суммарное ожидание, ms] FROM #Рейтинг ORDER BY [Пользователь], [Суммарное ожидание, ms] DESC
	ELSE
		SELECT [Операция], [Пользователь], [Количество], [Суммарное ожидание, ms] FROM #Рейтинг ORDER BY [Операция], [Суммарное ожидание, ms] DESC
GO
