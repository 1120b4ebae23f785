-- Замена MS SQL Server (stubs/SqlServer): процедуры обмена с ST-Chicago (003 ChicagoExchangeUtils), которые
-- считают выгрузки из торговых данных (Documents.sql, Trade.sql) и записывают загруженные заказы.
-- Имена колонок результата — теги XML-файлов обмена; колонка id — код строки для вложенных таблиц.
-- Код фильтра: фильтры форм в затравке не заведены, выгружается вся база.

-- Документы для выгрузки: проведённые приходы, расходы, перемещения и возвраты за @Период_дней дней до @Дата
CREATE PROCEDURE [dbo].[Chicago_Документы_Для_Выгрузки]
	@spid int,
	@Код_фильтра int,
	@Дата datetime,
	@Период_дней int,
	@ТаблицаДокументы varchar(50) OUTPUT,
	@Сообщение varchar(300) = NULL OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @от datetime
	SET @Сообщение = ''
	SET @от = DATEADD(day, -@Период_дней, @Дата)
	EXEC [Документы_для_выгрузки] @spid, @ТаблицаДокументы OUTPUT, @от, @Дата
	RETURN 0
END
GO

-- Справочник по тегу (@Справочник); вложенные (routebuypoints, prices) — по коду строки-предка
CREATE PROCEDURE [dbo].[RS_Chicago_Выгрузка_Справочника]
	@Справочник varchar(50),
	@Код_фильтра int = 0,
	@Таблица_документы varchar(50) = '',
	@Код_предка bigint = NULL,
	@Сообщение varchar(300) = NULL OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	SET @Сообщение = ''
	IF @Справочник = 'firms'
		SELECT [Код фирмы] AS code, [Наименование фирмы] AS name FROM [Фирмы] ORDER BY [Код фирмы]
	ELSE IF @Справочник = 'ownjuridicalpersons'
		SELECT [Код фирмы] AS code, [Код фирмы] AS firmcode, [Наименование фирмы] AS name, [ИНН фирмы] AS INN, [Адрес] AS address FROM [Фирмы] ORDER BY [Код фирмы]
	ELSE IF @Справочник = 'buyers'
		SELECT [Код партнера] AS code, [Наименование партнера] AS name, [ИНН] AS INN FROM [Партнеры]
		WHERE [Код плательщика] IS NULL ORDER BY [Код партнера]
	ELSE IF @Справочник = 'counteragents'
		SELECT [Код партнера] AS code, [Наименование партнера] AS name, [ИНН] AS INN, [Адрес] AS address FROM [Партнеры]
		WHERE [Код плательщика] IS NULL ORDER BY [Код партнера]
	ELSE IF @Справочник = 'buypoints'
		SELECT [Код партнера] AS code, [Наименование партнера] AS name, [Адрес] AS address,
			ISNULL([Код плательщика], [Код партнера]) AS buyercode,
			'<counteragent><code>' + CAST(ISNULL([Код плательщика], [Код партнера]) AS varchar(10)) + '</code></counteragent>' AS counteragents
		FROM [Партнеры] ORDER BY [Код партнера]
	ELSE IF @Справочник = 'units'
		SELECT [Код единицы] AS code, [Наименование единицы] AS name FROM [Единицы измерения] ORDER BY [Код единицы]
	ELSE IF @Справочник = 'currencies'
		SELECT [Код валюты] AS code, [Наименование валюты] AS name, [Код ISO] AS ISO FROM [Валюты] ORDER BY [Код валюты]
	ELSE IF @Справочник = 'VATRates'
		SELECT DISTINCT CAST([Ставка НДС] AS int) AS code, [Ставка НДС] AS rate FROM [Товары] ORDER BY 1
	ELSE IF @Справочник = 'pricetypes'
		SELECT [Код прайса] AS code, [Наименование прайса] AS name, [Код валюты] AS currencycode FROM [Прайсы] ORDER BY [Код прайса]
	ELSE IF @Справочник = 'stores'
		SELECT [Код склада] AS code, [Наименование склада] AS name FROM [Склады] ORDER BY [Код склада]
	ELSE IF @Справочник = 'employees'
		SELECT [Строковый код] AS code, [ФИО агента] AS name FROM [Торговые агенты]
		WHERE [Строковый код] <> '' ORDER BY [Код торгового агента]
	ELSE IF @Справочник = 'SKUgroups'
		SELECT [Код группы] AS code, [Наименование группы] AS name, [Код родителя] AS parentcode FROM [Товарные группы] ORDER BY [Код группы]
	ELSE IF @Справочник = 'routes'
		SELECT m.[Код маршрута] AS id, m.[Код маршрута] AS code, m.[Наименование маршрута] AS name, a.[Строковый код] AS employeecode
		FROM [Маршруты] m LEFT JOIN [Торговые агенты] a ON a.[Код торгового агента] = m.[Код торгового агента] ORDER BY m.[Код маршрута]
	ELSE IF @Справочник = 'routebuypoints'
		SELECT [Код партнера] AS buypointcode FROM [Точки маршрутов] WHERE [Код маршрута] = @Код_предка ORDER BY [Код партнера]
	ELSE IF @Справочник = 'SKUs'
		SELECT [Код товара] AS id, [Код товара] AS code, [Наименование товара] AS name, [Артикул] AS article, [Штрихкод] AS barcode,
			[Код группы] AS groupcode, [Ставка НДС] AS VATRate,
			'<unit><code>' + CAST([Код единицы] AS varchar(10)) + '</code><ratio>1</ratio></unit>' AS units
		FROM [Товары] ORDER BY [Код товара]
	ELSE IF @Справочник = 'prices'
		SELECT [Код прайса] AS pricetypecode, [Цена] AS price FROM [Цены] WHERE [Код товара] = @Код_предка ORDER BY [Код прайса]
	ELSE
	BEGIN
		SET @Сообщение = 'Неизвестный справочник ' + @Справочник
		RETURN -1
	END
	RETURN 0
END
GO

-- Документы вида @Тип_операции из таблицы, подготовленной Chicago_Документы_Для_Выгрузки
CREATE PROCEDURE [dbo].[RS_Chicago_Выгрузка_Документов]
	@Тип_операции varchar(50),
	@Таблица_документы varchar(50)
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @sql nvarchar(max), @Код_типа int
	SET @Код_типа = CASE @Тип_операции WHEN 'skusreceipts' THEN 1 WHEN 'invoices' THEN 2 WHEN 'movements' THEN 3 WHEN 'skusreturns' THEN 4 ELSE 0 END
	SET @sql = N'SELECT d.[Код документа] AS id, d.[GUID] AS code, d.[Номер документа] AS docno, d.[Дата] AS date,
			c.[Код фирмы] AS firmcode, d.[Код партнера] AS buypointcode, ISNULL(p.[Код плательщика], d.[Код партнера]) AS buyercode,
			d.[Код склада] AS storecode, d.[Код склада получателя] AS storetocode, d.[Код валюты] AS currencycode,
			d.[НДС включен] AS includevat, d.[Примечание к документу] AS comment, d.[Сумма] AS [sum]
		FROM [Документы] d JOIN ' + @Таблица_документы + N' x ON x.[Код документа] = d.[Код документа]
			LEFT JOIN [Договора] c ON c.[Код договора] = d.[Код договора] LEFT JOIN [Партнеры] p ON p.[Код партнера] = d.[Код партнера]
		WHERE d.[Код типа операции] = @тип
		ORDER BY d.[Дата], d.[Код документа]'
	EXEC sp_executesql @sql, N'@тип int', @Код_типа
	RETURN 0
END
GO

-- Строки документа; цена строки без цены (перемещение) — из прайса обмена
CREATE PROCEDURE [dbo].[RS_Chicago_Выгрузка_Товарооборота]
	@Код_документа int,
	@Код_фильтра int = 0,
	@Код_прайса int = 0
AS
BEGIN
	SET NOCOUNT ON
	SELECT t.[Код товара] AS SKUcode, t.[Количество] AS quantity,
		CAST(CASE WHEN t.[Цена] <> 0 THEN t.[Цена] ELSE ISNULL(c.[Цена], 0) END AS decimal(19,4)) AS price,
		t.[Ставка НДС] AS VATRate, ISNULL(t.[Код прайса], @Код_прайса) AS pricetypecode
	FROM [Товарооборот] t LEFT JOIN [Цены] c ON c.[Код прайса] = @Код_прайса AND c.[Код товара] = t.[Код товара]
	WHERE t.[Код документа] = @Код_документа
	ORDER BY t.[Код записи]
	RETURN 0
END
GO

-- Долги покупателей на @Дата по расходным документам
CREATE PROCEDURE [dbo].[RS_Chicago_Выгрузка_Задолженностей]
	@Код_фильтра int = 0,
	@Дата datetime,
	@Для_печатного_отчета bit = 0
AS
BEGIN
	SET NOCOUNT ON
	CREATE TABLE #Долги ([Код документа] int, [Код плательщика] int, [Долг] decimal(19,2))
	EXEC [Долги_на_дату] @Дата
	IF @Для_печатного_отчета = 1
		SELECT pp.[Наименование партнера] AS [Плательщик], tp.[Наименование партнера] AS [Партнер], f.[Наименование фирмы] AS [Фирма],
			x.[Долг] AS [Долг], ISNULL(v.[Наименование валюты], '') AS [Валюта], d.[Номер документа] AS [Номер документа], d.[GUID] AS [GUID]
		FROM #Долги x JOIN [Документы] d ON d.[Код документа] = x.[Код документа]
			JOIN [Партнеры] pp ON pp.[Код партнера] = x.[Код плательщика]
			JOIN [Партнеры] tp ON tp.[Код партнера] = d.[Код партнера]
			JOIN [Договора] c ON c.[Код договора] = d.[Код договора] JOIN [Фирмы] f ON f.[Код фирмы] = c.[Код фирмы]
			LEFT JOIN [Валюты] v ON v.[Код валюты] = d.[Код валюты]
		ORDER BY pp.[Наименование партнера], d.[Дата]
	ELSE
		SELECT x.[Код плательщика] AS buyercode, d.[Код партнера] AS buypointcode, c.[Код фирмы] AS firmcode, d.[GUID] AS doccode,
			d.[Номер документа] AS docno, d.[Дата] AS date, x.[Долг] AS debt
		FROM #Долги x JOIN [Документы] d ON d.[Код документа] = x.[Код документа] LEFT JOIN [Договора] c ON c.[Код договора] = d.[Код договора]
		ORDER BY x.[Код плательщика], d.[Дата]
	RETURN 0
END
GO

-- Остатки по складам на @Дата: в файл — и нулевые, если товар двигался за @Период_дней дней, в печатный отчёт — ненулевые
CREATE PROCEDURE [dbo].[RS_Chicago_Выгрузка_Остатков]
	@Код_фильтра int = 0,
	@Дата datetime,
	@Период_дней int = 1,
	@Для_печатного_отчета bit = 0
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @Период int
	CREATE TABLE #Остатки ([Код склада] int, [Код товара] int, [Количество] decimal(18,6))
	IF @Для_печатного_отчета = 0 SET @Период = @Период_дней
	EXEC [Остатки_на_дату] @Дата, @Период
	IF @Для_печатного_отчета = 1
		SELECT o.[Код склада] AS [Код склада], s.[Наименование склада] AS [Наименование склада],
			g.[Наименование товара] AS [Наименование товара], o.[Количество] AS [Количество]
		FROM #Остатки o JOIN [Склады] s ON s.[Код склада] = o.[Код склада] JOIN [Товары] g ON g.[Код товара] = o.[Код товара]
		ORDER BY s.[Наименование склада], g.[Наименование товара]
	ELSE
		SELECT o.[Код склада] AS storecode, o.[Код товара] AS SKUcode, o.[Количество] AS quantity
		FROM #Остатки o
		ORDER BY o.[Код склада], o.[Код товара]
	RETURN 0
END
GO

-- Загрузка заказа покупателя (Заказ_покупателя) со строками из таблицы @ТаблицаТоварооборот, созданной вызывающим.
-- Возврат: код документа; -1 — ошибка записи, -2 — заказ уже загружен, -3 — заказ неверен.
CREATE PROCEDURE [dbo].[Chicago_Импорт_документа]
	@spid int,
	@Код_импортного_документа varchar(32),
	@Сообщение varchar(300) OUTPUT,
	@Номер_документа varchar(50),
	@Дата datetime,
	@Код_фирмы int,
	@Код_партнера int,
	@Код_склада int,
	@Строковый_Код_торгового_агента varchar(32),
	@Примечание_к_документу varchar(512),
	@Код_партнера_по_оплате int,
	@Дата_доставки datetime,
	@Код_валюты int,
	@НДС_включен bit,
	@Дата_и_время_создания datetime,
	@latitude decimal(9,6),
	@longitude decimal(9,6),
	@ТаблицаТоварооборот varchar(300),
	@Фамилия_торгового_агента varchar(32),
	@Имя_торгового_агента varchar(32),
	@Отчество_торгового_агента varchar(32)
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @Код_агента int, @rc int, @sql nvarchar(max)
	IF EXISTS (SELECT * FROM [Документы] WHERE [Код импортного документа] = @Код_импортного_документа)
	BEGIN
		SET @Сообщение = 'Заказ ' + @Код_импортного_документа + ' уже загружен'
		RETURN -2
	END
	CREATE TABLE #Строки ([Код товара] int, [Артикул] varchar(32), [Цена шт] decimal(19,9), [Количество] decimal(18,6), [Код прайса] int, [НДС] decimal(19,9))
	SET @sql = N'INSERT INTO #Строки ([Код товара], [Цена шт], [Количество], [Код прайса], [НДС]) SELECT [Код товара], [Цена шт], [Количество], [Код прайса], [НДС] FROM ' + @ТаблицаТоварооборот
	EXEC (@sql)
	EXEC @Код_агента = [Торговый_агент] @Строковый_Код_торгового_агента, @Фамилия_торгового_агента, @Имя_торгового_агента, @Отчество_торгового_агента
	EXEC @rc = [Заказ_покупателя] @Код_импортного_документа, @Номер_документа, @Дата, @Код_фирмы, @Код_партнера, @Код_склада, @Код_агента,
		@Примечание_к_документу, @Дата_доставки, @Сообщение OUTPUT, @Код_валюты, @НДС_включен, @Дата_и_время_создания, @latitude, @longitude
	RETURN @rc
END
GO
