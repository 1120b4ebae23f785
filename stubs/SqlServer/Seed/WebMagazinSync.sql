-- Замена MS SQL Server (stubs/SqlServer): затравка базы Маркет для синхронизации веб магазинов (006):
-- промежуточные таблицы заказов и партнёров веб магазина, очереди писем и файлов FTP, отметки выгрузки
-- и процедуры, которые вызывает служба (создание документов и партнёров, выгрузка таблиц по @Kod_mag).

CREATE TABLE [dbo].[wm_Документы] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код_документа] int NOT NULL,
	[Номер_документа] nvarchar(50) NULL,
	[Дата] datetime NULL,
	[Примечание_к_документу] nvarchar(255) NULL,
	[Код_договора] int NOT NULL DEFAULT (0),
	[Код_типа_операции] int NOT NULL DEFAULT (2),
	[Сумма] decimal(18,2) NOT NULL DEFAULT (0),
	[GUID] nvarchar(36) NULL,
	[Код веб магазина] int NOT NULL,
	[Код_партнера] int NOT NULL DEFAULT (0),
	[Код_физлица] int NOT NULL DEFAULT (0),
	[Код_раздела_программы] int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[wm_Товарооборот] (
	[Код_записи] int NOT NULL,
	[Код_документа] int NOT NULL,
	[Код_товара] int NOT NULL,
	[Количество] decimal(18,3) NOT NULL DEFAULT (1),
	[Код веб магазина] int NOT NULL,
	[Примечание] nvarchar(1000) NULL,
	[guid] nvarchar(36) NULL
)
GO

-- Смена статусов документов веб заказов (пишет Маркет), служба переносит их в веб магазин
CREATE TABLE [dbo].[wm_Измененные_документы] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[GUID] nvarchar(36) NOT NULL,
	[Статус] nvarchar(100) NOT NULL DEFAULT (''),
	[Код статуса] int NOT NULL,
	[Код веб магазина] int NOT NULL
)
GO

CREATE TABLE [dbo].[wm_Новый_партнер] (
	[Код нового партнера] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование_партнера] nvarchar(100) NULL,
	[Пункт_разгрузки] nvarchar(100) NULL,
	[Логин] nvarchar(70) NULL,
	[Пароль] nvarchar(70) NULL,
	[Адрес] nvarchar(150) NULL,
	[ОКПО] nvarchar(20) NULL,
	[Контактные_телефоны] nvarchar(20) NULL,
	[ИНН] nvarchar(50) NULL,
	[Доверенное_лицо] nvarchar(50) NULL,
	[Электронная_почта] nvarchar(50) NULL,
	[Город] nvarchar(40) NULL,
	[Код_партнера] int NULL
)
GO

CREATE TABLE [dbo].[wm_Новый_расчетный_счет] (
	[Код нового расчетного счета] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[РС] nvarchar(20) NULL,
	[Наименование_банка] nvarchar(100) NULL,
	[БИК] nvarchar(9) NULL,
	[КС] nvarchar(20) NULL,
	[Филиал] nvarchar(100) NULL,
	[Код нового партнера] int NOT NULL
)
GO

-- Очередь писем: строка удаляется, когда письмо отправлено
CREATE TABLE [dbo].[wm_SMTP] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код веб магазина] int NOT NULL,
	[Кому] nvarchar(255) NOT NULL,
	[Тема] nvarchar(255) NOT NULL,
	[Письмо] nvarchar(max) NOT NULL
)
GO

-- Очередь файлов FTP ('получение'): строка удаляется, когда файл скачан и записан в [Файлы]
CREATE TABLE [dbo].[wm_ФТП_обмен] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код веб магазина] int NOT NULL,
	[Тип обмена] nvarchar(20) NOT NULL,
	[Удаленное имя файла] nvarchar(255) NOT NULL,
	[Локальное имя файла] nvarchar(255) NOT NULL,
	[GUID в таблице] nvarchar(36) NOT NULL
)
GO

-- Таблицы веб магазина, которые выгружаются процедурами (параметр @Kod_mag)
CREATE TABLE [dbo].[wm_Таблицы_экспорта_Веб_магазина] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование таблицы в MySql] nvarchar(128) NOT NULL,
	[Хранимая процедура] nvarchar(128) NOT NULL
)
GO

-- Документы, выгруженные в веб магазин
CREATE TABLE [dbo].[wm_Экспорт] (
	[Код магазина] int NOT NULL,
	[Код документа] int NOT NULL
)
GO

CREATE TABLE [dbo].[wm_Партенры_для_удаления] (
	[Код партнера] int NOT NULL,
	[Код веб магазина] int NOT NULL
)
GO

-- Документ Маркета по веб заказу из wm_Документы/wm_Товарооборот (цены — из товаров);
-- возвращает код документа, -3 — заказ уже создан, иначе отрицательное число и @Сообщение
CREATE PROCEDURE [dbo].[wm_Создание_документов]
	@Код_записи_документа int,
	@Код_магазина int,
	@Сообщение varchar(300) = '' OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @Код_договора int, @Код_партнера int, @GUID nvarchar(36), @Код_документа int
	SELECT @Код_договора = [Код_договора], @Код_партнера = [Код_партнера], @GUID = [GUID]
	FROM [wm_Документы] WHERE [Код_документа] = @Код_записи_документа AND [Код веб магазина] = @Код_магазина
	IF @GUID IS NULL
	BEGIN
		SET @Сообщение = 'Заказ ' + CAST(@Код_записи_документа AS varchar(20)) + ' не найден'
		RETURN -1
	END
	IF EXISTS (SELECT * FROM [Документы] WHERE [GUID] = @GUID)
		RETURN -3
	IF @Код_договора = 0
		SELECT TOP 1 @Код_договора = [Код договора] FROM [Договора]
		WHERE [Код партнера] = @Код_партнера AND [Текущий договор] = 1 AND [Договор закрыт] = 0
		ORDER BY [Код договора]
	SET @Код_партнера = NULL
	SELECT @Код_партнера = [Код партнера] FROM [Договора] WHERE [Код договора] = @Код_договора AND [Договор закрыт] = 0
	IF @Код_партнера IS NULL
	BEGIN
		SET @Сообщение = 'Нет открытого договора ' + CAST(ISNULL(@Код_договора, 0) AS varchar(20))
		RETURN -1
	END
	IF EXISTS (SELECT * FROM [wm_Товарооборот] W WHERE W.[Код_документа] = @Код_записи_документа AND W.[Код веб магазина] = @Код_магазина
		AND NOT EXISTS (SELECT * FROM [Товары] T WHERE T.[Код товара] = W.[Код_товара]))
	BEGIN
		SET @Сообщение = 'В заказе есть неизвестный товар'
		RETURN -1
	END
	BEGIN TRANSACTION
	INSERT INTO [Документы] ([Номер документа], [Дата], [Код типа операции], [Код договора], [Код партнера], [Код физического лица], [Сумма], [Примечание к документу], [GUID])
	SELECT [Номер_документа], ISNULL([Дата], GETDATE()), [Код_типа_операции], @Код_договора, @Код_партнера, [Код_физлица],
		(SELECT SUM(W.[Количество] * T.[Цена]) FROM [wm_Товарооборот] W INNER JOIN [Товары] T ON T.[Код товара] = W.[Код_товара]
		 WHERE W.[Код_документа] = @Код_записи_документа AND W.[Код веб магазина] = @Код_магазина),
		[Примечание_к_документу], [GUID]
	FROM [wm_Документы] WHERE [Код_документа] = @Код_записи_документа AND [Код веб магазина] = @Код_магазина
	SET @Код_документа = SCOPE_IDENTITY()
	INSERT INTO [Товарооборот] ([Код документа], [Код товара], [Количество], [Цена], [Примечание])
	SELECT @Код_документа, W.[Код_товара], W.[Количество], T.[Цена], W.[Примечание]
	FROM [wm_Товарооборот] W INNER JOIN [Товары] T ON T.[Код товара] = W.[Код_товара]
	WHERE W.[Код_документа] = @Код_записи_документа AND W.[Код веб магазина] = @Код_магазина
	COMMIT TRANSACTION
	SET @Сообщение = ''
	RETURN @Код_документа
END
GO

-- Партнёр Маркета по записи wm_Новый_партнер: новый (с текущим договором и расчётным счётом) или
-- изменение реквизитов (задан Код_партнера); возвращает код партнера, -2 — логин занят, иначе -1 и @Сообщение
CREATE PROCEDURE [dbo].[wm_Создание_партнера]
	@Код_записи_партнера int,
	@Код_магазина int,
	@Сообщение varchar(300) = '' OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @Код_партнера int, @Логин nvarchar(70), @Код int
	SELECT @Код = [Код нового партнера], @Код_партнера = ISNULL([Код_партнера], 0), @Логин = [Логин]
	FROM [wm_Новый_партнер] WHERE [Код нового партнера] = @Код_записи_партнера
	IF @Код IS NULL
	BEGIN
		SET @Сообщение = 'Партнер ' + CAST(@Код_записи_партнера AS varchar(20)) + ' не найден'
		RETURN -1
	END
	IF @Код_партнера <> 0
	BEGIN
		IF NOT EXISTS (SELECT * FROM [Партнеры] WHERE [Код партнера] = @Код_партнера)
		BEGIN
			SET @Сообщение = 'Партнер с кодом ' + CAST(@Код_партнера AS varchar(20)) + ' не найден'
			RETURN -1
		END
		UPDATE [Партнеры] SET
			[Наименование партнера] = (SELECT [Наименование_партнера] FROM [wm_Новый_партнер] WHERE [Код нового партнера] = @Код),
			[Пункт разгрузки] = (SELECT [Пункт_разгрузки] FROM [wm_Новый_партнер] WHERE [Код нового партнера] = @Код),
			[Адрес] = (SELECT [Адрес] FROM [wm_Новый_партнер] WHERE [Код нового партнера] = @Код),
			[Город] = (SELECT [Город] FROM [wm_Новый_партнер] WHERE [Код нового партнера] = @Код),
			[ИНН] = (SELECT [ИНН] FROM [wm_Новый_партнер] WHERE [Код нового партнера] = @Код),
			[Контактные телефоны] = (SELECT [Контактные_телефоны] FROM [wm_Новый_партнер] WHERE [Код нового партнера] = @Код),
			[Адрес_электронной_почты_партнера] = (SELECT [Электронная_почта] FROM [wm_Новый_партнер] WHERE [Код нового партнера] = @Код)
		WHERE [Код партнера] = @Код_партнера
		SET @Сообщение = ''
		RETURN @Код_партнера
	END
	IF EXISTS (SELECT * FROM [Партнеры] WHERE [Логин] = @Логин)
	BEGIN
		SET @Сообщение = 'Логин ' + @Логин + ' уже занят'
		RETURN -2
	END
	BEGIN TRANSACTION
	INSERT INTO [Партнеры] ([Наименование партнера], [Пункт разгрузки], [Адрес], [Город], [ИНН], [ОКПО], [Контактные телефоны], [Доверенное лицо],
		[Адрес_электронной_почты_партнера], [Логин], [Пароль])
	SELECT [Наименование_партнера], [Пункт_разгрузки], [Адрес], [Город], [ИНН], [ОКПО], [Контактные_телефоны], [Доверенное_лицо],
		[Электронная_почта], [Логин], [Пароль]
	FROM [wm_Новый_партнер] WHERE [Код нового партнера] = @Код
	SET @Код_партнера = SCOPE_IDENTITY()
	INSERT INTO [Договора] ([Код партнера], [Код фирмы]) SELECT @Код_партнера, ISNULL(MIN([Код фирмы]), 0) FROM [Фирмы]
	INSERT INTO [Расчетные счета] ([Код партнера], [РС], [Наименование банка], [БИК], [КС], [Филиал])
	SELECT @Код_партнера, [РС], [Наименование_банка], [БИК], [КС], [Филиал]
	FROM [wm_Новый_расчетный_счет] WHERE [Код нового партнера] = @Код
	COMMIT TRANSACTION
	SET @Сообщение = ''
	RETURN @Код_партнера
END
GO

-- Выгрузка в веб магазин (@Kod_mag — код веб магазина): партнёры с логином
CREATE PROCEDURE [dbo].[wm_Партнеры]
	@Kod_mag int
AS
BEGIN
	SET NOCOUNT ON
	SELECT [Код партнера] AS [код_партнера], [Наименование партнера] AS [Наименование_партнера], [Адрес], [Город],
		[ИНН], [Адрес_электронной_почты_партнера] AS [Электронная_почта], [Логин] AS [логин], [Пароль], [Активный]
	FROM [Партнеры] (NOLOCK)
	WHERE [Логин] IS NOT NULL AND [Активный] = 1
	ORDER BY [Код партнера]
END
GO

-- Выгрузка: физические лица партнёров с логином
CREATE PROCEDURE [dbo].[wm_Физические_лица]
	@Kod_mag int
AS
BEGIN
	SET NOCOUNT ON
	SELECT [Код физического лица] AS [Код_физлица], [ФИО], [Адрес электронной почты] AS [Электронная_почта],
		[Код партнера] AS [код_партнера], [Логин] AS [логин], [Пароль]
	FROM [Физические_лица] (NOLOCK)
	WHERE [Логин] IS NOT NULL
	ORDER BY [Код физического лица]
END
GO

-- Выгрузка: файлы товаров (вид 1 — изображение товара), имя на FTP — GUID файла
CREATE PROCEDURE [dbo].[wm_Файлы]
	@Kod_mag int
AS
BEGIN
	SET NOCOUNT ON
	SELECT Ф.[GUID файла] AS [имя_на_фтп], Ф.[GUID в таблице] AS [guid_в_таблице], '' AS [примечание], Ф.[Код вида файла] AS [тип_файла],
		Ф.[GUID файла] AS [guid_файла], Т.[Код товара] AS [код_товара], Ф.[Название файла] AS [реальное_имя], 0 AS [размер_файла]
	FROM [Файлы] Ф (NOLOCK)
	INNER JOIN [Товары] Т (NOLOCK) ON Т.[GUID] = Ф.[GUID в таблице]
	WHERE Ф.[Код вида файла] = 1
	ORDER BY Ф.[Код файла]
END
GO

-- Выгрузка: документы партнёров с логином, ещё не выгруженные в этот магазин, и выгруженные, но удалённые
CREATE PROCEDURE [dbo].[wm_Документы_партнеров]
	@Kod_mag int
AS
BEGIN
	SET NOCOUNT ON
	SELECT Д.[Код документа] AS [Код_документа], Д.[Дата], Д.[Номер документа] AS [Номер_документа], Д.[Код типа операции] AS [Код_типа_операции],
		Д.[Код партнера] AS [Код_партнера], Д.[Код договора] AS [Код_договора], Д.[Сумма], Д.[GUID], Д.[Код формы оплаты] AS [Код_формы_оплаты],
		Д.[Удален] AS [удален]
	FROM [Документы] Д (NOLOCK)
	INNER JOIN [Партнеры] П (NOLOCK) ON П.[Код партнера] = Д.[Код партнера]
	WHERE П.[Логин] IS NOT NULL AND Д.[GUID] IS NOT NULL
		AND ((Д.[Удален] = 0 AND NOT EXISTS (SELECT * FROM [wm_Экспорт] Э WHERE Э.[Код магазина] = @Kod_mag AND Э.[Код документа] = Д.[Код документа]))
		OR (Д.[Удален] = 1 AND EXISTS (SELECT * FROM [wm_Экспорт] Э WHERE Э.[Код магазина] = @Kod_mag AND Э.[Код документа] = Д.[Код документа])))
	ORDER BY Д.[Код документа]
END
GO

-- Выгрузка: группы товаров и товары в группах (дерево товаров)
CREATE PROCEDURE [dbo].[wm_Группы_товаров]
	@Kod_mag int
AS
BEGIN
	SET NOCOUNT ON
	SELECT [Код группы] AS [Код_группы], [Наименование группы] AS [Наименование], [Код родителя] AS [Код_родителя]
	FROM [Товарные группы] (NOLOCK)
	ORDER BY [Код группы]
END
GO

CREATE PROCEDURE [dbo].[wm_Группы_товаров_ссылки]
	@Kod_mag int
AS
BEGIN
	SET NOCOUNT ON
	SELECT [Код группы] AS [Код_группы], [Код товара] AS [Код_товара]
	FROM [Товары] (NOLOCK)
	WHERE [Код группы] <> 0
	ORDER BY [Код товара]
END
GO

-- Выгрузка: проданные товары (отчёт для оплаты поставщику)
CREATE PROCEDURE [dbo].[wm_Отчет_о_проданных_товарах_для_оплаты_поставщику]
	@Kod_mag int
AS
BEGIN
	SET NOCOUNT ON
	SELECT Т.[Код товара] AS [Код_товара], CAST(SUM(О.[Количество]) AS decimal(18,3)) AS [Количество],
		CAST(SUM(О.[Количество] * О.[Цена]) AS decimal(18,2)) AS [Сумма]
	FROM [Товарооборот] О (NOLOCK)
	INNER JOIN [Документы] Д (NOLOCK) ON Д.[Код документа] = О.[Код документа]
	INNER JOIN [Товары] Т (NOLOCK) ON Т.[Код товара] = О.[Код товара]
	WHERE Д.[Удален] = 0 AND Д.[Код типа операции] = 2
	GROUP BY Т.[Код товара]
	ORDER BY Т.[Код товара]
END
GO

-- Партнёры, которых нет среди активных в веб магазине и нет среди партнёров Маркета с логином: удаляются из магазина
CREATE PROCEDURE [dbo].[wm_Список_удаленых_партнеров]
	@Kod_mag int
AS
BEGIN
	SET NOCOUNT ON
	SELECT У.[Код партнера]
	FROM [wm_Партенры_для_удаления] У
	WHERE У.[Код веб магазина] = @Kod_mag
		AND NOT EXISTS (SELECT * FROM [Партнеры] П WHERE П.[Код партнера] = У.[Код партнера] AND П.[Активный] = 1 AND П.[Логин] IS NOT NULL)
	ORDER BY У.[Код партнера]
END
GO

-- Таблицы из wm_Таблицы_экспорта_Веб_магазина: товары, договоры, фирмы
CREATE PROCEDURE [dbo].[wm_Товары]
	@Kod_mag int
AS
BEGIN
	SET NOCOUNT ON
	SELECT [Код товара] AS [Код_товара], [Наименование товара] AS [Наименование], [Цена], [Остаток], [GUID] AS [guid]
	FROM [Товары] (NOLOCK)
	ORDER BY [Код товара]
END
GO

CREATE PROCEDURE [dbo].[wm_Договора]
	@Kod_mag int
AS
BEGIN
	SET NOCOUNT ON
	SELECT Д.[Код договора] AS [Код_договора], Д.[Код фирмы] AS [Код_фирмы], Д.[Код партнера] AS [код_партнера],
		Д.[Текущий договор] AS [Текущий_договор], Д.[Договор закрыт] AS [Договор_закрыт]
	FROM [Договора] Д (NOLOCK)
	INNER JOIN [Партнеры] П (NOLOCK) ON П.[Код партнера] = Д.[Код партнера]
	WHERE П.[Логин] IS NOT NULL
	ORDER BY Д.[Код договора]
END
GO

CREATE PROCEDURE [dbo].[wm_Фирмы]
	@Kod_mag int
AS
BEGIN
	SET NOCOUNT ON
	SELECT [Код фирмы] AS [Код_фирмы], [Наименование фирмы] AS [Наименование_фирмы]
	FROM [Фирмы] (NOLOCK)
	ORDER BY [Код фирмы]
END
GO

-- Склад по умолчанию пользователя Маркета: склад заказов гостей веб магазина (форма веб магазина менеджера)
IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'Пользователи' AND COLUMN_NAME = N'Склад по умолчанию')
	ALTER TABLE [dbo].[Пользователи] ADD [Склад по умолчанию] int NULL
GO

-- Прайсы, из которых форма веб магазина выбирает гостевой прайс (@Kod_mag — код веб магазина, 0 — новый)
CREATE PROCEDURE [dbo].[wm_Прайсы]
	@Kod_mag int
AS
BEGIN
	SET NOCOUNT ON
	SELECT [Код прайса] AS [Код_прайса], [Наименование прайса] AS [Наименование_прайса]
	FROM [Прайсы] (NOLOCK)
	ORDER BY [Код прайса]
END
GO
