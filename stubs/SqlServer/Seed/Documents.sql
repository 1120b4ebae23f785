-- Замена MS SQL Server (stubs/SqlServer): торговые данные базы Маркет — справочники, документы,
-- товарооборот и платежи. Из них процедуры обменов (Chicago.sql, LordaDor.sql) считают выгрузки,
-- в них же пишут загруженные заказы. Остатки и долги не хранятся: их считают по проведённым документам.

CREATE TABLE [dbo].[Фирмы] (
	[Код фирмы] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование фирмы] nvarchar(255) NOT NULL,
	[ИНН фирмы] nvarchar(12) NOT NULL DEFAULT (''),
	[Адрес] nvarchar(255) NOT NULL DEFAULT ('')
)
GO

-- Покупатели и поставщики; торговая точка платит через плательщика ([Код плательщика]; NULL — сама)
CREATE TABLE [dbo].[Партнеры] (
	[Код партнера] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование партнера] nvarchar(255) NOT NULL,
	[ИНН] nvarchar(12) NOT NULL DEFAULT (''),
	[Адрес] nvarchar(255) NOT NULL DEFAULT (''),
	[Код плательщика] int NULL
)
GO

CREATE TABLE [dbo].[Склады] (
	[Код склада] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование склада] nvarchar(255) NOT NULL
)
GO

CREATE TABLE [dbo].[Валюты] (
	[Код валюты] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование валюты] nvarchar(50) NOT NULL,
	[Код ISO] nvarchar(3) NOT NULL DEFAULT ('')
)
GO

CREATE TABLE [dbo].[Единицы измерения] (
	[Код единицы] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование единицы] nvarchar(50) NOT NULL
)
GO

CREATE TABLE [dbo].[Группы товаров] (
	[Код группы] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование группы] nvarchar(255) NOT NULL
)
GO

CREATE TABLE [dbo].[Товары] (
	[Код товара] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование товара] nvarchar(255) NOT NULL,
	[Артикул] nvarchar(32) NOT NULL DEFAULT (''),
	[Штрихкод] nvarchar(32) NOT NULL DEFAULT (''),
	[Код группы] int NULL,
	[Код единицы] int NULL,
	[Ставка НДС] decimal(5,2) NOT NULL DEFAULT (20)
)
GO

CREATE TABLE [dbo].[Прайсы] (
	[Код прайса] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование прайса] nvarchar(255) NOT NULL,
	[Код валюты] int NULL
)
GO

CREATE TABLE [dbo].[Цены] (
	[Код прайса] int NOT NULL,
	[Код товара] int NOT NULL,
	[Цена] decimal(19,4) NOT NULL,
	PRIMARY KEY ([Код прайса], [Код товара])
)
GO

-- Торговые агенты; [Строковый код] — код агента во внешних системах
CREATE TABLE [dbo].[Сотрудники] (
	[Код сотрудника] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Строковый код] nvarchar(32) NOT NULL DEFAULT (''),
	[Фамилия] nvarchar(50) NOT NULL DEFAULT (''),
	[Имя] nvarchar(50) NOT NULL DEFAULT (''),
	[Отчество] nvarchar(50) NOT NULL DEFAULT ('')
)
GO

CREATE TABLE [dbo].[Маршруты] (
	[Код маршрута] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование маршрута] nvarchar(255) NOT NULL,
	[Код сотрудника] int NULL
)
GO

CREATE TABLE [dbo].[Точки маршрутов] (
	[Код маршрута] int NOT NULL,
	[Код партнера] int NOT NULL
)
GO

-- Код типа операции: 1 — приход, 2 — расход (и заказ покупателя), 3 — перемещение, 4 — возврат поставщику.
-- В остатки и долги идут только проведённые документы; загруженный заказ не проведён.
CREATE TABLE [dbo].[Документы] (
	[Код документа] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[GUID] nvarchar(36) NOT NULL,
	[Код типа операции] int NOT NULL,
	[Номер документа] nvarchar(50) NOT NULL DEFAULT (''),
	[Дата документа] datetime NOT NULL,
	[Код фирмы] int NOT NULL,
	[Код партнера] int NULL,
	[Код партнера по оплате] int NULL,
	[Код склада] int NOT NULL,
	[Код склада получателя] int NULL,
	[Код валюты] int NULL,
	[НДС включен] bit NOT NULL DEFAULT (1),
	[Проведен] bit NOT NULL DEFAULT (0),
	[Код статуса] int NULL,
	[Примечание к документу] nvarchar(512) NULL,
	[Дата доставки] datetime NULL,
	[Код торгового агента] int NULL,
	[Код импортного документа] nvarchar(32) NULL,
	[Дата создания] datetime NULL,
	[Широта] decimal(9,6) NULL,
	[Долгота] decimal(9,6) NULL
)
GO

CREATE TABLE [dbo].[Товарооборот] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код документа] int NOT NULL,
	[Код товара] int NOT NULL,
	[Количество] decimal(18,6) NOT NULL,
	[Цена шт] decimal(19,4) NOT NULL DEFAULT (0),
	[Код прайса] int NULL,
	[Ставка НДС] decimal(5,2) NOT NULL DEFAULT (0)
)
GO

-- Оплаты покупателей; [Код документа] — оплаченный расход (NULL — аванс)
CREATE TABLE [dbo].[Платежи] (
	[Код платежа] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Номер платежа] nvarchar(50) NOT NULL DEFAULT (''),
	[Дата платежа] datetime NOT NULL,
	[Код фирмы] int NOT NULL,
	[Код партнера] int NOT NULL,
	[Код документа] int NULL,
	[Сумма] decimal(19,4) NOT NULL
)
GO

-- Имя глобальной временной таблицы сеанса (@spid) для набора строк, который вызывающий создаёт и
-- заполняет сам, а затем передаёт процедуре загрузки; прежняя таблица с этим именем удаляется.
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

-- Остатки по складам на @Дата по проведённым документам в таблицу #Остатки вызывающего
-- ([Код склада], [Код товара], [Количество], [Последнее движение]): приход и перемещение на склад — в плюс,
-- расход, возврат поставщику и перемещение со склада — в минус.
CREATE PROCEDURE [dbo].[Остатки_на_дату]
	@Дата datetime
AS
BEGIN
	SET NOCOUNT ON
	INSERT INTO #Остатки ([Код склада], [Код товара], [Количество], [Последнее движение])
	SELECT m.[Код склада], m.[Код товара], CAST(SUM(m.[Количество]) AS decimal(18,6)), MAX(m.[Дата])
	FROM (
		SELECT d.[Код склада] AS [Код склада], t.[Код товара] AS [Код товара], d.[Дата документа] AS [Дата],
			CASE WHEN d.[Код типа операции] = 1 THEN t.[Количество] ELSE 0 - t.[Количество] END AS [Количество]
		FROM [Документы] d JOIN [Товарооборот] t ON t.[Код документа] = d.[Код документа]
		WHERE d.[Проведен] = 1 AND d.[Код типа операции] IN (1, 2, 3, 4) AND d.[Дата документа] <= @Дата
		UNION ALL
		SELECT d.[Код склада получателя], t.[Код товара], d.[Дата документа], t.[Количество]
		FROM [Документы] d JOIN [Товарооборот] t ON t.[Код документа] = d.[Код документа]
		WHERE d.[Проведен] = 1 AND d.[Код типа операции] = 3 AND d.[Дата документа] <= @Дата
	) m
	GROUP BY m.[Код склада], m.[Код товара]
	RETURN 0
END
GO

-- Торговый агент по строковому коду; нового заводит. Возврат: код сотрудника, 0 — код не задан.
CREATE PROCEDURE [dbo].[Торговый_агент]
	@Строковый_код varchar(32),
	@Фамилия varchar(32),
	@Имя varchar(32),
	@Отчество varchar(32)
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @Код int
	IF ISNULL(@Строковый_код, '') = '' RETURN 0
	SELECT @Код = [Код сотрудника] FROM [Сотрудники] WHERE [Строковый код] = @Строковый_код
	IF @Код IS NULL
	BEGIN
		INSERT INTO [Сотрудники] ([Строковый код], [Фамилия], [Имя], [Отчество])
		VALUES (@Строковый_код, ISNULL(@Фамилия, ''), ISNULL(@Имя, ''), ISNULL(@Отчество, ''))
		SET @Код = SCOPE_IDENTITY()
	END
	RETURN @Код
END
GO

-- Долги покупателей на @Дата в таблицу #Долги вызывающего: проведённые расходы, по которым сумма
-- строк больше оплат по документу (платежи по @Дата); плательщик — плательщик торговой точки или она сама.
CREATE PROCEDURE [dbo].[Долги_на_дату]
	@Дата datetime
AS
BEGIN
	SET NOCOUNT ON
	INSERT INTO #Долги ([Код документа], [GUID], [Номер документа], [Дата документа], [Код фирмы], [Код партнера], [Код плательщика], [Код валюты], [Сумма], [Долг])
	SELECT x.[Код документа], x.[GUID], x.[Номер документа], x.[Дата документа], x.[Код фирмы], x.[Код партнера], x.[Код плательщика], x.[Код валюты],
		x.[Сумма], x.[Сумма] - x.[Оплачено]
	FROM (
		SELECT d.[Код документа] AS [Код документа], d.[GUID] AS [GUID], d.[Номер документа] AS [Номер документа], d.[Дата документа] AS [Дата документа],
			d.[Код фирмы] AS [Код фирмы], d.[Код партнера] AS [Код партнера], ISNULL(p.[Код плательщика], d.[Код партнера]) AS [Код плательщика],
			d.[Код валюты] AS [Код валюты],
			CAST(ISNULL((SELECT SUM(t.[Количество] * t.[Цена шт]) FROM [Товарооборот] t WHERE t.[Код документа] = d.[Код документа]), 0) AS decimal(19,2)) AS [Сумма],
			CAST(ISNULL((SELECT SUM(o.[Сумма]) FROM [Платежи] o WHERE o.[Код документа] = d.[Код документа] AND o.[Дата платежа] <= @Дата), 0) AS decimal(19,2)) AS [Оплачено]
		FROM [Документы] d LEFT JOIN [Партнеры] p ON p.[Код партнера] = d.[Код партнера]
		WHERE d.[Код типа операции] = 2 AND d.[Проведен] = 1 AND d.[Дата документа] <= @Дата
	) x
	WHERE x.[Сумма] > x.[Оплачено]
	RETURN 0
END
GO
