-- Замена MS SQL Server (stubs/SqlServer): затравка базы Маркет для обмена с КПК (014): вид таблиц экспорта,
-- процедуры выгрузки, которые называют строки mb_Таблицы_экспорта, промежуточные таблицы заказов КПК
-- и процедура, создающая по ним документ Маркета.

-- [Тип таблицы]: 'Основная' и 'Остатки' — полная выгрузка, 'Остатки' — и выгрузка остатков,
-- 'Товарные группы' и 'Отчеты' — по настройкам обмена; [Общая таблица] — процедуре с кодом агента передаётся -1
ALTER TABLE [dbo].[mb_Таблицы_экспорта] ADD [Общая таблица] bit NOT NULL DEFAULT (0), [Тип таблицы] nvarchar(50) NOT NULL DEFAULT (N'Основная')
GO

-- Заказ КПК перед созданием документа (одна запись: очищается перед каждым документом)
CREATE TABLE [dbo].[mbДокументы] (
	[Код записи документа] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Номер документа] nvarchar(50) NULL,
	[Дата] datetime NULL,
	[Примечание к заказу] nvarchar(255) NULL,
	[Код договора] int NOT NULL DEFAULT (0),
	[Код документа] int NOT NULL DEFAULT (0),
	[Код типа операции] int NOT NULL DEFAULT (2),
	[Сумма оплаты] decimal(18,2) NOT NULL DEFAULT (0),
	[Код расходного документа] int NOT NULL DEFAULT (0),
	[GUID] nvarchar(36) NULL
)
GO

CREATE TABLE [dbo].[mbТоварооборот] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код записи документа] int NOT NULL,
	[Код товара] int NOT NULL,
	[Код партии товара] int NOT NULL DEFAULT (0),
	[Количество] decimal(18,3) NOT NULL DEFAULT (0),
	[Цена шт] decimal(18,2) NOT NULL DEFAULT (0),
	[Фейсы] decimal(18,3) NOT NULL DEFAULT (0)
)
GO

-- Выгрузка на КПК: товары (общая для всех агентов)
CREATE PROCEDURE [dbo].[mb_Экспорт_товаров]
AS
BEGIN
	SET NOCOUNT ON
	SELECT [Код товара], [Наименование товара], [Код группы], [Цена]
	FROM [Товары] (NOLOCK)
	ORDER BY [Код товара]
END
GO

-- Выгрузка на КПК: остатки товаров
CREATE PROCEDURE [dbo].[mb_Экспорт_остатков]
AS
BEGIN
	SET NOCOUNT ON
	SELECT [Код товара], [Остаток]
	FROM [Товары] (NOLOCK)
	ORDER BY [Код товара]
END
GO

-- Выгрузка на КПК: товарные группы
CREATE PROCEDURE [dbo].[mb_Экспорт_товарных_групп]
AS
BEGIN
	SET NOCOUNT ON
	SELECT [Код группы], [Наименование группы], [Код родителя]
	FROM [Товарные группы] (NOLOCK)
	ORDER BY [Код группы]
END
GO

-- Выгрузка на КПК: партнёры по открытым договорам агента (-1 — всех агентов)
CREATE PROCEDURE [dbo].[mb_Экспорт_партнеров]
	@Kod_agenta int
AS
BEGIN
	SET NOCOUNT ON
	SELECT Д.[Код договора], П.[Код партнера], П.[Наименование партнера], П.[Адрес]
	FROM [Договора] Д (NOLOCK)
	INNER JOIN [Партнеры] П (NOLOCK) ON П.[Код партнера] = Д.[Код партнера]
	WHERE (@Kod_agenta = -1 OR Д.[Торговый агент в договоре] = @Kod_agenta) AND Д.[Договор закрыт] = 0
	ORDER BY Д.[Код договора]
END
GO

-- Отчёт на КПК: расходные документы по договорам агента за период (даты — гггг.мм.дд или ггггммдд)
CREATE PROCEDURE [dbo].[mb_Экспорт_продаж_агента]
	@Kod_agenta int,
	@nach_data varchar(10),
	@kon_data varchar(10)
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @Начало datetime, @Конец datetime
	SET @Начало = CONVERT(datetime, REPLACE(@nach_data, '.', ''), 112)
	SET @Конец = DATEADD(day, 1, CONVERT(datetime, REPLACE(@kon_data, '.', ''), 112))
	SELECT Док.[Код документа], Док.[Номер документа], Док.[Дата], Д.[Код партнера], Док.[Сумма]
	FROM [Документы] Док (NOLOCK)
	INNER JOIN [Договора] Д (NOLOCK) ON Д.[Код договора] = Док.[Код договора]
	WHERE Д.[Торговый агент в договоре] = @Kod_agenta AND Док.[Удален] = 0
		AND Док.[Дата] >= @Начало AND Док.[Дата] < @Конец
	ORDER BY Док.[Код документа]
END
GO

-- Документ Маркета по заказу КПК из mbДокументы/mbТоварооборот; возвращает код документа,
-- при ошибке -1 и @Сообщение
CREATE PROCEDURE [dbo].[mb_Создание_документов_КПК]
	@Код_записи_документа int,
	@Сообщение varchar(300) = '' OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @Код_договора int, @Код_партнера int, @GUID nvarchar(36), @Код_документа int
	SELECT @Код_договора = [Код договора], @GUID = [GUID]
	FROM [mbДокументы] WHERE [Код записи документа] = @Код_записи_документа
	IF @Код_договора IS NULL
	BEGIN
		SET @Сообщение = 'Заказ КПК ' + CAST(@Код_записи_документа AS varchar(20)) + ' не найден'
		RETURN -1
	END
	SELECT @Код_партнера = [Код партнера] FROM [Договора]
	WHERE [Код договора] = @Код_договора AND [Договор закрыт] = 0
	IF @Код_партнера IS NULL
	BEGIN
		SET @Сообщение = 'Договор ' + CAST(@Код_договора AS varchar(20)) + ' не найден или закрыт'
		RETURN -1
	END
	IF ISNULL(@GUID, '') <> '' AND EXISTS (SELECT * FROM [Документы] WHERE [GUID] = @GUID)
	BEGIN
		SET @Сообщение = 'Документ ' + @GUID + ' уже создан'
		RETURN -1
	END
	IF NOT EXISTS (SELECT * FROM [mbТоварооборот] WHERE [Код записи документа] = @Код_записи_документа)
	BEGIN
		SET @Сообщение = 'В заказе нет товаров'
		RETURN -1
	END
	BEGIN TRANSACTION
	INSERT INTO [Документы] ([Номер документа], [Дата], [Код типа операции], [Код договора], [Код партнера], [Сумма], [Примечание к документу], [GUID])
	SELECT [Номер документа], ISNULL([Дата], GETDATE()), [Код типа операции], [Код договора], @Код_партнера,
		(SELECT SUM([Количество] * [Цена шт]) FROM [mbТоварооборот] WHERE [Код записи документа] = @Код_записи_документа),
		[Примечание к заказу], [GUID]
	FROM [mbДокументы] WHERE [Код записи документа] = @Код_записи_документа
	SET @Код_документа = SCOPE_IDENTITY()
	INSERT INTO [Товарооборот] ([Код документа], [Код товара], [Код партии товара], [Количество], [Цена])
	SELECT @Код_документа, [Код товара], [Код партии товара], [Количество], [Цена шт]
	FROM [mbТоварооборот] WHERE [Код записи документа] = @Код_записи_документа
	COMMIT TRANSACTION
	SET @Сообщение = ''
	RETURN @Код_документа
END
GO
