-- Замена MS SQL Server (stubs/SqlServer): договор с LordaDor и процедуры обмена (016 NorsaLio), которые
-- считают выгрузки из торговых данных (Documents.sql) и записывают заказы, полученные от ЕЭДЦ.
-- Имена колонок результата — теги XML-файлов обмена; колонка id — код строки для вложенных таблиц.
-- Код фильтра: фильтры форм в затравке не заведены, выгружается вся база.

-- Договор фирмы с LordaDor: код, под которым контрагент знает нашу фирму
CREATE TABLE [dbo].[Договоры] (
	[Код договора] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Номер договора] nvarchar(50) NOT NULL DEFAULT (''),
	[Код фирмы] int NOT NULL,
	[Код партнера] int NULL,
	[Партнерский код нашей фирмы] nvarchar(50) NOT NULL DEFAULT ('')
)
GO

CREATE PROCEDURE [dbo].[RS_Elnovik_Реквизиты_из_договора]
	@Код_договора int,
	@Сообщение varchar(300) = NULL OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	SET @Сообщение = ''
	IF NOT EXISTS (SELECT * FROM [Договоры] WHERE [Код договора] = @Код_договора)
	BEGIN
		SET @Сообщение = 'Нет договора с кодом ' + CAST(@Код_договора AS varchar(10))
		RETURN -1
	END
	SELECT d.[Партнерский код нашей фирмы] AS [Партнерский код нашей фирмы], f.[ИНН фирмы] AS [ИНН фирмы]
	FROM [Договоры] d JOIN [Фирмы] f ON f.[Код фирмы] = d.[Код фирмы]
	WHERE d.[Код договора] = @Код_договора
	RETURN 0
END
GO

-- Отгрузки для выгрузки: проведённые расходы за @Период_дней дней по сегодня; их коды кладутся
-- в глобальную временную таблицу сеанса, имя которой возвращается в @ТаблицаДокументы.
CREATE PROCEDURE [dbo].[ELNOVIK_Документы_Для_Выгрузки]
	@spid int,
	@Код_фильтра int,
	@Период_дней int,
	@ТаблицаДокументы varchar(50) OUTPUT,
	@Сообщение varchar(300) = NULL OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @sql nvarchar(max), @от datetime
	SET @Сообщение = ''
	EXEC [Глобальная_временная_таблица] @spid, @ТаблицаДокументы OUTPUT
	SET @от = DATEADD(day, -@Период_дней, GETDATE())
	SET @sql = N'SELECT [Код документа] INTO ' + @ТаблицаДокументы + N' FROM [Документы] WHERE [Проведен] = 1 AND [Код типа операции] = 2 AND [Дата документа] >= @от'
	EXEC sp_executesql @sql, N'@от datetime', @от
	RETURN 0
END
GO

-- Справочник (@Справочник — имя из ExportTableType 016); цены — по коду прайса-предка
CREATE PROCEDURE [dbo].[RS_Elnovik_Выгрузка_Справочника]
	@Справочник varchar(50),
	@Код_фильтра int = 0,
	@Таблица_документы varchar(50) = '',
	@Код_договора int = 0,
	@Код_предка int = 0,
	@Сообщение varchar(300) = NULL OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	SET @Сообщение = ''
	IF @Справочник = 'Плательщики'
		SELECT [Код партнера] AS JurPersonCode, [Наименование партнера] AS JurPersonName, [ИНН] AS JurPersonINN, [Адрес] AS JurPersonAddress
		FROM [Партнеры] WHERE [Код плательщика] IS NULL ORDER BY [Код партнера]
	ELSE IF @Справочник = 'ТорговыеТочки'
		SELECT [Код партнера] AS SalesPointCode, [Наименование партнера] AS SalesPointName, [Адрес] AS SalesPointAddress,
			ISNULL([Код плательщика], [Код партнера]) AS JurPersonCode
		FROM [Партнеры] ORDER BY [Код партнера]
	ELSE IF @Справочник = 'Склады'
		SELECT [Код склада] AS StockCode, [Наименование склада] AS StockName FROM [Склады] ORDER BY [Код склада]
	ELSE IF @Справочник = 'Прайсы'
		SELECT [Код прайса] AS id, [Код прайса] AS PriceListCode, [Наименование прайса] AS PriceListName FROM [Прайсы] ORDER BY [Код прайса]
	ELSE IF @Справочник = 'Цены'
		SELECT g.[Артикул] AS Article, g.[Наименование товара] AS ArticleName, c.[Цена] AS Price
		FROM [Цены] c JOIN [Товары] g ON g.[Код товара] = c.[Код товара]
		WHERE c.[Код прайса] = @Код_предка ORDER BY g.[Артикул]
	ELSE
	BEGIN
		SET @Сообщение = 'Неизвестный справочник ' + @Справочник
		RETURN -1
	END
	RETURN 0
END
GO

-- Документы вида @Тип_операции (Отгрузка — расход) из таблицы, подготовленной ELNOVIK_Документы_Для_Выгрузки
CREATE PROCEDURE [dbo].[RS_ELNOVIK_Выгрузка_Документов]
	@Тип_операции varchar(50),
	@Таблица_документы varchar(50),
	@Сообщение varchar(300) = NULL OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @sql nvarchar(max)
	SET @Сообщение = ''
	IF @Тип_операции <> 'Отгрузка'
	BEGIN
		SET @Сообщение = 'Неизвестный тип операции ' + @Тип_операции
		RETURN -1
	END
	SET @sql = N'SELECT d.[Код документа] AS id, d.[Номер документа] AS ShippingNumber, d.[Дата документа] AS ShippingDate,
			d.[Код партнера] AS SalesPointCode, ISNULL(p.[Код плательщика], d.[Код партнера]) AS JurPersonCode, d.[Код склада] AS StockCode,
			CAST(ISNULL((SELECT SUM(t.[Количество] * t.[Цена шт]) FROM [Товарооборот] t WHERE t.[Код документа] = d.[Код документа]), 0) AS decimal(19,2)) AS ShippingSum
		FROM [Документы] d JOIN ' + @Таблица_документы + N' x ON x.[Код документа] = d.[Код документа]
			LEFT JOIN [Партнеры] p ON p.[Код партнера] = d.[Код партнера]
		WHERE d.[Код типа операции] = 2
		ORDER BY d.[Дата документа], d.[Код документа]'
	EXEC sp_executesql @sql
	RETURN 0
END
GO

CREATE PROCEDURE [dbo].[RS_ELNOVIK_Выгрузка_Товарооборота]
	@Код_документа int,
	@Код_фильтра int = 0,
	@Код_договора int = 0,
	@Тип_операции varchar(50) = '',
	@Сообщение varchar(300) = NULL OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	SET @Сообщение = ''
	SELECT g.[Артикул] AS Article, t.[Количество] AS Quantity, t.[Цена шт] AS Price,
		CAST(t.[Количество] * t.[Цена шт] AS decimal(19,2)) AS [Sum]
	FROM [Товарооборот] t JOIN [Товары] g ON g.[Код товара] = t.[Код товара]
	WHERE t.[Код документа] = @Код_документа
	ORDER BY t.[Код записи]
	RETURN 0
END
GO

CREATE PROCEDURE [dbo].[RS_ELNOVIK_Выгрузка_Задолженностей]
	@Код_фильтра int = 0,
	@Дата datetime,
	@Сообщение varchar(300) = NULL OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	SET @Сообщение = ''
	IF OBJECT_ID('tempdb..#Долги') IS NOT NULL DROP TABLE #Долги
	CREATE TABLE #Долги ([Код документа] int, [GUID] nvarchar(36), [Номер документа] nvarchar(50), [Дата документа] datetime, [Код фирмы] int,
		[Код партнера] int, [Код плательщика] int, [Код валюты] int, [Сумма] decimal(19,2), [Долг] decimal(19,2))
	EXEC [Долги_на_дату] @Дата
	SELECT [Код плательщика] AS JurPersonCode, [Код партнера] AS SalesPointCode, [Номер документа] AS DocNumber, [Дата документа] AS DocDate,
		[Сумма] AS DocSum, [Долг] AS DebtSum
	FROM #Долги ORDER BY [Код плательщика], [Дата документа]
	DROP TABLE #Долги
	RETURN 0
END
GO

-- Остатки по складам на @Дата: ненулевые и нулевые, если товар двигался за @Период_дней дней
CREATE PROCEDURE [dbo].[RS_Elnovik_Выгрузка_Остатков]
	@Код_фильтра int = 0,
	@Дата datetime,
	@Период_дней int = 1,
	@Код_договора int = 0,
	@Сообщение varchar(300) = NULL OUTPUT,
	@INN varchar(12) = ''
AS
BEGIN
	SET NOCOUNT ON
	SET @Сообщение = ''
	IF OBJECT_ID('tempdb..#Остатки') IS NOT NULL DROP TABLE #Остатки
	CREATE TABLE #Остатки ([Код склада] int, [Код товара] int, [Количество] decimal(18,6), [Последнее движение] datetime)
	EXEC [Остатки_на_дату] @Дата
	SELECT @INN AS InnDistr, o.[Код склада] AS StockCode, g.[Артикул] AS Article, o.[Количество] AS Quantity
	FROM #Остатки o JOIN [Товары] g ON g.[Код товара] = o.[Код товара]
	WHERE o.[Количество] <> 0 OR o.[Последнее движение] >= DATEADD(day, -@Период_дней, @Дата)
	ORDER BY o.[Код склада], g.[Артикул]
	DROP TABLE #Остатки
	RETURN 0
END
GO

-- Оплаты покупателей за @Период_дней дней по @Дата
CREATE PROCEDURE [dbo].[RS_ELNOVIK_Выгрузка_Платежей]
	@Код_фильтра int = 0,
	@Дата datetime,
	@Период_дней int = 30,
	@Сообщение varchar(300) = NULL OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	SET @Сообщение = ''
	SELECT o.[Код партнера] AS JurPersonCode, o.[Номер платежа] AS PayNumber, o.[Дата платежа] AS PayDate, o.[Сумма] AS PaySum,
		d.[Номер документа] AS DocNumber
	FROM [Платежи] o LEFT JOIN [Документы] d ON d.[Код документа] = o.[Код документа]
	WHERE o.[Дата платежа] >= DATEADD(day, -@Период_дней, @Дата) AND o.[Дата платежа] <= @Дата
	ORDER BY o.[Дата платежа], o.[Код платежа]
	RETURN 0
END
GO

-- Загрузка заказа ЕЭДЦ: расход фирмы договора со склада с меньшим кодом, в статусе «Новый», не проведён;
-- строки — из таблицы @ТаблицаТоварооборот ([Артикул], [Цена шт], [Количество], [Код прайса]), созданной
-- вызывающим. Заказ, загруженный раньше, не дублируется. Возврат: код документа; -1 — ошибка записи,
-- -3 — заказ неверен (текст в @Сообщение).
CREATE PROCEDURE [dbo].[Elnovik_Импорт_документа]
	@spid int,
	@Код_импортного_документа varchar(32),
	@Сообщение varchar(300) OUTPUT,
	@Номер_документа varchar(50),
	@Дата datetime,
	@Код_партнера int,
	@Примечание_к_документу varchar(512),
	@Дата_доставки datetime,
	@ТаблицаТоварооборот varchar(300),
	@Фамилия_торгового_агента varchar(32),
	@Имя_торгового_агента varchar(32),
	@Отчество_торгового_агента varchar(32),
	@Код_договора_ELNOVIK int
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @Код_документа int, @Код_фирмы int, @Код_склада int, @Код_агента int, @sql nvarchar(max)
	SET @Сообщение = ''
	SELECT @Код_документа = MIN([Код документа]) FROM [Документы] WHERE [Код импортного документа] = @Код_импортного_документа
	IF @Код_документа IS NOT NULL RETURN @Код_документа
	SELECT @Код_фирмы = [Код фирмы] FROM [Договоры] WHERE [Код договора] = @Код_договора_ELNOVIK
	SELECT @Код_склада = MIN([Код склада]) FROM [Склады]
	IF @Код_фирмы IS NULL
		SET @Сообщение = 'Нет договора с кодом ' + CAST(@Код_договора_ELNOVIK AS varchar(10))
	ELSE IF NOT EXISTS (SELECT * FROM [Партнеры] WHERE [Код партнера] = @Код_партнера)
		SET @Сообщение = 'Нет торговой точки с кодом ' + CAST(@Код_партнера AS varchar(10))
	IF @Сообщение <> '' RETURN -3
	IF OBJECT_ID('tempdb..#Строки') IS NOT NULL DROP TABLE #Строки
	CREATE TABLE #Строки ([Артикул] varchar(32), [Цена шт] decimal(19,9), [Количество] int, [Код прайса] int)
	SET @sql = N'INSERT INTO #Строки SELECT [Артикул], [Цена шт], [Количество], [Код прайса] FROM ' + @ТаблицаТоварооборот
	EXEC (@sql)
	IF NOT EXISTS (SELECT * FROM #Строки)
		SET @Сообщение = 'В заказе нет товаров'
	ELSE IF EXISTS (SELECT * FROM #Строки x WHERE NOT EXISTS (SELECT * FROM [Товары] g WHERE g.[Артикул] = x.[Артикул]))
		SELECT @Сообщение = 'Неизвестный артикул ' + MIN(x.[Артикул]) FROM #Строки x
		WHERE NOT EXISTS (SELECT * FROM [Товары] g WHERE g.[Артикул] = x.[Артикул])
	IF @Сообщение <> ''
	BEGIN
		DROP TABLE #Строки
		RETURN -3
	END
	SELECT @Код_агента = MIN([Код сотрудника]) FROM [Сотрудники]
	WHERE [Фамилия] = ISNULL(@Фамилия_торгового_агента, '') AND [Имя] = ISNULL(@Имя_торгового_агента, '') AND [Отчество] = ISNULL(@Отчество_торгового_агента, '')
	BEGIN TRY
		BEGIN TRANSACTION
		INSERT INTO [Документы] ([GUID], [Код типа операции], [Номер документа], [Дата документа], [Код фирмы], [Код партнера],
			[Код склада], [НДС включен], [Проведен], [Код статуса], [Примечание к документу], [Дата доставки], [Код торгового агента],
			[Код импортного документа], [Дата создания])
		SELECT NEWID(), 2, @Номер_документа, @Дата, @Код_фирмы, @Код_партнера, @Код_склада, 1, 0,
			(SELECT MIN([Код статуса]) FROM [Статусы документов] WHERE [Код типа операции] = 2 AND [Наименование] = N'Новый'),
			@Примечание_к_документу, @Дата_доставки, @Код_агента, @Код_импортного_документа, GETDATE()
		SET @Код_документа = SCOPE_IDENTITY()
		INSERT INTO [Товарооборот] ([Код документа], [Код товара], [Количество], [Цена шт], [Код прайса], [Ставка НДС])
		SELECT @Код_документа, g.[Код товара], x.[Количество], x.[Цена шт], x.[Код прайса], g.[Ставка НДС]
		FROM #Строки x JOIN [Товары] g ON g.[Артикул] = x.[Артикул]
		COMMIT TRANSACTION
	END TRY
	BEGIN CATCH
		IF @@TRANCOUNT > 0 ROLLBACK TRANSACTION
		SET @Сообщение = ERROR_MESSAGE()
		SET @Код_документа = -1
	END CATCH
	DROP TABLE #Строки
	RETURN @Код_документа
END
GO
