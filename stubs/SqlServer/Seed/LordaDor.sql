-- Замена MS SQL Server (stubs/SqlServer): процедуры обмена с LordaDor (016 NorsaLio), которые считают выгрузки
-- из торговых данных (Documents.sql, Trade.sql) и записывают заказы, полученные от ЕЭДЦ. Договор обмена — договор
-- нашей фирмы с LordaDor ([Договора], [Партнерский код нашей фирмы]).
-- Имена колонок результата — теги XML-файлов обмена; колонка id — код строки для вложенных таблиц.
-- Код фильтра: фильтры форм в затравке не заведены, выгружается вся база.

CREATE PROCEDURE [dbo].[RS_Elnovik_Реквизиты_из_договора]
	@Код_договора int,
	@Сообщение varchar(300) = NULL OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	SET @Сообщение = ''
	IF NOT EXISTS (SELECT * FROM [Договора] WHERE [Код договора] = @Код_договора)
	BEGIN
		SET @Сообщение = 'Нет договора с кодом ' + CAST(@Код_договора AS varchar(10))
		RETURN -1
	END
	SELECT d.[Партнерский код нашей фирмы] AS [Партнерский код нашей фирмы], f.[ИНН фирмы] AS [ИНН фирмы]
	FROM [Договора] d JOIN [Фирмы] f ON f.[Код фирмы] = d.[Код фирмы]
	WHERE d.[Код договора] = @Код_договора
	RETURN 0
END
GO

-- Отгрузки для выгрузки: проведённые расходы за @Период_дней дней по сегодня
CREATE PROCEDURE [dbo].[ELNOVIK_Документы_Для_Выгрузки]
	@spid int,
	@Код_фильтра int,
	@Период_дней int,
	@ТаблицаДокументы varchar(50) OUTPUT,
	@Сообщение varchar(300) = NULL OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @от datetime, @до datetime
	SET @Сообщение = ''
	SET @до = GETDATE()
	SET @от = DATEADD(day, -@Период_дней, @до)
	EXEC [Документы_для_выгрузки] @spid, @ТаблицаДокументы OUTPUT, @от, @до, 2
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
	SET @sql = N'SELECT d.[Код документа] AS id, d.[Номер документа] AS ShippingNumber, d.[Дата] AS ShippingDate, d.[Код партнера] AS SalesPointCode,
			ISNULL(p.[Код плательщика], d.[Код партнера]) AS JurPersonCode, d.[Код склада] AS StockCode, d.[Сумма] AS ShippingSum
		FROM ' + @Таблица_документы + N' x JOIN [Документы] d ON d.[Код документа] = x.[Код документа] LEFT JOIN [Партнеры] p ON p.[Код партнера] = d.[Код партнера]
		ORDER BY d.[Дата], d.[Код документа]'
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
	SELECT g.[Артикул] AS Article, t.[Количество] AS Quantity, t.[Цена] AS Price,
		CAST(t.[Количество] * t.[Цена] AS decimal(19,2)) AS [Sum]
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
	CREATE TABLE #Долги ([Код документа] int, [Код плательщика] int, [Долг] decimal(19,2))
	EXEC [Долги_на_дату] @Дата
	SELECT x.[Код плательщика] AS JurPersonCode, d.[Код партнера] AS SalesPointCode, d.[Номер документа] AS DocNumber, d.[Дата] AS DocDate,
		d.[Сумма] AS DocSum, x.[Долг] AS DebtSum
	FROM #Долги x JOIN [Документы] d ON d.[Код документа] = x.[Код документа]
	ORDER BY x.[Код плательщика], d.[Дата]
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
	CREATE TABLE #Остатки ([Код склада] int, [Код товара] int, [Количество] decimal(18,6))
	EXEC [Остатки_на_дату] @Дата, @Период_дней
	SELECT @INN AS InnDistr, o.[Код склада] AS StockCode, g.[Артикул] AS Article, o.[Количество] AS Quantity
	FROM #Остатки o JOIN [Товары] g ON g.[Код товара] = o.[Код товара]
	ORDER BY o.[Код склада], g.[Артикул]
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

-- Загрузка заказа ЕЭДЦ (Заказ_покупателя): фирма — фирма договора обмена, склад — с меньшим кодом, агент — по ФИО;
-- строки — из таблицы @ТаблицаТоварооборот ([Артикул], [Цена шт], [Количество], [Код прайса]), созданной вызывающим.
-- Заказ, загруженный раньше, не дублируется. Возврат: код документа; -1 — ошибка записи, -3 — заказ неверен.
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
	SELECT @Код_документа = MIN([Код документа]) FROM [Документы] WHERE [Код импортного документа] = @Код_импортного_документа
	IF @Код_документа IS NOT NULL RETURN @Код_документа
	SELECT @Код_фирмы = [Код фирмы] FROM [Договора] WHERE [Код договора] = @Код_договора_ELNOVIK
	SELECT @Код_склада = MIN([Код склада]) FROM [Склады]
	CREATE TABLE #Строки ([Код товара] int, [Артикул] varchar(32), [Цена шт] decimal(19,9), [Количество] decimal(18,6), [Код прайса] int, [НДС] decimal(19,9))
	SET @sql = N'INSERT INTO #Строки SELECT g.[Код товара], s.[Артикул], s.[Цена шт], s.[Количество], s.[Код прайса], g.[Ставка НДС]
		FROM ' + @ТаблицаТоварооборот + N' s LEFT JOIN [Товары] g ON g.[Артикул] = s.[Артикул]'
	EXEC (@sql)
	EXEC @Код_агента = [Торговый_агент] '', @Фамилия_торгового_агента, @Имя_торгового_агента, @Отчество_торгового_агента
	EXEC @Код_документа = [Заказ_покупателя] @Код_импортного_документа, @Номер_документа, @Дата, @Код_фирмы, @Код_партнера, @Код_склада,
		@Код_агента, @Примечание_к_документу, @Дата_доставки, @Сообщение OUTPUT
	RETURN @Код_документа
END
GO
