-- Замена MS SQL Server (stubs/SqlServer): затравка базы Маркет, продолжение Market.sql — таблицы и процедуры,
-- которые вызывают задания обмена маркета (012): выгрузка документов в XML, txt/csv и Excel, отчетов в файл,
-- документов и маршрутных листов в Veeroute TMS; загрузка статусов, параметров документов и территорий из
-- Veeroute, заказов, менеджеров, покупателей и гаражей ABCP, партнеров из текстового файла.
-- Партнеры, склады, документы и физические лица общие с другими заданиями: таблица создается, если ее нет,
-- а колонки, которые читает 012, добавляются, если их нет.

IF OBJECT_ID(N'[dbo].[Партнеры]') IS NULL
CREATE TABLE [dbo].[Партнеры] (
	[Код партнера] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование партнера] nvarchar(255) NOT NULL,
	[ИНН] nvarchar(12) NULL,
	[Адрес] nvarchar(255) NULL
)
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Партнеры' AND COLUMN_NAME = N'Внутренний код партнера')
	ALTER TABLE [dbo].[Партнеры] ADD [Внутренний код партнера] nvarchar(50) NULL
GO

IF OBJECT_ID(N'[dbo].[Склады]') IS NULL
CREATE TABLE [dbo].[Склады] (
	[Код склада] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование склада] nvarchar(255) NOT NULL
)
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Склады' AND COLUMN_NAME = N'Репликационный код склада')
	ALTER TABLE [dbo].[Склады] ADD [Репликационный код склада] nvarchar(50) NULL
GO

-- Документы: расход — код типа операции 2
IF OBJECT_ID(N'[dbo].[Документы]') IS NULL
CREATE TABLE [dbo].[Документы] (
	[Код документа] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Номер документа] nvarchar(50) NULL,
	[Код типа операции] int NOT NULL DEFAULT (2),
	[Код партнера] int NULL,
	[Код статуса] int NULL,
	[Примечание к документу] nvarchar(512) NULL
)
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Документы' AND COLUMN_NAME = N'Дата')
	ALTER TABLE [dbo].[Документы] ADD [Дата] datetime NULL
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Документы' AND COLUMN_NAME = N'Сумма')
	ALTER TABLE [dbo].[Документы] ADD [Сумма] decimal(18,2) NULL
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Документы' AND COLUMN_NAME = N'Код склада')
	ALTER TABLE [dbo].[Документы] ADD [Код склада] int NULL
GO

IF OBJECT_ID(N'[dbo].[Физические_лица]') IS NULL
CREATE TABLE [dbo].[Физические_лица] (
	[Код физического лица] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[ФИО] nvarchar(100) NOT NULL DEFAULT (''),
	[Адрес электронной почты] nvarchar(100) NULL,
	[Код партнера] int NOT NULL DEFAULT (0)
)
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Физические_лица' AND COLUMN_NAME = N'Внутренний код')
	ALTER TABLE [dbo].[Физические_лица] ADD [Внутренний код] nvarchar(50) NULL
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Физические_лица' AND COLUMN_NAME = N'Мобильный телефон')
	ALTER TABLE [dbo].[Физические_лица] ADD [Мобильный телефон] nvarchar(50) NULL
GO

-- Транспорт покупателей (гараж ABCP)
CREATE TABLE [dbo].[Транспорт] (
	[Код транспорта] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код партнера] int NOT NULL DEFAULT (0),
	[Марка] nvarchar(100) NULL,
	[Модель] nvarchar(100) NULL,
	[Модификация] nvarchar(100) NULL,
	[VIN] nvarchar(50) NULL,
	[Номер транспорта] nvarchar(50) NULL,
	[Пробег] nvarchar(50) NULL,
	[Код_транспорта_для_импорта] nvarchar(50) NULL
)
GO

-- Поля файлов схем: номер колонки в файле и поле Маркета
CREATE TABLE [dbo].[Поля в схемах экспорта] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код схемы экспорта] int NOT NULL,
	[Номер поля в таблице] int NOT NULL,
	[Поле в Маркете] nvarchar(128) NOT NULL
)
GO

CREATE TABLE [dbo].[Поля в схемах импорта] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код схемы импорта] int NOT NULL,
	[Номер поля в таблице] int NOT NULL,
	[Поле в Маркете] nvarchar(128) NOT NULL
)
GO

-- Описание структуры XML (XmlGenerator): тип элемента 1 — атрибут, 2 — элемент, 3 — комментарий,
-- 4 — коллекция (значение — запрос, по строкам которого пишутся дочерние элементы)
CREATE TABLE [dbo].[XML_Состав_Структуры] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код структуры] int NOT NULL,
	[Тип элемента] int NOT NULL,
	[Имя элемента] nvarchar(255) NULL,
	[Значение элемента] nvarchar(4000) NULL,
	[Формат] nvarchar(100) NULL,
	[Родитель] int NULL,
	[Очередность] int NULL,
	[Условие Условие] nvarchar(50) NULL,
	[Условие Значение1] nvarchar(1000) NULL,
	[Условие Значение2] nvarchar(1000) NULL,
	[Условие Функция1] nvarchar(50) NULL
)
GO

-- Протокол выгрузок: какие документы какая схема экспорта уже выгрузила; [Номер/Дата_TMS] — номер заказа в TMS
CREATE TABLE [dbo].[Протокол экспорта] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код схемы экспорта] int NOT NULL,
	[Вид экспорта] nvarchar(50) NOT NULL,
	[Код документа] int NOT NULL,
	[Номер/Дата_TMS] nvarchar(100) NULL,
	[Дата экспорта] datetime NOT NULL,
	[Удален] bit NOT NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[Маршрутные листы] (
	[Код маршрутного листа] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Номер маршрутного листа] nvarchar(50) NOT NULL,
	[Дата] datetime NOT NULL,
	[Водитель] nvarchar(100) NULL,
	[Транспорт] nvarchar(50) NULL
)
GO

-- Состояние документов в TMS (статус, территория)
CREATE TABLE [dbo].[Документы TMS] (
	[Код документа] int NOT NULL PRIMARY KEY,
	[Статус TMS] nvarchar(50) NULL,
	[Время статуса] nvarchar(50) NULL,
	[Территория TMS] nvarchar(255) NULL
)
GO

CREATE TABLE [dbo].[Территории TMS] (
	[Код территории TMS] int NOT NULL PRIMARY KEY,
	[Наименование территории] nvarchar(255) NOT NULL,
	[Код AOC] int NULL
)
GO

CREATE TABLE [dbo].[Фотоотчеты] (
	[Код фотоотчета] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код документа] int NOT NULL,
	[Путь к файлу] nvarchar(260) NOT NULL,
	[Название файла] nvarchar(255) NULL,
	[Описание файла] nvarchar(255) NULL
)
GO

-- Удаляет временную таблицу по имени, если она есть
CREATE PROCEDURE [dbo].[Удаление_временной_таблицы]
	@Таблица varchar(128)
AS
BEGIN
	SET NOCOUNT ON
	IF OBJECT_ID('tempdb..' + @Таблица) IS NOT NULL
		EXEC ('DROP TABLE [' + @Таблица + ']')
	RETURN 0
END
GO

-- Текст первого элемента <@Элемент>...</@Элемент> в @xml (NULL — элемента нет)
CREATE PROCEDURE [dbo].[XML_Текст_элемента]
	@xml nvarchar(max),
	@Элемент nvarchar(100),
	@Значение nvarchar(4000) OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @b int, @e int
	SET @Значение = NULL
	SET @b = CHARINDEX(N'<' + @Элемент + N'>', @xml)
	IF @b = 0 RETURN 0
	SET @b = @b + LEN(@Элемент) + 2
	SET @e = CHARINDEX(N'</' + @Элемент + N'>', @xml, @b)
	IF @e = 0 RETURN 0
	SET @Значение = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(SUBSTRING(@xml, @b, @e - @b),
		N'&lt;', N'<'), N'&gt;', N'>'), N'&quot;', N'"'), N'&apos;', N''''), N'&amp;', N'&')
	RETURN 1
END
GO

-- Все поля временной таблицы выгрузки
CREATE PROCEDURE [dbo].[RS_Все_поля_временной_таблицы]
	@Таблица varchar(128)
AS
BEGIN
	SET NOCOUNT ON
	EXEC ('SELECT * FROM [' + @Таблица + ']')
END
GO

-- Документы схемы экспорта в XML/TMS во временную таблицу сеанса: расходы, которых еще нет в протоколе схемы;
-- @Удаленные = 1 — выгруженные схемой документы, которых в Маркете больше нет
CREATE PROCEDURE [dbo].[RS_Экспорт_документов_в_XML_по_схеме]
	@spid int,
	@Схема_экспорта int,
	@Пользователь varchar(128),
	@Таблица varchar(50) OUTPUT,
	@Удаленные bit = 0
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @sql nvarchar(max), @Поля nvarchar(max), @С datetime, @По datetime
	IF ISNULL(@Удаленные, 0) = 1
	BEGIN
		SET @Таблица = '##Удаленные_XML_' + CAST(@spid AS varchar(10))
		SET @sql = N'SELECT п.[Код документа], п.[Номер/Дата_TMS] INTO [' + @Таблица + N'] FROM [Протокол экспорта] п
			WHERE п.[Код схемы экспорта] = @Схема AND п.[Удален] = 0
			AND NOT EXISTS (SELECT * FROM [Документы] д WHERE д.[Код документа] = п.[Код документа])'
	END
	ELSE
	BEGIN
		SET @Таблица = '##Экспорт_XML_' + CAST(@spid AS varchar(10))
		-- поля и интервал дат — из отчета схемы, если он есть
		EXEC [Экспорт_XML_Поля_отчета_схемы] @Схема_экспорта, @Поля OUTPUT, @С OUTPUT, @По OUTPUT
		SET @sql = N'SELECT д.[Код документа], ' + ISNULL(@Поля, N'д.[Номер документа], д.[Дата], д.[Сумма], д.[Примечание к документу],
			п.[Наименование партнера], п.[Адрес]') + N', д.[Номер документа] + ''/'' + CONVERT(varchar(10), д.[Дата], 104) AS [Номер/Дата_TMS]
			INTO [' + @Таблица + N'] FROM [Документы] д LEFT JOIN [Партнеры] п ON п.[Код партнера] = д.[Код партнера]
			WHERE д.[Код типа операции] = 2 AND (@С IS NULL OR д.[Дата] >= @С AND д.[Дата] < @По)
			AND NOT EXISTS (SELECT * FROM [Протокол экспорта] пр WHERE пр.[Код схемы экспорта] = @Схема AND пр.[Код документа] = д.[Код документа])'
	END
	EXEC [Удаление_временной_таблицы] @Таблица
	EXEC sp_executesql @sql, N'@Схема int, @С datetime, @По datetime', @Схема = @Схема_экспорта, @С = @С, @По = @По
	RETURN 0
END
GO

-- Маршрутные листы, еще не выгруженные схемой в TMS, во временную таблицу сеанса
CREATE PROCEDURE [dbo].[RS_Экспорт_в_TMS_Маршрутных_листов]
	@spid int,
	@Схема_экспорта int,
	@Пользователь varchar(128),
	@Таблица varchar(50) OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @sql nvarchar(max)
	SET @Таблица = '##Маршруты_TMS_' + CAST(@spid AS varchar(10))
	EXEC [Удаление_временной_таблицы] @Таблица
	SET @sql = N'SELECT м.[Код маршрутного листа] AS [Код документа], м.[Номер маршрутного листа], м.[Дата], м.[Водитель], м.[Транспорт],
		м.[Номер маршрутного листа] + ''/'' + CONVERT(varchar(10), м.[Дата], 104) AS [Номер/Дата_TMS]
		INTO [' + @Таблица + N'] FROM [Маршрутные листы] м
		WHERE NOT EXISTS (SELECT * FROM [Протокол экспорта] пр WHERE пр.[Код схемы экспорта] = @Схема AND пр.[Код документа] = м.[Код маршрутного листа])'
	EXEC sp_executesql @sql, N'@Схема int', @Схема = @Схема_экспорта
	RETURN 0
END
GO

-- Завершение выгрузки в TMS по ответу сервера: без ошибки в ответе документы таблицы @Документы вносятся
-- в протокол схемы (@Удаленные = 1 — отмечаются удаленными). Возврат: число документов, -1 — ошибка.
CREATE PROCEDURE [dbo].[Экспорт_документов_в_XML_Завершение]
	@Схема_экспорта int,
	@Документы varchar(128),
	@Вид_экспорта varchar(50),
	@Ответ nvarchar(max),
	@Сообщение nvarchar(300) OUTPUT,
	@Удаленные bit = 0
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @sql nvarchar(max), @n int, @Ошибка nvarchar(4000)
	IF CHARINDEX(N'<error>', @Ответ) > 0
	BEGIN
		EXEC [XML_Текст_элемента] @Ответ, N'errorMessage', @Ошибка OUTPUT
		SET @Сообщение = N'Ошибка ' + @Вид_экспорта + N': ' + ISNULL(@Ошибка, N'')
		RETURN -1
	END
	IF ISNULL(@Удаленные, 0) = 1
		SET @sql = N'UPDATE [Протокол экспорта] SET [Удален] = 1 WHERE [Код схемы экспорта] = @Схема
			AND [Код документа] IN (SELECT [Код документа] FROM [' + @Документы + N'])'
	ELSE
		SET @sql = N'INSERT INTO [Протокол экспорта] ([Код схемы экспорта], [Вид экспорта], [Код документа], [Номер/Дата_TMS], [Дата экспорта])
			SELECT @Схема, @Вид, [Код документа], [Номер/Дата_TMS], GETDATE() FROM [' + @Документы + N']'
	EXEC sp_executesql @sql, N'@Схема int, @Вид nvarchar(50)', @Схема = @Схема_экспорта, @Вид = @Вид_экспорта
	SET @n = @@ROWCOUNT
	SET @Сообщение = @Вид_экспорта + CASE WHEN ISNULL(@Удаленные, 0) = 1 THEN N': удалено документов ' ELSE N': выгружено документов ' END + CAST(@n AS nvarchar(10))
	RETURN @n
END
GO

-- Выгрузка документов в файл: список документов схемы (##Список_документов_<spid>: расходы, которых нет в
-- протоколе схемы) и их поля во временной таблице сеанса
CREATE PROCEDURE [dbo].[Экспорт_документов_в_Excel]
	@spid int,
	@Схема_экспорта int,
	@Таблица varchar(50) OUTPUT,
	@Создать_Список_документов_из_Схемы_экспорта bit = 1,
	@Пользователь varchar(128) = NULL
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @sql nvarchar(max), @Список varchar(50)
	SET @Список = '##Список_документов_' + CAST(@spid AS varchar(10))
	IF ISNULL(@Создать_Список_документов_из_Схемы_экспорта, 0) = 1
	BEGIN
		EXEC [Удаление_временной_таблицы] @Список
		SET @sql = N'SELECT д.[Код документа] INTO [' + @Список + N'] FROM [Документы] д WHERE д.[Код типа операции] = 2
			AND NOT EXISTS (SELECT * FROM [Протокол экспорта] пр WHERE пр.[Код схемы экспорта] = @Схема AND пр.[Код документа] = д.[Код документа])'
		EXEC sp_executesql @sql, N'@Схема int', @Схема = @Схема_экспорта
	END
	SET @Таблица = '##Экспорт_документов_' + CAST(@spid AS varchar(10))
	EXEC [Удаление_временной_таблицы] @Таблица
	EXEC ('SELECT д.[Код документа], д.[Номер документа], д.[Дата], д.[Сумма], д.[Примечание к документу], п.[Наименование партнера], п.[ИНН]
		INTO [' + @Таблица + '] FROM [' + @Список + '] с JOIN [Документы] д ON д.[Код документа] = с.[Код документа]
		LEFT JOIN [Партнеры] п ON п.[Код партнера] = д.[Код партнера] ORDER BY д.[Номер документа]')
	RETURN 0
END
GO

-- Колонки файла схемы экспорта: номер колонки и поле Маркета
CREATE PROCEDURE [dbo].[RS_Экспорт_список_полей_в_схеме]
	@Код_схемы_экспорта int
AS
BEGIN
	SET NOCOUNT ON
	SELECT CAST([Номер поля в таблице] AS varchar(10)) AS [Поле в таблице], [Поле в Маркете] AS [Alias]
	FROM [Поля в схемах экспорта] WHERE [Код схемы экспорта] = @Код_схемы_экспорта
	ORDER BY [Номер поля в таблице]
END
GO

-- Новое имя файла выгрузки по формату схемы (ГГГГ, ММ, ДД — части текущей даты) в той же папке и с тем же расширением
CREATE PROCEDURE [dbo].[Экспорт_Автоматическое_формирование_имени_файла]
	@spid int,
	@Схема_экспорта int,
	@Путь_к_Файлу varchar(1024) OUTPUT,
	@Сообщение varchar(300) OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @Формат varchar(255), @Путь varchar(1024), @Имя varchar(1024), @Расширение varchar(20), @i int, @Сегодня datetime
	SELECT @Формат = [Формат для переименования имени файла] FROM [Схемы экспорта] WHERE [Код схемы экспорта] = @Схема_экспорта
	IF ISNULL(@Формат, '') = ''
	BEGIN
		SET @Сообщение = 'Не задан формат имени файла схемы экспорта'
		RETURN -1
	END
	SET @Сегодня = GETDATE()
	SET @Путь = REPLACE(@Путь_к_Файлу, '\', '/')
	SET @i = CHARINDEX('/', REVERSE(@Путь))
	SET @Имя = CASE WHEN @i > 0 THEN RIGHT(@Путь, @i - 1) ELSE @Путь END
	SET @i = CHARINDEX('.', REVERSE(@Имя))
	SET @Расширение = CASE WHEN @i > 0 THEN RIGHT(@Имя, @i) ELSE '' END
	SET @Формат = REPLACE(REPLACE(REPLACE(@Формат, 'ГГГГ', CONVERT(varchar(4), YEAR(@Сегодня))),
		'ММ', RIGHT('0' + CONVERT(varchar(2), MONTH(@Сегодня)), 2)), 'ДД', RIGHT('0' + CONVERT(varchar(2), DAY(@Сегодня)), 2))
	SET @Путь_к_Файлу = LEFT(@Путь, LEN(@Путь) - LEN(@Имя)) + @Формат + @Расширение
	SET @Сообщение = ''
	RETURN 0
END
GO

-- Вносит документы из таблицы-образца в протокол выгрузок схемы; возврат — число документов
CREATE PROCEDURE [dbo].[Экспорт_Внести_документы_в_протокол_по_образцу]
	@Документы_для_образца varchar(128),
	@Вид_экспорта varchar(50),
	@Код_записи_в_справочнике int,
	@Сообщение varchar(3000) OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @sql nvarchar(max), @n int
	SET @sql = N'INSERT INTO [Протокол экспорта] ([Код схемы экспорта], [Вид экспорта], [Код документа], [Дата экспорта])
		SELECT @Схема, @Вид, [Код документа], GETDATE() FROM [' + @Документы_для_образца + N']'
	EXEC sp_executesql @sql, N'@Схема int, @Вид nvarchar(50)', @Схема = @Код_записи_в_справочнике, @Вид = @Вид_экспорта
	SET @n = @@ROWCOUNT
	SET @Сообщение = 'Внесено в протокол документов: ' + CAST(@n AS varchar(10))
	RETURN @n
END
GO

-- Отчет для выгрузки в файл: документы расхода по партнерам (число и сумма)
CREATE PROCEDURE [dbo].[RS_Экспорт_отчета_в_Excel]
	@Код_отчета int
AS
BEGIN
	SET NOCOUNT ON
	IF NOT EXISTS (SELECT * FROM [Настраиваемые отчеты] WHERE [Код отчета] = @Код_отчета)
	BEGIN
		RAISERROR(N'Отчет с кодом %d не найден', 16, 1, @Код_отчета)
		RETURN -1
	END
	SELECT п.[Наименование партнера] AS [Партнер], COUNT(*) AS [Документов], SUM(д.[Сумма]) AS [Сумма]
	FROM [Документы] д JOIN [Партнеры] п ON п.[Код партнера] = д.[Код партнера]
	WHERE д.[Код типа операции] = 2
	GROUP BY п.[Наименование партнера]
	ORDER BY п.[Наименование партнера]
END
GO

-- Ответ Veeroute (журнал заказов или заказы с зонами): для каждого <order> выгруженного документа — статус,
-- время статуса и территория в [Документы TMS]; фото заказов (<photo><url/><time/></photo>) — в таблицу
-- @Таблица_файлы (docId, Attachment, date). Возврат: число обновленных документов.
CREATE PROCEDURE [dbo].[Импорт_XML_Статусы_документов_TMS]
	@xml nvarchar(max),
	@Сообщение nvarchar(300) OUTPUT,
	@Таблица_файлы varchar(100) = NULL OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @b int, @e int, @pb int, @pe int, @n int, @doc int, @block nvarchar(max), @photo nvarchar(max), @sql nvarchar(max)
	DECLARE @ref nvarchar(4000), @status nvarchar(4000), @time nvarchar(4000), @zone nvarchar(4000), @url nvarchar(4000), @ptime nvarchar(4000)
	SET @Таблица_файлы = '##Файлы_TMS_' + CAST(@@SPID AS varchar(10))
	EXEC [Удаление_временной_таблицы] @Таблица_файлы
	EXEC ('CREATE TABLE [' + @Таблица_файлы + '] (docId int, Attachment nvarchar(1000), date nvarchar(50))')
	SET @sql = N'INSERT INTO [' + @Таблица_файлы + N'] (docId, Attachment, date) VALUES (@d, @u, @t)'
	SET @n = 0
	SET @b = CHARINDEX(N'<order>', @xml)
	WHILE @b > 0
	BEGIN
		SET @e = CHARINDEX(N'</order>', @xml, @b)
		IF @e = 0 SET @e = LEN(@xml)
		SET @block = SUBSTRING(@xml, @b, @e - @b)
		EXEC [XML_Текст_элемента] @block, N'orderReference', @ref OUTPUT
		SET @doc = NULL
		SELECT TOP 1 @doc = [Код документа] FROM [Протокол экспорта]
		WHERE [Номер/Дата_TMS] = @ref AND [Вид экспорта] = 'TMS' ORDER BY [Код записи] DESC
		IF @doc IS NOT NULL
		BEGIN
			EXEC [XML_Текст_элемента] @block, N'status', @status OUTPUT
			EXEC [XML_Текст_элемента] @block, N'statusTime', @time OUTPUT
			EXEC [XML_Текст_элемента] @block, N'zone', @zone OUTPUT
			IF NOT EXISTS (SELECT * FROM [Документы TMS] WHERE [Код документа] = @doc)
				INSERT INTO [Документы TMS] ([Код документа]) VALUES (@doc)
			UPDATE [Документы TMS] SET [Статус TMS] = ISNULL(@status, [Статус TMS]), [Время статуса] = ISNULL(@time, [Время статуса]),
				[Территория TMS] = ISNULL(@zone, [Территория TMS])
			WHERE [Код документа] = @doc
			SET @n = @n + 1
			SET @pb = CHARINDEX(N'<photo>', @block)
			WHILE @pb > 0
			BEGIN
				SET @pe = CHARINDEX(N'</photo>', @block, @pb)
				IF @pe = 0 SET @pe = LEN(@block)
				SET @photo = SUBSTRING(@block, @pb, @pe - @pb)
				EXEC [XML_Текст_элемента] @photo, N'url', @url OUTPUT
				EXEC [XML_Текст_элемента] @photo, N'time', @ptime OUTPUT
				EXEC sp_executesql @sql, N'@d int, @u nvarchar(1000), @t nvarchar(50)', @d = @doc, @u = @url, @t = @ptime
				SET @pb = CHARINDEX(N'<photo>', @block, @pe)
			END
		END
		SET @b = CHARINDEX(N'<order>', @xml, @e)
	END
	SET @Сообщение = N'Обновлено документов: ' + CAST(@n AS nvarchar(10))
	RETURN @n
END
GO

-- Ответ Veeroute со списком территорий зоны ответственности (<aocID/>, <zone><id/><name/></zone>): добавляет
-- новые и обновляет известные [Территории TMS]. Возврат: число записей.
CREATE PROCEDURE [dbo].[Импорт_XML_Территории_TMS]
	@xml nvarchar(max),
	@Сообщение nvarchar(300) OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @b int, @e int, @n int, @block nvarchar(max), @aoc nvarchar(4000), @id nvarchar(4000), @name nvarchar(4000)
	EXEC [XML_Текст_элемента] @xml, N'aocID', @aoc OUTPUT
	SET @n = 0
	SET @b = CHARINDEX(N'<zone>', @xml)
	WHILE @b > 0
	BEGIN
		SET @e = CHARINDEX(N'</zone>', @xml, @b)
		IF @e = 0 SET @e = LEN(@xml)
		SET @block = SUBSTRING(@xml, @b, @e - @b)
		EXEC [XML_Текст_элемента] @block, N'id', @id OUTPUT
		EXEC [XML_Текст_элемента] @block, N'name', @name OUTPUT
		IF @id IS NOT NULL
		BEGIN
			IF EXISTS (SELECT * FROM [Территории TMS] WHERE [Код территории TMS] = CAST(@id AS int))
				UPDATE [Территории TMS] SET [Наименование территории] = ISNULL(@name, ''), [Код AOC] = CAST(@aoc AS int)
				WHERE [Код территории TMS] = CAST(@id AS int)
			ELSE
				INSERT INTO [Территории TMS] ([Код территории TMS], [Наименование территории], [Код AOC])
				VALUES (CAST(@id AS int), ISNULL(@name, ''), CAST(@aoc AS int))
			SET @n = @n + 1
		END
		SET @b = CHARINDEX(N'<zone>', @xml, @e)
	END
	SET @Сообщение = N''
	RETURN @n
END
GO

-- Фото к документу (путь к загруженному файлу)
CREATE PROCEDURE [dbo].[Фотоотчеты_Добавление_файла_к_документу]
	@Код_документа int,
	@Код_фотоотчета int = NULL OUTPUT,
	@Путь_к_файлу nvarchar(260),
	@Сообщение nvarchar(300) = NULL OUTPUT,
	@Название_файла nvarchar(255) = NULL,
	@Описание_файла nvarchar(255) = NULL
AS
BEGIN
	SET NOCOUNT ON
	INSERT INTO [Фотоотчеты] ([Код документа], [Путь к файлу], [Название файла], [Описание файла])
	VALUES (@Код_документа, @Путь_к_файлу, @Название_файла, @Описание_файла)
	SET @Код_фотоотчета = SCOPE_IDENTITY()
	RETURN 0
END
GO

-- Временные таблицы сеанса для загрузки из веб-сервиса (##ex..._<spid>)
CREATE PROCEDURE [dbo].[Импорт_Создание_Ех_таблиц]
	@spid int,
	@Вид_импорта varchar(100)
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @s varchar(10)
	SET @s = CAST(@spid AS varchar(10))
	EXEC ('IF OBJECT_ID(''tempdb..##exДокументы_' + @s + ''') IS NOT NULL DROP TABLE [##exДокументы_' + @s + ']')
	EXEC ('CREATE TABLE [##exДокументы_' + @s + '] ([Код документа] bigint, [Код партнера] bigint, [Сумма] decimal(18,2), [Дата] datetime,
		[Дата создания записи] datetime, [Примечание к документу] nvarchar(512), [Код склада] int, [_Отметка] bit NULL)')
	EXEC ('IF OBJECT_ID(''tempdb..##Товарооборот_для_импорта_' + @s + ''') IS NOT NULL DROP TABLE [##Товарооборот_для_импорта_' + @s + ']')
	EXEC ('CREATE TABLE [##Товарооборот_для_импорта_' + @s + '] ([Родительский код] bigint, [Код документа] bigint, [Бренд] nvarchar(100),
		[Артикул] nvarchar(100), [Краткое наименование товара] nvarchar(255), [Наименование товара партнера] nvarchar(255),
		[Количество] decimal(18,3), [Цена шт] decimal(18,2), [Цена партнера] decimal(18,2), [Примечание товара] nvarchar(255),
		[Поставщик в заказе клиента] int, [Адрес_сайта_партнера] nvarchar(255), [Срок гарантии поставщика] int)')
	EXEC ('IF OBJECT_ID(''tempdb..##exФизические_лица_' + @s + ''') IS NOT NULL DROP TABLE [##exФизические_лица_' + @s + ']')
	EXEC ('CREATE TABLE [##exФизические_лица_' + @s + '] ([Код физического лица] nvarchar(50), [Временный код] nvarchar(50), [Код склада] int,
		[Адрес электронной почты] nvarchar(100), [ФИО] nvarchar(255), [Имя] nvarchar(100), [Фамилия] nvarchar(100), [Отчество] nvarchar(100),
		[Номер паспорта] nvarchar(50), [Кем выдан паспорт] nvarchar(100), [Мобильный_телефон] nvarchar(50), [Примечание] nvarchar(255))')
	EXEC ('IF OBJECT_ID(''tempdb..##exПартнеры_' + @s + ''') IS NOT NULL DROP TABLE [##exПартнеры_' + @s + ']')
	EXEC ('CREATE TABLE [##exПартнеры_' + @s + '] ([_НашКод] nvarchar(50), [Код партнера] int, [Наименование партнера] nvarchar(255),
		[Адрес] nvarchar(255), [ИНН] nvarchar(12), [КПП партнера] nvarchar(9), [Тип точки] nvarchar(50))')
	EXEC ('IF OBJECT_ID(''tempdb..##exРасчетные счета_' + @s + ''') IS NOT NULL DROP TABLE [##exРасчетные счета_' + @s + ']')
	EXEC ('CREATE TABLE [##exРасчетные счета_' + @s + '] ([_НашКод] nvarchar(50), [Код расчетного счета] int, [Р/С] nvarchar(20))')
	EXEC ('IF OBJECT_ID(''tempdb..##exБанки_' + @s + ''') IS NOT NULL DROP TABLE [##exБанки_' + @s + ']')
	EXEC ('CREATE TABLE [##exБанки_' + @s + '] ([_НашКод] nvarchar(50), [Код банка] int, [Наименование банка] nvarchar(255), [К/С] nvarchar(20), [БИК] nvarchar(9))')
	EXEC ('IF OBJECT_ID(''tempdb..##exМарка_' + @s + ''') IS NOT NULL DROP TABLE [##exМарка_' + @s + ']')
	EXEC ('CREATE TABLE [##exМарка_' + @s + '] ([_НашКод] nvarchar(50), [Код марки] int, [Наименование марки] nvarchar(100), [Код вида изделия] int)')
	EXEC ('IF OBJECT_ID(''tempdb..##exМодель_' + @s + ''') IS NOT NULL DROP TABLE [##exМодель_' + @s + ']')
	EXEC ('CREATE TABLE [##exМодель_' + @s + '] ([_НашКод] nvarchar(50), [Код модели] int, [Наименование модели] nvarchar(100), [Код марки] int)')
	EXEC ('IF OBJECT_ID(''tempdb..##exМодификация_' + @s + ''') IS NOT NULL DROP TABLE [##exМодификация_' + @s + ']')
	EXEC ('CREATE TABLE [##exМодификация_' + @s + '] ([_НашКод] nvarchar(50), [Код модификации] int, [Наименование модификации] nvarchar(100), [Код модели] int)')
	EXEC ('IF OBJECT_ID(''tempdb..##exТранспорт_' + @s + ''') IS NOT NULL DROP TABLE [##exТранспорт_' + @s + ']')
	EXEC ('CREATE TABLE [##exТранспорт_' + @s + '] ([_НашКод] nvarchar(50), [Код транспорта] int, [Код партнера] int, [Код_транспорта_для_импорта] nvarchar(50),
		[Код марки] int, [Код модели] int, [Код модификации] int, [VIN] nvarchar(50), [Номер транспорта] nvarchar(50), [Пробег] nvarchar(50))')
	RETURN 0
END
GO

-- Загрузка из веб-сервиса: партнеры, физические лица и транспорт из ##ex-таблиц сеанса (новые по внутреннему коду
-- заводятся, известные обновляются), отмеченные документы (_Отметка = 1) — документами типа @Код_типа, их позиции
-- (##Товарооборот_для_импорта_<spid>) — строками созданных документов, товар — по артикулу.
-- Возврат: число созданных документов.
CREATE PROCEDURE [dbo].[Импорт_из_Веб_сервиса_Создание_документов]
	@spid int,
	@Код_типа int,
	@Код_схемы_импорта int,
	@Сообщение nvarchar(300) OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @s varchar(10), @sql nvarchar(max), @Документов int, @Строк int, @Партнеров int, @Лиц int, @Транспорта int, @Последний int
	SET @s = CAST(@spid AS varchar(10))
	EXEC ('UPDATE [Партнеры] SET [Наименование партнера] = (SELECT TOP 1 э.[Наименование партнера] FROM [##exПартнеры_' + @s + '] э WHERE э.[_НашКод] = [Партнеры].[Внутренний код партнера]),
		[Адрес] = (SELECT TOP 1 э.[Адрес] FROM [##exПартнеры_' + @s + '] э WHERE э.[_НашКод] = [Партнеры].[Внутренний код партнера]),
		[ИНН] = (SELECT TOP 1 э.[ИНН] FROM [##exПартнеры_' + @s + '] э WHERE э.[_НашКод] = [Партнеры].[Внутренний код партнера])
		WHERE [Внутренний код партнера] IN (SELECT [_НашКод] FROM [##exПартнеры_' + @s + '])')
	EXEC ('INSERT INTO [Партнеры] ([Наименование партнера], [Адрес], [ИНН], [Внутренний код партнера])
		SELECT э.[Наименование партнера], э.[Адрес], э.[ИНН], э.[_НашКод] FROM [##exПартнеры_' + @s + '] э
		WHERE NOT EXISTS (SELECT * FROM [Партнеры] п WHERE п.[Внутренний код партнера] = э.[_НашКод])')
	SET @Партнеров = @@ROWCOUNT
	EXEC ('INSERT INTO [Физические_лица] ([ФИО], [Адрес электронной почты], [Мобильный телефон], [Внутренний код], [Код партнера])
		SELECT э.[ФИО], э.[Адрес электронной почты], э.[Мобильный_телефон], э.[Код физического лица],
		ISNULL((SELECT TOP 1 п.[Код партнера] FROM [Партнеры] п WHERE п.[Внутренний код партнера] = э.[Код физического лица]), 0)
		FROM [##exФизические_лица_' + @s + '] э
		WHERE NOT EXISTS (SELECT * FROM [Физические_лица] ф WHERE ф.[Внутренний код] = э.[Код физического лица])')
	SET @Лиц = @@ROWCOUNT
	SELECT @Последний = ISNULL(MAX([Код документа]), 0) FROM [Документы]
	SET @sql = N'INSERT INTO [Документы] ([Номер документа], [Дата], [Код типа операции], [Код партнера], [Сумма], [Примечание к документу], [Код склада])
		SELECT CAST(э.[Код документа] AS nvarchar(50)), э.[Дата], @Тип,
		(SELECT TOP 1 п.[Код партнера] FROM [Партнеры] п WHERE п.[Внутренний код партнера] = CAST(э.[Код партнера] AS nvarchar(50))),
		э.[Сумма], э.[Примечание к документу], э.[Код склада]
		FROM [##exДокументы_' + @s + N'] э
		WHERE э.[_Отметка] = 1 AND NOT EXISTS (SELECT * FROM [Документы] д WHERE д.[Код типа операции] = @Тип AND д.[Номер документа] = CAST(э.[Код документа] AS nvarchar(50)))'
	EXEC sp_executesql @sql, N'@Тип int', @Тип = @Код_типа
	SET @Документов = @@ROWCOUNT
	SET @sql = N'INSERT INTO [Товарооборот] ([Код документа], [Код товара], [Количество], [Цена], [Примечание])
		SELECT д.[Код документа], г.[Код товара], т.[Количество], т.[Цена шт], т.[Примечание товара]
		FROM [##Товарооборот_для_импорта_' + @s + N'] т
		JOIN [Документы] д ON д.[Код типа операции] = @Тип AND д.[Номер документа] = CAST(т.[Код документа] AS nvarchar(50))
		JOIN [Товары] г ON г.[Артикул] = т.[Артикул]
		WHERE д.[Код документа] > @Последний'
	EXEC sp_executesql @sql, N'@Тип int, @Последний int', @Тип = @Код_типа, @Последний = @Последний
	SET @Строк = @@ROWCOUNT
	EXEC ('INSERT INTO [Транспорт] ([Код партнера], [Марка], [Модель], [Модификация], [VIN], [Номер транспорта], [Пробег], [Код_транспорта_для_импорта])
		SELECT ISNULL((SELECT TOP 1 п.[Код партнера] FROM [Партнеры] п WHERE п.[Внутренний код партнера] = т.[_НашКод]), 0),
		(SELECT TOP 1 м.[Наименование марки] FROM [##exМарка_' + @s + '] м WHERE м.[_НашКод] = т.[Код_транспорта_для_импорта]),
		(SELECT TOP 1 м.[Наименование модели] FROM [##exМодель_' + @s + '] м WHERE м.[_НашКод] = т.[Код_транспорта_для_импорта]),
		(SELECT TOP 1 м.[Наименование модификации] FROM [##exМодификация_' + @s + '] м WHERE м.[_НашКод] = т.[Код_транспорта_для_импорта]),
		т.[VIN], т.[Номер транспорта], т.[Пробег], т.[Код_транспорта_для_импорта]
		FROM [##exТранспорт_' + @s + '] т
		WHERE NOT EXISTS (SELECT * FROM [Транспорт] x WHERE x.[Код_транспорта_для_импорта] = т.[Код_транспорта_для_импорта])')
	SET @Транспорта = @@ROWCOUNT
	SET @Сообщение = N'Создано документов: ' + CAST(@Документов AS nvarchar(10)) + N', строк: ' + CAST(@Строк AS nvarchar(10)) + N', партнеров: ' + CAST(@Партнеров AS nvarchar(10))
		+ N', физических лиц: ' + CAST(@Лиц AS nvarchar(10)) + N', транспорта: ' + CAST(@Транспорта AS nvarchar(10))
	RETURN @Документов
END
GO

-- Загрузка из файла: строки файла (##Список_записей_<spid>: номер строки, поле Маркета, значение)
CREATE PROCEDURE [dbo].[Список_записей_новая_таблица]
	@spid int
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @t varchar(50)
	SET @t = '##Список_записей_' + CAST(@spid AS varchar(10))
	EXEC [Удаление_временной_таблицы] @t
	EXEC ('CREATE TABLE [' + @t + '] ([Код] int, [Наименование] nvarchar(128), [Примечание] nvarchar(1000))')
	RETURN 0
END
GO

CREATE PROCEDURE [dbo].[Партнеры_для_импорта_новая_таблица]
	@spid int
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @t varchar(50)
	SET @t = '##Партнеры_для_импорта_' + CAST(@spid AS varchar(10))
	EXEC [Удаление_временной_таблицы] @t
	EXEC ('CREATE TABLE [' + @t + '] ([Номер строки] int, [Наименование партнера] nvarchar(255), [ИНН] nvarchar(12), [Адрес] nvarchar(255),
		[Внутренний код партнера] nvarchar(50), [Код партнера] int NULL, [Ошибка] nvarchar(300) NULL)')
	RETURN 0
END
GO

-- Строки файла -> записи вида импорта (партнеры: по одной записи на строку файла)
CREATE PROCEDURE [dbo].[Импорт_из_Excel_Список_записей_в_таблицу]
	@spid int,
	@Вид_импорта varchar(100),
	@Синхронизация_товара varchar(100) = NULL
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @s varchar(10)
	SET @s = CAST(@spid AS varchar(10))
	IF @Вид_импорта <> 'Импорт партнеров из Excel и DBF'
	BEGIN
		RAISERROR(N'Вид импорта ''%s'' не поддерживается', 16, 1, @Вид_импорта)
		RETURN -1
	END
	EXEC ('INSERT INTO [##Партнеры_для_импорта_' + @s + '] ([Номер строки], [Наименование партнера], [ИНН], [Адрес], [Внутренний код партнера])
		SELECT [Код], LTRIM(RTRIM(MAX(CASE WHEN [Наименование] = N''Наименование партнера'' THEN [Примечание] END))),
		LTRIM(RTRIM(MAX(CASE WHEN [Наименование] = N''ИНН'' THEN [Примечание] END))),
		LTRIM(RTRIM(MAX(CASE WHEN [Наименование] = N''Адрес'' THEN [Примечание] END))),
		LTRIM(RTRIM(MAX(CASE WHEN [Наименование] = N''Внутренний код партнера'' THEN [Примечание] END)))
		FROM [##Список_записей_' + @s + '] GROUP BY [Код]')
	RETURN 0
END
GO

-- Узнает партнеров файла по ИНН; строки без наименования (и неузнанные, если схема импортирует только узнанные)
-- получают ошибку. Возврат: число годных строк, -1 — годных нет.
CREATE PROCEDURE [dbo].[Импорт_из_Excel_Партнеров_проверка_записей]
	@spid int,
	@Код_схемы_импорта int
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @s varchar(10), @n int, @Только_узнанные bit
	SET @s = CAST(@spid AS varchar(10))
	SELECT @Только_узнанные = [Импортировать только узнанные] FROM [Схемы импорта] WHERE [Код схемы импорта] = @Код_схемы_импорта
	EXEC ('UPDATE [##Партнеры_для_импорта_' + @s + '] SET [Код партнера] = (SELECT TOP 1 п.[Код партнера] FROM [Партнеры] п
		WHERE п.[ИНН] = [##Партнеры_для_импорта_' + @s + '].[ИНН]) WHERE ISNULL([ИНН], '''') <> ''''')
	EXEC ('UPDATE [##Партнеры_для_импорта_' + @s + '] SET [Ошибка] = N''Не задано наименование партнера'' WHERE ISNULL([Наименование партнера], '''') = ''''')
	IF ISNULL(@Только_узнанные, 0) = 1
		EXEC ('UPDATE [##Партнеры_для_импорта_' + @s + '] SET [Ошибка] = N''Партнер не узнан'' WHERE [Код партнера] IS NULL AND [Ошибка] IS NULL')
	CREATE TABLE #Годные ([n] int)
	EXEC ('INSERT INTO #Годные ([n]) SELECT COUNT(*) FROM [##Партнеры_для_импорта_' + @s + '] WHERE [Ошибка] IS NULL')
	SELECT @n = [n] FROM #Годные
	DROP TABLE #Годные
	IF ISNULL(@n, 0) = 0 RETURN -1
	RETURN @n
END
GO

-- Заводит новых партнеров файла и обновляет адрес и внутренний код узнанных; если наименование узнанного партнера
-- в файле другое, оно не меняется, а в ##Список_сообщений_<spid> пишется предупреждение.
-- Возврат: 0, 2 — есть сообщения.
CREATE PROCEDURE [dbo].[Импорт_из_Excel_Партнеров]
	@spid int,
	@Код_схемы_импорта int,
	@Сообщение varchar(300) OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @s varchar(10), @t varchar(50), @Новых int, @Сообщений int
	SET @s = CAST(@spid AS varchar(10))
	SET @t = '##Список_сообщений_' + @s
	EXEC [Удаление_временной_таблицы] @t
	EXEC ('CREATE TABLE [' + @t + '] ([Код партнера] int, [Код документа] int NULL, [Вид сообщения] nvarchar(50), [Сообщение] nvarchar(300))')
	EXEC ('INSERT INTO [' + @t + '] ([Код партнера], [Вид сообщения], [Сообщение])
		SELECT и.[Код партнера], N''Предупреждение'', N''Наименование в файле "'' + и.[Наименование партнера] + N''" другое, наименование не изменено''
		FROM [##Партнеры_для_импорта_' + @s + '] и JOIN [Партнеры] п ON п.[Код партнера] = и.[Код партнера]
		WHERE и.[Ошибка] IS NULL AND п.[Наименование партнера] <> и.[Наименование партнера]')
	SET @Сообщений = @@ROWCOUNT
	EXEC ('UPDATE [Партнеры] SET [Адрес] = ISNULL((SELECT TOP 1 и.[Адрес] FROM [##Партнеры_для_импорта_' + @s + '] и WHERE и.[Код партнера] = [Партнеры].[Код партнера] AND и.[Ошибка] IS NULL), [Адрес]),
		[Внутренний код партнера] = ISNULL((SELECT TOP 1 и.[Внутренний код партнера] FROM [##Партнеры_для_импорта_' + @s + '] и WHERE и.[Код партнера] = [Партнеры].[Код партнера] AND и.[Ошибка] IS NULL), [Внутренний код партнера])
		WHERE [Код партнера] IN (SELECT [Код партнера] FROM [##Партнеры_для_импорта_' + @s + '] WHERE [Ошибка] IS NULL)')
	EXEC ('INSERT INTO [Партнеры] ([Наименование партнера], [ИНН], [Адрес], [Внутренний код партнера])
		SELECT [Наименование партнера], [ИНН], [Адрес], [Внутренний код партнера] FROM [##Партнеры_для_импорта_' + @s + ']
		WHERE [Код партнера] IS NULL AND [Ошибка] IS NULL')
	SET @Новых = @@ROWCOUNT
	SET @Сообщение = 'Добавлено партнеров: ' + CAST(@Новых AS varchar(10))
	IF @Сообщений > 0 RETURN 2
	RETURN 0
END
GO

-- Диалог схем импорта (J6)
-- Новая запись справочника по наименованию; для схем импорта @Сообщение приносит операцию схемы.
-- Возврат: код новой записи; 0 или -1 и @Сообщение — запись не создана.
CREATE PROCEDURE [dbo].[Новая_запись]
	@Справочник nvarchar(100),
	@Наименование nvarchar(255),
	@Сообщение varchar(300) = NULL OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	IF @Справочник <> N'Схемы импорта'
	BEGIN
		SET @Сообщение = 'Справочник ' + @Справочник + ' не поддерживается'
		RETURN -1
	END
	IF EXISTS (SELECT * FROM [Схемы импорта] WHERE [Наименование схемы импорта] = @Наименование)
	BEGIN
		SET @Сообщение = 'Схема импорта ' + @Наименование + ' уже есть'
		RETURN 0
	END
	INSERT INTO [Схемы импорта] ([Наименование схемы импорта], [Операция]) VALUES (@Наименование, @Сообщение)
	SET @Сообщение = ''
	RETURN SCOPE_IDENTITY()
END
GO

-- Настраиваемый отчет записи справочника (схемы импорта) без пользователя: отчет с наименованием схемы,
-- его код в схеме; у схемы с отчетом — ее отчет. Возврат: код отчета; -1 и @Сообщение — схемы нет.
CREATE PROCEDURE [dbo].[Настраиваемый_отчет_создание_без_пользователя]
	@Справочник nvarchar(100),
	@Код int,
	@Сообщение varchar(300) = NULL OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @Отчет int
	IF @Справочник <> N'Схема_импорта' OR NOT EXISTS (SELECT * FROM [Схемы импорта] WHERE [Код схемы импорта] = @Код)
	BEGIN
		SET @Сообщение = 'Нет записи ' + CAST(@Код AS varchar(10)) + ' в справочнике ' + @Справочник
		RETURN -1
	END
	SELECT @Отчет = [Код_отчета] FROM [Схемы импорта] WHERE [Код схемы импорта] = @Код
	IF @Отчет > 0 RETURN @Отчет
	INSERT INTO [Настраиваемые отчеты] ([Наименование отчета]) SELECT [Наименование схемы импорта] FROM [Схемы импорта] WHERE [Код схемы импорта] = @Код
	SET @Отчет = SCOPE_IDENTITY()
	UPDATE [Схемы импорта] SET [Код_отчета] = @Отчет WHERE [Код схемы импорта] = @Код
	RETURN @Отчет
END
GO

-- Интервалы дат отчета: относительные интервалы (@Относительные = 1), затем @Месяцев месяцев от текущего,
-- сдвинутого на @Сдвиг месяцев назад, вида «Декабрь 2026».
CREATE PROCEDURE [dbo].[RS_Список_месяцев]
	@Месяцев int,
	@Сдвиг int,
	@Относительные bit
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @i int, @d datetime
	CREATE TABLE #Интервалы ([Порядок] int IDENTITY(1,1), [Наименование] nvarchar(100))
	IF @Относительные = 1
		INSERT INTO #Интервалы ([Наименование]) SELECT [Наименование] FROM [Относительные интервалы дат] ORDER BY [Код]
	SET @i = 0
	WHILE @i < @Месяцев
	BEGIN
		SET @d = DATEADD(month, -(@i + @Сдвиг), GETDATE())
		INSERT INTO #Интервалы ([Наименование]) VALUES (CASE MONTH(@d) WHEN 1 THEN N'Январь' WHEN 2 THEN N'Февраль' WHEN 3 THEN N'Март'
			WHEN 4 THEN N'Апрель' WHEN 5 THEN N'Май' WHEN 6 THEN N'Июнь' WHEN 7 THEN N'Июль' WHEN 8 THEN N'Август'
			WHEN 9 THEN N'Сентябрь' WHEN 10 THEN N'Октябрь' WHEN 11 THEN N'Ноябрь' ELSE N'Декабрь' END + N' ' + CAST(YEAR(@d) AS nvarchar(4)))
		SET @i = @i + 1
	END
	SELECT [Наименование] FROM #Интервалы ORDER BY [Порядок]
	DROP TABLE #Интервалы
END
GO

-- Диалог схем экспорта (J5)
-- Настраиваемые отчеты по справочникам: 'Экспорт XML' — отчет схемы экспорта в XML (поля и интервал дат выгрузки),
-- 'Прайсы' — отчеты действия перед выгрузкой; владелец отчета — пользователь Маркета
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Настраиваемые отчеты' AND COLUMN_NAME = N'Справочник')
	ALTER TABLE [dbo].[Настраиваемые отчеты] ADD [Справочник] nvarchar(100) NULL
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Настраиваемые отчеты' AND COLUMN_NAME = N'Код пользователя')
	ALTER TABLE [dbo].[Настраиваемые отчеты] ADD [Код пользователя] int NULL
GO

-- Поля, которые отчеты справочника могут выводить: поле [Наименование] таблицы [Справочник]; [Код поля] — номер поля в справочнике отчета
IF OBJECT_ID(N'[dbo].[Поля справочников отчетов]') IS NULL
CREATE TABLE [dbo].[Поля справочников отчетов] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Справочник отчета] nvarchar(100) NOT NULL,
	[Код поля] int NOT NULL,
	[Наименование] nvarchar(128) NOT NULL,
	[Справочник] nvarchar(100) NOT NULL
)
GO
IF NOT EXISTS (SELECT * FROM [Поля справочников отчетов] WHERE [Справочник отчета] = N'Экспорт XML')
BEGIN
	INSERT INTO [Поля справочников отчетов] ([Справочник отчета], [Код поля], [Наименование], [Справочник]) VALUES (N'Экспорт XML', 1, N'Номер документа', N'Документы')
	INSERT INTO [Поля справочников отчетов] ([Справочник отчета], [Код поля], [Наименование], [Справочник]) VALUES (N'Экспорт XML', 2, N'Дата', N'Документы')
	INSERT INTO [Поля справочников отчетов] ([Справочник отчета], [Код поля], [Наименование], [Справочник]) VALUES (N'Экспорт XML', 3, N'Сумма', N'Документы')
	INSERT INTO [Поля справочников отчетов] ([Справочник отчета], [Код поля], [Наименование], [Справочник]) VALUES (N'Экспорт XML', 4, N'Примечание к документу', N'Документы')
	INSERT INTO [Поля справочников отчетов] ([Справочник отчета], [Код поля], [Наименование], [Справочник]) VALUES (N'Экспорт XML', 5, N'Наименование партнера', N'Партнеры')
	INSERT INTO [Поля справочников отчетов] ([Справочник отчета], [Код поля], [Наименование], [Справочник]) VALUES (N'Экспорт XML', 6, N'ИНН', N'Партнеры')
	INSERT INTO [Поля справочников отчетов] ([Справочник отчета], [Код поля], [Наименование], [Справочник]) VALUES (N'Экспорт XML', 7, N'Адрес', N'Партнеры')
END
GO

-- Поля настраиваемого отчета по порядку [Код записи]; [Код записи в таблице] — запись [Поля справочников отчетов]
IF OBJECT_ID(N'[dbo].[Поля настраиваемых отчетов]') IS NULL
CREATE TABLE [dbo].[Поля настраиваемых отчетов] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код отчета] int NOT NULL,
	[Код поля] int NOT NULL,
	[Код записи в таблице] int NOT NULL
)
GO

-- Поля справочника отчетов; [Выбор] — поле есть в отчете @Код_отчета, [Код записи] — его запись в отчете (NULL — нет)
CREATE PROCEDURE [dbo].[mm_Список_полей_отчетов_по_справочнику]
	@Справочник varchar(100),
	@Код_отчета int
AS
BEGIN
	SET NOCOUNT ON
	SELECT о.[Код записи], CAST(CASE WHEN о.[Код записи] IS NULL THEN 0 ELSE 1 END AS bit) AS [Выбор], с.[Наименование], с.[Справочник],
		с.[Код записи] AS [Код записи в таблице], с.[Код поля]
	FROM [Поля справочников отчетов] с
	LEFT JOIN [Поля настраиваемых отчетов] о ON о.[Код записи в таблице] = с.[Код записи] AND о.[Код отчета] = @Код_отчета
	WHERE с.[Справочник отчета] = @Справочник
	ORDER BY CASE WHEN о.[Код записи] IS NULL THEN 1 ELSE 0 END, о.[Код записи], с.[Код записи]
END
GO

-- Поле справочника (запись @Код_записи_в_таблице с номером @Код_поля) в отчет, если его там нет. Возврат: 0, -1 — нет отчета или поля
CREATE PROCEDURE [dbo].[Настраиваемый_отчет_Добавить_поле]
	@Код_отчета int,
	@Код_поля int,
	@Код_записи_в_таблице int
AS
BEGIN
	SET NOCOUNT ON
	IF NOT EXISTS (SELECT * FROM [Настраиваемые отчеты] WHERE [Код отчета] = @Код_отчета)
		OR NOT EXISTS (SELECT * FROM [Поля справочников отчетов] WHERE [Код записи] = @Код_записи_в_таблице AND [Код поля] = @Код_поля)
		RETURN -1
	IF NOT EXISTS (SELECT * FROM [Поля настраиваемых отчетов] WHERE [Код отчета] = @Код_отчета AND [Код записи в таблице] = @Код_записи_в_таблице)
		INSERT INTO [Поля настраиваемых отчетов] ([Код отчета], [Код поля], [Код записи в таблице]) VALUES (@Код_отчета, @Код_поля, @Код_записи_в_таблице)
	RETURN 0
END
GO

-- Поле справочника из отчета. Возврат: 0, -1 — нет отчета
CREATE PROCEDURE [dbo].[Настраиваемый_отчет_Удалить_поле]
	@Код_отчета int,
	@Код_поля int,
	@Код_записи_в_таблице int
AS
BEGIN
	SET NOCOUNT ON
	IF NOT EXISTS (SELECT * FROM [Настраиваемые отчеты] WHERE [Код отчета] = @Код_отчета) RETURN -1
	DELETE FROM [Поля настраиваемых отчетов]
	WHERE [Код отчета] = @Код_отчета AND [Код поля] = @Код_поля AND [Код записи в таблице] = @Код_записи_в_таблице
	RETURN 0
END
GO

-- Новая схема экспорта документов в XML: свой отчет справочника 'Экспорт XML' (поля и интервал дат выгрузки) и своя
-- структура XML — <Документы>, по строке запроса выгрузки {Query} <Документ Номер=""> с датой, партнером и суммой.
-- Возврат: код схемы, -1 — схема с таким наименованием уже есть.
CREATE PROCEDURE [dbo].[Экспорт_Создать_схему_экспорта_XML]
	@newName nvarchar(255)
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @Отчет int, @Структура int, @Схема int, @Корень int, @Коллекция int, @Строка int
	IF EXISTS (SELECT * FROM [Схемы экспорта] WHERE [Наименование схемы экспорта] = @newName) RETURN -1
	INSERT INTO [Настраиваемые отчеты] ([Наименование отчета], [Справочник]) VALUES (@newName, N'Экспорт XML')
	SET @Отчет = SCOPE_IDENTITY()
	SELECT @Структура = ISNULL(MAX([Код структуры]), 0) + 1 FROM [XML_Состав_Структуры]
	IF EXISTS (SELECT * FROM [Схемы экспорта] WHERE [Код cтруктуры XML] >= @Структура)
		SELECT @Структура = MAX([Код cтруктуры XML]) + 1 FROM [Схемы экспорта]
	INSERT INTO [XML_Состав_Структуры] ([Код структуры], [Тип элемента], [Имя элемента], [Значение элемента], [Родитель], [Очередность])
	VALUES (@Структура, 2, N'Документы', N'', 0, 1)
	SET @Корень = SCOPE_IDENTITY()
	INSERT INTO [XML_Состав_Структуры] ([Код структуры], [Тип элемента], [Имя элемента], [Значение элемента], [Родитель], [Очередность])
	VALUES (@Структура, 4, N'', N'{Query}', @Корень, 1)
	SET @Коллекция = SCOPE_IDENTITY()
	INSERT INTO [XML_Состав_Структуры] ([Код структуры], [Тип элемента], [Имя элемента], [Значение элемента], [Родитель], [Очередность])
	VALUES (@Структура, 2, N'Документ', N'', @Коллекция, 1)
	SET @Строка = SCOPE_IDENTITY()
	INSERT INTO [XML_Состав_Структуры] ([Код структуры], [Тип элемента], [Имя элемента], [Значение элемента], [Формат], [Родитель], [Очередность])
	VALUES (@Структура, 1, N'Номер', N'[Номер документа]', N'', @Строка, 1)
	INSERT INTO [XML_Состав_Структуры] ([Код структуры], [Тип элемента], [Имя элемента], [Значение элемента], [Формат], [Родитель], [Очередность])
	VALUES (@Структура, 2, N'Дата', N'[Дата]', N'dd.MM.yyyy', @Строка, 2)
	INSERT INTO [XML_Состав_Структуры] ([Код структуры], [Тип элемента], [Имя элемента], [Значение элемента], [Формат], [Родитель], [Очередность])
	VALUES (@Структура, 2, N'Партнер', N'[Наименование партнера]', N'', @Строка, 3)
	INSERT INTO [XML_Состав_Структуры] ([Код структуры], [Тип элемента], [Имя элемента], [Значение элемента], [Формат], [Родитель], [Очередность])
	VALUES (@Структура, 2, N'Сумма', N'[Сумма]', N'0.00', @Строка, 4)
	INSERT INTO [Схемы экспорта] ([Наименование схемы экспорта], [Вид схемы экспорта], [Код отчета], [Код cтруктуры XML])
	VALUES (@newName, N'Экспорт документов в XML', @Отчет, @Структура)
	SET @Схема = SCOPE_IDENTITY()
	RETURN @Схема
END
GO

-- В отчет схемы — поля его справочника, на которые ссылается ([Поле]) структура XML схемы. Возврат: число добавленных полей, -1 — нет схемы или отчета
CREATE PROCEDURE [dbo].[XML_Структуры_Проставить_поля_в_документном_отчете]
	@Код_Схемы int
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @Отчет int, @Структура int, @Справочник nvarchar(100)
	SELECT @Отчет = с.[Код отчета], @Структура = с.[Код cтруктуры XML], @Справочник = о.[Справочник]
	FROM [Схемы экспорта] с JOIN [Настраиваемые отчеты] о ON о.[Код отчета] = с.[Код отчета]
	WHERE с.[Код схемы экспорта] = @Код_Схемы
	IF @Отчет IS NULL RETURN -1
	INSERT INTO [Поля настраиваемых отчетов] ([Код отчета], [Код поля], [Код записи в таблице])
	SELECT @Отчет, п.[Код поля], п.[Код записи] FROM [Поля справочников отчетов] п
	WHERE п.[Справочник отчета] = @Справочник
	AND NOT EXISTS (SELECT * FROM [Поля настраиваемых отчетов] о WHERE о.[Код отчета] = @Отчет AND о.[Код записи в таблице] = п.[Код записи])
	AND EXISTS (SELECT * FROM [XML_Состав_Структуры] э WHERE э.[Код структуры] = @Структура
		AND CHARINDEX(N'[' + п.[Наименование] + N']', ISNULL(э.[Имя элемента], N'') + ISNULL(э.[Значение элемента], N'')
			+ ISNULL(э.[Условие Значение1], N'') + ISNULL(э.[Условие Значение2], N'')) > 0)
	ORDER BY п.[Код записи]
	RETURN @@ROWCOUNT
END
GO

-- Настраиваемые отчеты справочника (для действия перед выгрузкой — 'Прайсы') с их пользователями
CREATE PROCEDURE [dbo].[RS_Список_настраиваемых_отчетов_пользователя]
	@Справочник varchar(100)
AS
BEGIN
	SET NOCOUNT ON
	SELECT о.[Код отчета], о.[Наименование отчета] AS [Настройка], ISNULL(п.[Имя пользователя], N'') AS [Пользователь]
	FROM [Настраиваемые отчеты] о LEFT JOIN [Пользователи] п ON п.[Код пользователя] = о.[Код пользователя]
	WHERE о.[Справочник] = @Справочник
	ORDER BY о.[Наименование отчета]
END
GO

-- Поля и интервал дат отчета схемы экспорта в XML для RS_Экспорт_документов_в_XML_по_схеме: @Поля — поля отчета по порядку
-- (д. — Документы, п. — Партнеры), NULL — у схемы нет отчета с полями; @С, @По — границы интервала дат отчета, NULL — без интервала
CREATE PROCEDURE [dbo].[Экспорт_XML_Поля_отчета_схемы]
	@Схема_экспорта int,
	@Поля nvarchar(max) OUTPUT,
	@С datetime OUTPUT,
	@По datetime OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @Отчет int, @Интервал nvarchar(100), @д int, @м int, @г int
	SELECT @Отчет = с.[Код отчета], @Интервал = о.[Интервал дат]
	FROM [Схемы экспорта] с JOIN [Настраиваемые отчеты] о ON о.[Код отчета] = с.[Код отчета]
	WHERE с.[Код схемы экспорта] = @Схема_экспорта
	SET @Поля = N''
	SELECT @Поля += N', ' + CASE п.[Справочник] WHEN N'Партнеры' THEN N'п.[' ELSE N'д.[' END + п.[Наименование] + N']'
	FROM [Поля настраиваемых отчетов] о JOIN [Поля справочников отчетов] п ON п.[Код записи] = о.[Код записи в таблице]
	WHERE о.[Код отчета] = @Отчет
	ORDER BY о.[Код записи]
	SET @Поля = CASE WHEN @Поля = N'' THEN NULL ELSE STUFF(@Поля, 1, 2, N'') END
	SELECT @д = DATEDIFF(day, 0, GETDATE()), @м = DATEDIFF(month, 0, GETDATE()), @г = DATEDIFF(year, 0, GETDATE())
	SET @С = CASE @Интервал WHEN N'Сегодня' THEN DATEADD(day, @д, 0) WHEN N'Вчера' THEN DATEADD(day, @д - 1, 0)
		WHEN N'Текущая неделя' THEN DATEADD(day, @д / 7 * 7, 0) WHEN N'Прошлая неделя' THEN DATEADD(day, @д / 7 * 7 - 7, 0)
		WHEN N'Текущий месяц' THEN DATEADD(month, @м, 0) WHEN N'Прошлый месяц' THEN DATEADD(month, @м - 1, 0)
		WHEN N'Текущий год' THEN DATEADD(year, @г, 0) END
	SET @По = CASE @Интервал WHEN N'Сегодня' THEN DATEADD(day, @д + 1, 0) WHEN N'Вчера' THEN DATEADD(day, @д, 0)
		WHEN N'Текущая неделя' THEN DATEADD(day, @д / 7 * 7 + 7, 0) WHEN N'Прошлая неделя' THEN DATEADD(day, @д / 7 * 7, 0)
		WHEN N'Текущий месяц' THEN DATEADD(month, @м + 1, 0) WHEN N'Прошлый месяц' THEN DATEADD(month, @м, 0)
		WHEN N'Текущий год' THEN DATEADD(year, @г + 1, 0) END
	RETURN 0
END
GO
