-- Замена MS SQL Server (stubs/SqlServer): затравка базы Маркет для обменов с ST-Chicago и LordaDor, продолжение
-- Documents.sql — склады, валюты, единицы, прайсы и цены, маршруты, платежи, колонки документов и справочников,
-- которые читают выгрузки, и общие процедуры: документы к выгрузке, остатки и долги на дату, заказ покупателя.
-- Код типа операции: 1 — приход, 2 — расход (и заказ покупателя), 3 — перемещение, 4 — возврат поставщику.
-- Остатки и долги не хранятся: их считают по проведённым документам; загруженный заказ не проведён.

-- Колонки и таблицы, общие с другими заданиями, добавляются, если их нет.
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Фирмы' AND COLUMN_NAME = N'ИНН фирмы')
	ALTER TABLE [dbo].[Фирмы] ADD [ИНН фирмы] nvarchar(12) NOT NULL DEFAULT ('')
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Фирмы' AND COLUMN_NAME = N'Адрес')
	ALTER TABLE [dbo].[Фирмы] ADD [Адрес] nvarchar(255) NOT NULL DEFAULT ('')
GO
-- Торговая точка платит через плательщика ([Код плательщика]; NULL — сама)
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Партнеры' AND COLUMN_NAME = N'Код плательщика')
	ALTER TABLE [dbo].[Партнеры] ADD [Код плательщика] int NULL
GO
-- Код, под которым контрагент по договору знает нашу фирму (договор с LordaDor)
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Договора' AND COLUMN_NAME = N'Партнерский код нашей фирмы')
	ALTER TABLE [dbo].[Договора] ADD [Партнерский код нашей фирмы] nvarchar(50) NOT NULL DEFAULT ('')
GO
-- Код агента во внешних системах
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Торговые агенты' AND COLUMN_NAME = N'Строковый код')
	ALTER TABLE [dbo].[Торговые агенты] ADD [Строковый код] nvarchar(32) NOT NULL DEFAULT ('')
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Товары' AND COLUMN_NAME = N'Артикул')
	ALTER TABLE [dbo].[Товары] ADD [Артикул] nvarchar(32) NOT NULL DEFAULT ('')
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Товары' AND COLUMN_NAME = N'Штрихкод')
	ALTER TABLE [dbo].[Товары] ADD [Штрихкод] nvarchar(32) NOT NULL DEFAULT ('')
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Товары' AND COLUMN_NAME = N'Код единицы')
	ALTER TABLE [dbo].[Товары] ADD [Код единицы] int NULL
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Товары' AND COLUMN_NAME = N'Ставка НДС')
	ALTER TABLE [dbo].[Товары] ADD [Ставка НДС] decimal(5,2) NOT NULL DEFAULT (20)
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Документы' AND COLUMN_NAME = N'Код склада')
	ALTER TABLE [dbo].[Документы] ADD [Код склада] int NULL
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Документы' AND COLUMN_NAME = N'Код склада получателя')
	ALTER TABLE [dbo].[Документы] ADD [Код склада получателя] int NULL
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Документы' AND COLUMN_NAME = N'Код валюты')
	ALTER TABLE [dbo].[Документы] ADD [Код валюты] int NULL
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Документы' AND COLUMN_NAME = N'НДС включен')
	ALTER TABLE [dbo].[Документы] ADD [НДС включен] bit NOT NULL DEFAULT (1)
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Документы' AND COLUMN_NAME = N'Проведен')
	ALTER TABLE [dbo].[Документы] ADD [Проведен] bit NOT NULL DEFAULT (0)
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Документы' AND COLUMN_NAME = N'Дата доставки')
	ALTER TABLE [dbo].[Документы] ADD [Дата доставки] datetime NULL
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Документы' AND COLUMN_NAME = N'Код торгового агента')
	ALTER TABLE [dbo].[Документы] ADD [Код торгового агента] int NULL
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Документы' AND COLUMN_NAME = N'Код импортного документа')
	ALTER TABLE [dbo].[Документы] ADD [Код импортного документа] nvarchar(32) NULL
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Документы' AND COLUMN_NAME = N'Дата создания')
	ALTER TABLE [dbo].[Документы] ADD [Дата создания] datetime NULL
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Документы' AND COLUMN_NAME = N'Широта')
	ALTER TABLE [dbo].[Документы] ADD [Широта] decimal(9,6) NULL
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Документы' AND COLUMN_NAME = N'Долгота')
	ALTER TABLE [dbo].[Документы] ADD [Долгота] decimal(9,6) NULL
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Товарооборот' AND COLUMN_NAME = N'Код прайса')
	ALTER TABLE [dbo].[Товарооборот] ADD [Код прайса] int NULL
GO
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Товарооборот' AND COLUMN_NAME = N'Ставка НДС')
	ALTER TABLE [dbo].[Товарооборот] ADD [Ставка НДС] decimal(5,2) NOT NULL DEFAULT (0)
GO

IF OBJECT_ID(N'[dbo].[Склады]') IS NULL
CREATE TABLE [dbo].[Склады] (
	[Код склада] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование склада] nvarchar(255) NOT NULL
)
GO

IF OBJECT_ID(N'[dbo].[Валюты]') IS NULL
CREATE TABLE [dbo].[Валюты] (
	[Код валюты] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование валюты] nvarchar(50) NOT NULL,
	[Код ISO] nvarchar(3) NOT NULL DEFAULT ('')
)
GO

IF OBJECT_ID(N'[dbo].[Единицы измерения]') IS NULL
CREATE TABLE [dbo].[Единицы измерения] (
	[Код единицы] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование единицы] nvarchar(50) NOT NULL
)
GO

IF OBJECT_ID(N'[dbo].[Прайсы]') IS NULL
CREATE TABLE [dbo].[Прайсы] (
	[Код прайса] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование прайса] nvarchar(255) NOT NULL,
	[Код валюты] int NULL
)
GO

IF OBJECT_ID(N'[dbo].[Цены]') IS NULL
CREATE TABLE [dbo].[Цены] (
	[Код прайса] int NOT NULL,
	[Код товара] int NOT NULL,
	[Цена] decimal(19,4) NOT NULL,
	PRIMARY KEY ([Код прайса], [Код товара])
)
GO

IF OBJECT_ID(N'[dbo].[Маршруты]') IS NULL
CREATE TABLE [dbo].[Маршруты] (
	[Код маршрута] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование маршрута] nvarchar(255) NOT NULL,
	[Код торгового агента] int NULL
)
GO

IF OBJECT_ID(N'[dbo].[Точки маршрутов]') IS NULL
CREATE TABLE [dbo].[Точки маршрутов] (
	[Код маршрута] int NOT NULL,
	[Код партнера] int NOT NULL
)
GO

-- Оплаты покупателей; [Код документа] — оплаченный расход (NULL — аванс)
IF OBJECT_ID(N'[dbo].[Платежи]') IS NULL
CREATE TABLE [dbo].[Платежи] (
	[Код платежа] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Номер платежа] nvarchar(50) NOT NULL DEFAULT (''),
	[Дата платежа] datetime NOT NULL,
	[Код партнера] int NOT NULL,
	[Код документа] int NULL,
	[Сумма] decimal(19,4) NOT NULL
)
GO

-- Имя глобальной временной таблицы сеанса (@spid) для набора строк, который заполняет вызывающий или
-- процедура подготовки выгрузки; прежняя таблица с этим именем удаляется.
CREATE PROCEDURE [dbo].[Глобальная_временная_таблица]
	@spid int,
	@Таблица varchar(50) OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	SET @Таблица = '##' + @Таблица + '_' + CAST(@spid AS varchar(10))
	IF OBJECT_ID('tempdb..' + @Таблица) IS NOT NULL
		EXEC ('DROP TABLE ' + @Таблица)
	RETURN 0
END
GO

-- Проведённые документы с датой от @от по @до вида @Код_типа_операции (0 — приходы, расходы, перемещения и возвраты):
-- их коды — в глобальную временную таблицу сеанса, имя которой возвращается в @Таблица.
CREATE PROCEDURE [dbo].[Документы_для_выгрузки]
	@spid int,
	@Таблица varchar(50) OUTPUT,
	@от datetime,
	@до datetime,
	@Код_типа_операции int = 0
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @sql nvarchar(max)
	EXEC [Глобальная_временная_таблица] @spid, @Таблица OUTPUT
	SET @sql = N'SELECT [Код документа] INTO ' + @Таблица + N' FROM [Документы] WHERE [Проведен] = 1 AND [Код типа операции] IN (1, 2, 3, 4)
		AND (@тип = 0 OR [Код типа операции] = @тип) AND [Дата] >= @от AND [Дата] <= @до'
	EXEC sp_executesql @sql, N'@от datetime, @до datetime, @тип int', @от, @до, @Код_типа_операции
	RETURN 0
END
GO

-- Остатки по складам на @Дата в таблицу #Остатки вызывающего ([Код склада], [Код товара], [Количество]): приход и
-- перемещение на склад — в плюс, расход, возврат и перемещение со склада — в минус. Ненулевые, а с @Период_дней —
-- и нулевые, если товар двигался за столько дней.
CREATE PROCEDURE [dbo].[Остатки_на_дату]
	@Дата datetime,
	@Период_дней int = NULL
AS
BEGIN
	SET NOCOUNT ON
	INSERT INTO #Остатки ([Код склада], [Код товара], [Количество])
	SELECT m.[Код склада], m.[Код товара], CAST(SUM(m.[Количество]) AS decimal(18,6))
	FROM (
		SELECT d.[Код склада] AS [Код склада], t.[Код товара] AS [Код товара], d.[Дата] AS [Дата],
			CASE WHEN d.[Код типа операции] = 1 THEN t.[Количество] ELSE 0 - t.[Количество] END AS [Количество]
		FROM [Документы] d JOIN [Товарооборот] t ON t.[Код документа] = d.[Код документа]
		WHERE d.[Проведен] = 1 AND d.[Код типа операции] IN (1, 2, 3, 4) AND d.[Дата] <= @Дата
		UNION ALL
		SELECT d.[Код склада получателя], t.[Код товара], d.[Дата], t.[Количество]
		FROM [Документы] d JOIN [Товарооборот] t ON t.[Код документа] = d.[Код документа]
		WHERE d.[Проведен] = 1 AND d.[Код типа операции] = 3 AND d.[Дата] <= @Дата
	) m
	GROUP BY m.[Код склада], m.[Код товара]
	HAVING SUM(m.[Количество]) <> 0 OR MAX(m.[Дата]) >= DATEADD(day, -@Период_дней, @Дата)
	RETURN 0
END
GO

-- Долги на @Дата в таблицу #Долги вызывающего ([Код документа], [Код плательщика], [Долг]): проведённые расходы,
-- сумма которых больше оплат по ним (по @Дата); плательщик — плательщик торговой точки или она сама.
CREATE PROCEDURE [dbo].[Долги_на_дату]
	@Дата datetime
AS
BEGIN
	SET NOCOUNT ON
	INSERT INTO #Долги ([Код документа], [Код плательщика], [Долг])
	SELECT x.[Код документа], x.[Код плательщика], x.[Сумма] - x.[Оплачено]
	FROM (
		SELECT d.[Код документа] AS [Код документа], ISNULL(p.[Код плательщика], d.[Код партнера]) AS [Код плательщика], d.[Сумма] AS [Сумма],
			CAST(ISNULL((SELECT SUM(o.[Сумма]) FROM [Платежи] o WHERE o.[Код документа] = d.[Код документа] AND o.[Дата платежа] <= @Дата), 0) AS decimal(19,2)) AS [Оплачено]
		FROM [Документы] d LEFT JOIN [Партнеры] p ON p.[Код партнера] = d.[Код партнера]
		WHERE d.[Код типа операции] = 2 AND d.[Проведен] = 1 AND d.[Дата] <= @Дата
	) x
	WHERE x.[Сумма] > x.[Оплачено]
	RETURN 0
END
GO

-- Торговый агент по строковому коду (новый код заводит агента) или, без кода, по ФИО. Возврат: код агента, 0 — нет.
CREATE PROCEDURE [dbo].[Торговый_агент]
	@Строковый_код varchar(32),
	@Фамилия varchar(32),
	@Имя varchar(32),
	@Отчество varchar(32)
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @Код int, @ФИО varchar(100)
	SET @ФИО = LTRIM(RTRIM(ISNULL(@Фамилия, '') + ' ' + ISNULL(@Имя, '') + ' ' + ISNULL(@Отчество, '')))
	IF ISNULL(@Строковый_код, '') = ''
		SELECT @Код = MIN([Код торгового агента]) FROM [Торговые агенты] WHERE [ФИО агента] = @ФИО
	ELSE
	BEGIN
		SELECT @Код = MIN([Код торгового агента]) FROM [Торговые агенты] WHERE [Строковый код] = @Строковый_код
		IF @Код IS NULL
		BEGIN
			INSERT INTO [Торговые агенты] ([ФИО агента], [Строковый код]) VALUES (@ФИО, @Строковый_код)
			SET @Код = SCOPE_IDENTITY()
		END
	END
	RETURN ISNULL(@Код, 0)
END
GO

-- Заказ покупателя из строк #Строки вызывающего ([Код товара], [Артикул], [Цена шт], [Количество], [Код прайса], [НДС];
-- артикул — для сообщения о неизвестном товаре): расход по договору фирмы с торговой точкой, «Новый», не проведён.
-- Возврат: код документа; -1 — ошибка записи, -3 — заказ неверен (текст в @Сообщение).
CREATE PROCEDURE [dbo].[Заказ_покупателя]
	@Код_импортного_документа varchar(32),
	@Номер_документа varchar(50),
	@Дата datetime,
	@Код_фирмы int,
	@Код_партнера int,
	@Код_склада int,
	@Код_торгового_агента int,
	@Примечание_к_документу varchar(512),
	@Дата_доставки datetime,
	@Сообщение varchar(300) OUTPUT,
	@Код_валюты int = NULL,
	@НДС_включен bit = 1,
	@Дата_создания datetime = NULL,
	@Широта decimal(9,6) = NULL,
	@Долгота decimal(9,6) = NULL
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @Код_документа int, @Код_договора int
	SET @Сообщение = ''
	SELECT @Код_договора = MIN([Код договора]) FROM [Договора]
	WHERE [Код партнера] = @Код_партнера AND [Код фирмы] = @Код_фирмы AND [Договор закрыт] = 0
	IF @Код_договора IS NULL
		SET @Сообщение = 'Нет договора фирмы ' + ISNULL(CAST(@Код_фирмы AS varchar(10)), '?') + ' с торговой точкой ' + ISNULL(CAST(@Код_партнера AS varchar(10)), '?')
	ELSE IF NOT EXISTS (SELECT * FROM [Склады] WHERE [Код склада] = @Код_склада)
		SET @Сообщение = 'Нет склада с кодом ' + CAST(@Код_склада AS varchar(10))
	ELSE IF NOT EXISTS (SELECT * FROM #Строки)
		SET @Сообщение = 'В заказе нет товаров'
	ELSE IF EXISTS (SELECT * FROM #Строки x WHERE NOT EXISTS (SELECT * FROM [Товары] g WHERE g.[Код товара] = x.[Код товара]))
		SELECT @Сообщение = 'Неизвестный товар ' + MIN(ISNULL(x.[Артикул], CAST(x.[Код товара] AS varchar(10)))) FROM #Строки x
		WHERE NOT EXISTS (SELECT * FROM [Товары] g WHERE g.[Код товара] = x.[Код товара])
	IF @Сообщение <> '' RETURN -3
	BEGIN TRY
		BEGIN TRANSACTION
		INSERT INTO [Документы] ([GUID], [Код типа операции], [Номер документа], [Дата], [Код договора], [Код партнера], [Сумма],
			[Код склада], [Код валюты], [НДС включен], [Проведен], [Код статуса], [Примечание к документу], [Дата доставки],
			[Код торгового агента], [Код импортного документа], [Дата создания], [Широта], [Долгота])
		SELECT NEWID(), 2, @Номер_документа, @Дата, @Код_договора, @Код_партнера,
			(SELECT CAST(SUM([Количество] * [Цена шт]) AS decimal(18,2)) FROM #Строки), @Код_склада,
			CASE WHEN @Код_валюты > 0 THEN @Код_валюты END, @НДС_включен, 0,
			(SELECT MIN([Код статуса]) FROM [Статусы документов] WHERE [Код типа операции] = 2 AND [Наименование] = N'Новый'),
			@Примечание_к_документу, @Дата_доставки, CASE WHEN @Код_торгового_агента > 0 THEN @Код_торгового_агента END,
			@Код_импортного_документа, ISNULL(@Дата_создания, GETDATE()), @Широта, @Долгота
		SET @Код_документа = SCOPE_IDENTITY()
		INSERT INTO [Товарооборот] ([Код документа], [Код товара], [Количество], [Цена], [Код прайса], [Ставка НДС])
		SELECT @Код_документа, [Код товара], [Количество], [Цена шт], [Код прайса], [НДС] FROM #Строки
		COMMIT TRANSACTION
	END TRY
	BEGIN CATCH
		IF @@TRANCOUNT > 0 ROLLBACK TRANSACTION
		SET @Сообщение = ERROR_MESSAGE()
		SET @Код_документа = -1
	END CATCH
	RETURN @Код_документа
END
GO
