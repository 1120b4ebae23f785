-- Замена MS SQL Server (stubs/SqlServer): затравка базы Маркет. Сценарий выполняется в базе model
-- при первом запуске; каждая новая база (CREATE DATABASE) — копия model. Здесь таблицы и процедуры,
-- которые читают и вызывают классы настроек 017 (GaldaTix.Utils); задания других частей добавляют свои.

CREATE ROLE [Market_Client]
GO

-- Пользователи Маркета (имя — учётная запись Windows)
CREATE TABLE [dbo].[Пользователи] (
	[Код пользователя] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Имя пользователя] nvarchar(128) NOT NULL,
	[Администратор] bit NOT NULL DEFAULT (0)
)
GO

-- Настраиваемые отчёты и сохранённые фильтры отчётов
CREATE TABLE [dbo].[Настраиваемые отчеты] (
	[Код отчета] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование отчета] nvarchar(255) NOT NULL DEFAULT (''),
	[Интервал дат] nvarchar(100) NULL
)
GO

-- Рабочий фильтр сеанса (Код процесса = spid), с которым работает форма фильтра (002)
CREATE TABLE [dbo].[Фильтр] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код процесса] int NOT NULL,
	[Код аналитики] int NOT NULL,
	[Код] int NOT NULL DEFAULT (0),
	[Наименование] nvarchar(255) NOT NULL DEFAULT (''),
	[Знак] nvarchar(10) NOT NULL DEFAULT ('='),
	[Значение1] nvarchar(255) NULL,
	[Значение2] nvarchar(255) NULL,
	[Код стадии выполнения заказа] int NOT NULL DEFAULT (0),
	[Ограничения] bit NOT NULL DEFAULT (0)
)
GO

-- Сохранённые фильтры форм: списки фильтров экранов обмена (008) и формы фильтра (002)
IF OBJECT_ID(N'[dbo].[Фильтр_в_формах]') IS NULL
CREATE TABLE [dbo].[Фильтр_в_формах] (
	[Код фильтра в форме] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование формы] nvarchar(255) NOT NULL,
	[Наименование фильтра] nvarchar(255) NOT NULL
)
GO

CREATE TABLE [dbo].[Фильтры настраиваемых отчетов] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код отчета] int NOT NULL,
	[Код аналитики] int NOT NULL,
	[Код] int NOT NULL DEFAULT (0),
	[Наименование] nvarchar(255) NOT NULL DEFAULT (''),
	[Знак] nvarchar(10) NOT NULL DEFAULT ('='),
	[Значение1] nvarchar(255) NULL,
	[Значение2] nvarchar(255) NULL,
	[Код стадии выполнения заказа] int NOT NULL DEFAULT (0),
	[Ограничения] bit NOT NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[Относительные интервалы дат] (
	[Код] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование] nvarchar(100) NOT NULL
)
GO
INSERT INTO [Относительные интервалы дат] ([Наименование]) VALUES (N'Сегодня')
INSERT INTO [Относительные интервалы дат] ([Наименование]) VALUES (N'Вчера')
INSERT INTO [Относительные интервалы дат] ([Наименование]) VALUES (N'Текущая неделя')
INSERT INTO [Относительные интервалы дат] ([Наименование]) VALUES (N'Прошлая неделя')
INSERT INTO [Относительные интервалы дат] ([Наименование]) VALUES (N'Текущий месяц')
INSERT INTO [Относительные интервалы дат] ([Наименование]) VALUES (N'Прошлый месяц')
INSERT INTO [Относительные интервалы дат] ([Наименование]) VALUES (N'Текущий год')
GO

CREATE TABLE [dbo].[Статусы документов] (
	[Код статуса] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код типа операции] int NOT NULL,
	[Наименование] nvarchar(100) NOT NULL
)
GO
INSERT INTO [Статусы документов] ([Код типа операции], [Наименование]) VALUES (1, N'Новый')
INSERT INTO [Статусы документов] ([Код типа операции], [Наименование]) VALUES (1, N'Оприходован')
INSERT INTO [Статусы документов] ([Код типа операции], [Наименование]) VALUES (2, N'Новый')
INSERT INTO [Статусы документов] ([Код типа операции], [Наименование]) VALUES (2, N'В работе')
INSERT INTO [Статусы документов] ([Код типа операции], [Наименование]) VALUES (2, N'Собран')
INSERT INTO [Статусы документов] ([Код типа операции], [Наименование]) VALUES (2, N'Отгружен')
INSERT INTO [Статусы документов] ([Код типа операции], [Наименование]) VALUES (2, N'Отменен')
GO

-- Обмен с КПК (PdaExchangeInfo; 014)
CREATE TABLE [dbo].[mb_Обмен_с_КПК] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Активный] bit NOT NULL DEFAULT (0),
	[Адрес MySql основной] nvarchar(255) NOT NULL DEFAULT (''),
	[Порт MySql основной] int NOT NULL DEFAULT (3306),
	[Имя базы MySql основной] nvarchar(128) NOT NULL DEFAULT (''),
	[Имя пользователя MySql основной] nvarchar(128) NOT NULL DEFAULT (''),
	[Пароль MySql основной] nvarchar(128) NOT NULL DEFAULT (''),
	[Адрес MySql резервный] nvarchar(255) NOT NULL DEFAULT (''),
	[Порт MySql резервный] int NOT NULL DEFAULT (3306),
	[Имя базы MySql резервный] nvarchar(128) NOT NULL DEFAULT (''),
	[Имя пользователя MySql резервный] nvarchar(128) NOT NULL DEFAULT (''),
	[Пароль MySql резервный] nvarchar(128) NOT NULL DEFAULT (''),
	[Период экспорта] int NOT NULL DEFAULT (60),
	[Начало экспорта] int NOT NULL DEFAULT (0),
	[Конец экспорта] int NOT NULL DEFAULT (0),
	[Дни недели экспорта] int NOT NULL DEFAULT (127),
	[День месяца экспорта] int NOT NULL DEFAULT (0),
	[Период экспорта остатков] int NOT NULL DEFAULT (60),
	[Начало экспорта остатков] int NOT NULL DEFAULT (0),
	[Конец экспорта остатков] int NOT NULL DEFAULT (0),
	[Дни недели экспорта остатков] int NOT NULL DEFAULT (127),
	[День месяца экспорта остатков] int NOT NULL DEFAULT (0),
	[Период импорта] int NOT NULL DEFAULT (60),
	[Начало импорта] int NOT NULL DEFAULT (0),
	[Конец импорта] int NOT NULL DEFAULT (0),
	[Дни недели импорта] int NOT NULL DEFAULT (127),
	[День месяца импорта] int NOT NULL DEFAULT (0),
	[Версия расписания] int NOT NULL DEFAULT (2),
	[Код пользователя] int NOT NULL DEFAULT (0),
	[Ключ пользователя] varbinary(max) NULL,
	[Время последнего экспорта] datetime NULL,
	[Время последнего экспорта остатков] datetime NULL,
	[Время последнего импорта] datetime NULL,
	[Выгружать товарные группы] bit NOT NULL DEFAULT (0),
	[Выгружать отчёты] bit NOT NULL DEFAULT (0),
	[Глубина отчётов] int NOT NULL DEFAULT (30),
	[Глубина удаления старых документов] int NOT NULL DEFAULT (30)
)
GO

CREATE TABLE [dbo].[mb_Таблицы_экспорта] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование таблицы] nvarchar(128) NOT NULL,
	[Хранимая процедура] nvarchar(128) NOT NULL
)
GO

CREATE TABLE [dbo].[mb_Параметры_экспорта] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код таблицы] int NOT NULL,
	[Имя параметра] nvarchar(128) NOT NULL
)
GO

-- Обмен с ST-Chicago (ChicagoExchangeInfo; 011)
CREATE TABLE [dbo].[chicagoНастройки] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Активный] bit NOT NULL DEFAULT (0),
	[Путь к папке синхронизации] nvarchar(260) NOT NULL DEFAULT (''),
	[Период экспорта] int NOT NULL DEFAULT (60),
	[Начало экспорта] int NOT NULL DEFAULT (0),
	[Конец экспорта] int NOT NULL DEFAULT (0),
	[Дни недели экспорта] int NOT NULL DEFAULT (127),
	[День месяца экспорта] int NOT NULL DEFAULT (0),
	[Период экспорта остатков] int NOT NULL DEFAULT (60),
	[Начало экспорта остатков] int NOT NULL DEFAULT (0),
	[Конец экспорта остатков] int NOT NULL DEFAULT (0),
	[Дни недели экспорта остатков] int NOT NULL DEFAULT (127),
	[День месяца экспорта остатков] int NOT NULL DEFAULT (0),
	[Период импорта] int NOT NULL DEFAULT (60),
	[Начало импорта] int NOT NULL DEFAULT (0),
	[Конец импорта] int NOT NULL DEFAULT (0),
	[Дни недели импорта] int NOT NULL DEFAULT (127),
	[День месяца импорта] int NOT NULL DEFAULT (0),
	[Версия расписания] int NOT NULL DEFAULT (2),
	[Код пользователя] int NOT NULL DEFAULT (0),
	[Ключ пользователя] varbinary(max) NULL,
	[Фильтр] int NOT NULL DEFAULT (0),
	[Время последнего экспорта] datetime NULL,
	[Время последнего экспорта остатков] datetime NULL,
	[Время последнего импорта] datetime NULL,
	[Глубина удаления старых документов] int NOT NULL DEFAULT (30),
	[Глубина полного экспорта в днях] int NOT NULL DEFAULT (30),
	[Код прайса] int NOT NULL DEFAULT (0)
)
GO

-- Обмен с LordaDor (LordaDorInfo; 013)
CREATE TABLE [dbo].[vedkНастройки] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Активный] bit NOT NULL DEFAULT (0),
	[Путь к папке синхронизации] nvarchar(260) NOT NULL DEFAULT (''),
	[Период экспорта] int NOT NULL DEFAULT (60),
	[Начало экспорта] int NOT NULL DEFAULT (0),
	[Конец экспорта] int NOT NULL DEFAULT (0),
	[Дни недели экспорта] int NOT NULL DEFAULT (127),
	[День месяца экспорта] int NOT NULL DEFAULT (0),
	[Период экспорта остатков] int NOT NULL DEFAULT (60),
	[Начало экспорта остатков] int NOT NULL DEFAULT (0),
	[Конец экспорта остатков] int NOT NULL DEFAULT (0),
	[Дни недели экспорта остатков] int NOT NULL DEFAULT (127),
	[День месяца экспорта остатков] int NOT NULL DEFAULT (0),
	[Период импорта] int NOT NULL DEFAULT (60),
	[Начало импорта] int NOT NULL DEFAULT (0),
	[Конец импорта] int NOT NULL DEFAULT (0),
	[Дни недели импорта] int NOT NULL DEFAULT (127),
	[День месяца импорта] int NOT NULL DEFAULT (0),
	[Версия расписания] int NOT NULL DEFAULT (2),
	[Код пользователя] int NOT NULL DEFAULT (0),
	[Ключ пользователя] varbinary(max) NULL,
	[Фильтр] int NOT NULL DEFAULT (0),
	[Время последнего экспорта] datetime NULL,
	[Время последнего экспорта остатков] datetime NULL,
	[Время последнего импорта] datetime NULL,
	[Глубина удаления старых документов] int NOT NULL DEFAULT (30),
	[Глубина полного экспорта в днях] int NOT NULL DEFAULT (30),
	[Код договора] int NOT NULL DEFAULT (0),
	[Email адрес для отправки отчетов] nvarchar(255) NOT NULL DEFAULT (''),
	[Email адрес отправителя] nvarchar(255) NOT NULL DEFAULT (''),
	[Smtp сервер] nvarchar(255) NOT NULL DEFAULT (''),
	[Smtp порт] int NOT NULL DEFAULT (25),
	[Smtp логин] nvarchar(255) NOT NULL DEFAULT (''),
	[Smtp пароль] varbinary(max) NULL,
	[Smtp SSL Включен] bit NOT NULL DEFAULT (0),
	[Импорт логин] nvarchar(255) NOT NULL DEFAULT (''),
	[Импорт пароль] varbinary(max) NULL,
	[Адрес сервиса] nvarchar(255) NOT NULL DEFAULT (''),
	[Прокси Хост] nvarchar(255) NOT NULL DEFAULT (''),
	[Прокси Порт] int NOT NULL DEFAULT (0),
	[Прокси Логин] nvarchar(255) NOT NULL DEFAULT (''),
	[Прокси Пароль] varbinary(max) NULL
)
GO

-- Обмен с Veeroute (VeerouteExchangeInfo): те же колонки, что у LordaDor
CREATE TABLE [dbo].[VeerouteНастройки] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Активный] bit NOT NULL DEFAULT (0),
	[Путь к папке синхронизации] nvarchar(260) NOT NULL DEFAULT (''),
	[Период экспорта] int NOT NULL DEFAULT (60),
	[Начало экспорта] int NOT NULL DEFAULT (0),
	[Конец экспорта] int NOT NULL DEFAULT (0),
	[Дни недели экспорта] int NOT NULL DEFAULT (127),
	[День месяца экспорта] int NOT NULL DEFAULT (0),
	[Период экспорта остатков] int NOT NULL DEFAULT (60),
	[Начало экспорта остатков] int NOT NULL DEFAULT (0),
	[Конец экспорта остатков] int NOT NULL DEFAULT (0),
	[Дни недели экспорта остатков] int NOT NULL DEFAULT (127),
	[День месяца экспорта остатков] int NOT NULL DEFAULT (0),
	[Период импорта] int NOT NULL DEFAULT (60),
	[Начало импорта] int NOT NULL DEFAULT (0),
	[Конец импорта] int NOT NULL DEFAULT (0),
	[Дни недели импорта] int NOT NULL DEFAULT (127),
	[День месяца импорта] int NOT NULL DEFAULT (0),
	[Версия расписания] int NOT NULL DEFAULT (2),
	[Код пользователя] int NOT NULL DEFAULT (0),
	[Ключ пользователя] varbinary(max) NULL,
	[Фильтр] int NOT NULL DEFAULT (0),
	[Время последнего экспорта] datetime NULL,
	[Время последнего экспорта остатков] datetime NULL,
	[Время последнего импорта] datetime NULL,
	[Глубина удаления старых документов] int NOT NULL DEFAULT (30),
	[Глубина полного экспорта в днях] int NOT NULL DEFAULT (30),
	[Код договора] int NOT NULL DEFAULT (0),
	[Email адрес для отправки отчетов] nvarchar(255) NOT NULL DEFAULT (''),
	[Email адрес отправителя] nvarchar(255) NOT NULL DEFAULT (''),
	[Smtp сервер] nvarchar(255) NOT NULL DEFAULT (''),
	[Smtp порт] int NOT NULL DEFAULT (25),
	[Smtp логин] nvarchar(255) NOT NULL DEFAULT (''),
	[Smtp пароль] varbinary(max) NULL,
	[Smtp SSL Включен] bit NOT NULL DEFAULT (0),
	[Импорт логин] nvarchar(255) NOT NULL DEFAULT (''),
	[Импорт пароль] varbinary(max) NULL,
	[Адрес сервиса] nvarchar(255) NOT NULL DEFAULT (''),
	[Прокси Хост] nvarchar(255) NOT NULL DEFAULT (''),
	[Прокси Порт] int NOT NULL DEFAULT (0),
	[Прокси Логин] nvarchar(255) NOT NULL DEFAULT (''),
	[Прокси Пароль] varbinary(max) NULL
)
GO

-- Обмен с ЕГАИС (EgaisExchangeInfo)
CREATE TABLE [dbo].[egaisExchange] (
	[Код_записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Активный] bit NOT NULL DEFAULT (0),
	[Период_импорта] int NOT NULL DEFAULT (60),
	[Начало_импорта] int NOT NULL DEFAULT (0),
	[Конец_импорта] int NOT NULL DEFAULT (0),
	[Дни_недели_импорта] int NOT NULL DEFAULT (127),
	[День_месяца_импорта] int NOT NULL DEFAULT (0),
	[Время_последнего_импорта] datetime NULL,
	[Код_пользователя] int NOT NULL DEFAULT (0),
	[Ключ_пользователя] varbinary(max) NULL,
	[Склады] nvarchar(max) NOT NULL DEFAULT ('')
)
GO

-- Веб магазины (WebMagazin; 006)
CREATE TABLE [dbo].[Веб магазины] (
	[Код веб магазина] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование веб магазина] nvarchar(255) NOT NULL,
	[URL] nvarchar(255) NOT NULL DEFAULT (''),
	[Активный] bit NOT NULL DEFAULT (0),
	[Код пользователя] int NOT NULL DEFAULT (0),
	[Торговый агент и пользователь из договора] bit NOT NULL DEFAULT (0),
	[MySqlUrl] nvarchar(255) NOT NULL DEFAULT (''),
	[MySqlPort] int NOT NULL DEFAULT (3306),
	[MySqlDbName] nvarchar(128) NOT NULL DEFAULT (''),
	[Login] nvarchar(128) NOT NULL DEFAULT (''),
	[PW] nvarchar(128) NOT NULL DEFAULT (''),
	[Код фильтра по товару] int NOT NULL DEFAULT (0),
	[Код фильтра по партнерам] int NOT NULL DEFAULT (0),
	[Код фильтра по складам] int NOT NULL DEFAULT (0),
	[Период импорта с сервера] int NOT NULL DEFAULT (60),
	[Начало импорта] int NOT NULL DEFAULT (0),
	[Конец импорта] int NOT NULL DEFAULT (0),
	[Дни недели импорта] int NOT NULL DEFAULT (127),
	[День месяца импорта] int NOT NULL DEFAULT (0),
	[Период экспорта на сервер] int NOT NULL DEFAULT (60),
	[Начало экспорта] int NOT NULL DEFAULT (0),
	[Конец экспорта] int NOT NULL DEFAULT (0),
	[Дни недели экспорта] int NOT NULL DEFAULT (127),
	[День месяца экспорта] int NOT NULL DEFAULT (0),
	[Версия расписания] int NOT NULL DEFAULT (2),
	[Работа с торговыми агентами] bit NOT NULL DEFAULT (0),
	[FtpUrl] nvarchar(255) NOT NULL DEFAULT (''),
	[FtpLogin] nvarchar(128) NOT NULL DEFAULT (''),
	[FtpPassword] nvarchar(128) NOT NULL DEFAULT (''),
	[FtpPort] int NOT NULL DEFAULT (21),
	[FtpDirectory] nvarchar(255) NOT NULL DEFAULT (''),
	[Локальная директория обмена] nvarchar(260) NOT NULL DEFAULT (''),
	[Время последнего импорта] datetime NULL,
	[Время последнего экспорта] datetime NULL,
	[Ключ пользователя] varbinary(max) NULL,
	[Принимать заказы без ограничений] bit NOT NULL DEFAULT (0),
	[Адрес сайта] nvarchar(255) NOT NULL DEFAULT (''),
	[Прайс по умолчанию] int NOT NULL DEFAULT (0),
	[Отправлять письма при изменении статуса документа] bit NOT NULL DEFAULT (0),
	[Smtp сервер] nvarchar(255) NOT NULL DEFAULT (''),
	[Smtp порт] int NOT NULL DEFAULT (25),
	[Smtp отправитель] nvarchar(255) NOT NULL DEFAULT (''),
	[Smtp пароль] varbinary(max) NULL,
	[Smtp SSL Включен] bit NOT NULL DEFAULT (0),
	[Разделение по складам] bit NOT NULL DEFAULT (0),
	[Не экспортировать состояние складов] bit NOT NULL DEFAULT (0),
	[Для дерева товаров использовать] int NOT NULL DEFAULT (0),
	[Отправлять менеджеру уведомление о регистрации нового партнера] bit NOT NULL DEFAULT (0),
	[Email менеджера для уведомления о регистрации нового партнера] nvarchar(255) NOT NULL DEFAULT (''),
	[Отправлять менеджеру уведомление о новом заказе партнера] bit NOT NULL DEFAULT (0),
	[Email менеджера для уведомления о новом заказе партнера] nvarchar(255) NOT NULL DEFAULT (''),
	[Использовать Email менеджера из договора партнера для уведомления о новом заказе партнера] bit NOT NULL DEFAULT (0),
	[Принимать заказы вместе с регистрацией партнеров] bit NOT NULL DEFAULT (0)
)
GO

-- Схемы обмена маркета (MarketExchangeSchema; 012) и их расписания
CREATE TABLE [dbo].[Схемы Обмена] (
	[Код схемы] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Активная] bit NOT NULL DEFAULT (0),
	[Наименование схемы] nvarchar(255) NOT NULL,
	[Код договора] int NOT NULL DEFAULT (0),
	[Код прайса] int NOT NULL DEFAULT (0),
	[Код пользователя] int NOT NULL DEFAULT (0),
	[Ключ пользователя] varbinary(max) NULL,
	[Путь к папке синхронизации] nvarchar(260) NOT NULL DEFAULT (''),
	[Глубина полного экспорта в днях] int NOT NULL DEFAULT (30),
	[Глубина удаления старых документов] int NOT NULL DEFAULT (30),
	[Разделитель дроби запятая] bit NOT NULL DEFAULT (0),
	[Email адрес для отправки отчетов] nvarchar(255) NOT NULL DEFAULT (''),
	[Email адрес отправителя] nvarchar(255) NOT NULL DEFAULT (''),
	[Smtp сервер] nvarchar(255) NOT NULL DEFAULT (''),
	[Smtp порт] int NOT NULL DEFAULT (25),
	[Smtp логин] nvarchar(255) NOT NULL DEFAULT (''),
	[Smtp пароль] varbinary(max) NULL,
	[Smtp SSL включен] bit NOT NULL DEFAULT (0),
	[Веб сервис логин] nvarchar(255) NOT NULL DEFAULT (''),
	[Веб сервис пароль] varbinary(max) NULL,
	[Адрес сервиса] nvarchar(255) NOT NULL DEFAULT (''),
	[Прокси Хост] nvarchar(255) NOT NULL DEFAULT (''),
	[Прокси Порт] int NOT NULL DEFAULT (0),
	[Прокси Логин] nvarchar(255) NOT NULL DEFAULT (''),
	[Прокси Пароль] varbinary(max) NULL
)
GO

CREATE TABLE [dbo].[Схемы Обмена Расписания] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код схемы обмена] int NOT NULL,
	[Код связанной схемы] int NOT NULL DEFAULT (0),
	[Схема импорта] bit NOT NULL DEFAULT (0),
	[Период] int NOT NULL DEFAULT (60),
	[Начало] int NOT NULL DEFAULT (0),
	[Конец] int NOT NULL DEFAULT (0),
	[Дни недели] int NOT NULL DEFAULT (127),
	[День месяца] int NOT NULL DEFAULT (0),
	[Время последнего обмена] datetime NULL
)
GO

CREATE TABLE [dbo].[Схемы экспорта] (
	[Код схемы экспорта] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование схемы экспорта] nvarchar(255) NOT NULL,
	[Наименование файла] nvarchar(260) NOT NULL DEFAULT (''),
	[Номер строки заголовков полей] int NOT NULL DEFAULT (1),
	[Номер строки данных] int NOT NULL DEFAULT (2),
	[Формат для переименования имени файла] nvarchar(255) NULL,
	[Группировка] nvarchar(255) NULL,
	[Код отчета] int NOT NULL DEFAULT (0),
	[Разделитель] nvarchar(10) NULL,
	[Вид схемы экспорта] nvarchar(100) NULL,
	[Кодировка] int NOT NULL DEFAULT (1251),
	[Разделитель дроби] nvarchar(1) NULL,
	[Код cтруктуры XML] int NOT NULL DEFAULT (0),
	[Действие_Тип] int NULL,
	[Действие_Код_записи] int NULL,
	[Протокол] bit NULL,
	[Формат_даты] nvarchar(50) NULL,
	[Проставить_статус] nvarchar(100) NULL,
	[Замена_вредных_символов] nvarchar(10) NULL,
	[Путь] nvarchar(260) NULL
)
GO

CREATE TABLE [dbo].[Схемы импорта] (
	[Код схемы импорта] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование схемы импорта] nvarchar(255) NOT NULL,
	[Наименование файла] nvarchar(260) NOT NULL DEFAULT (''),
	[Номер строки заголовков полей] int NOT NULL DEFAULT (1),
	[Синхронизация товара] nvarchar(100) NULL,
	[Операция] nvarchar(100) NULL,
	[Код прайса] int NOT NULL DEFAULT (0),
	[Импортировать только узнанные] bit NOT NULL DEFAULT (0),
	[Код склада] int NOT NULL DEFAULT (0),
	[Пароль] nvarchar(128) NULL,
	[Код типа] int NOT NULL DEFAULT (0),
	[Кодировка] int NOT NULL DEFAULT (1251),
	[Код_отчета] int NOT NULL DEFAULT (0),
	[Имя_API_администратора] nvarchar(128) NULL,
	[Код_группы_схем_импорта] int NOT NULL DEFAULT (0)
)
GO

-- Списки по имени (MarketDbUtils.GetRelativeDateIntervalNamesList)
CREATE PROCEDURE [dbo].[mm_SELECT]
	@Список nvarchar(255)
AS
BEGIN
	SET NOCOUNT ON
	IF @Список = N'Список относительных интервалов дат'
	BEGIN
		SELECT [Наименование] FROM [Относительные интервалы дат] ORDER BY [Код]
		RETURN 0
	END
	RAISERROR(N'Неизвестный список: %s', 16, 1, @Список)
	RETURN -1
END
GO

-- Статусы документов по типу операции (2 — расход)
CREATE PROCEDURE [dbo].[RS_Список_статусов_документа]
	@Код_типа_операции int
AS
BEGIN
	SET NOCOUNT ON
	SELECT [Наименование] AS [Статусы документа], [Код статуса]
	FROM [Статусы документов] (NOLOCK)
	WHERE [Код типа операции] = @Код_типа_операции
	ORDER BY [Код статуса]
END
GO

-- Фильтр настраиваемого отчёта: сохранённый фильтр отчёта -> рабочий фильтр сеанса
CREATE PROCEDURE [dbo].[Настраиваемый_отчет_восстановление_фильтра]
	@spid int,
	@Код_отчета int,
	@Сообщение nvarchar(300) = NULL OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	IF NOT EXISTS (SELECT * FROM [Настраиваемые отчеты] WHERE [Код отчета] = @Код_отчета)
	BEGIN
		SET @Сообщение = N'Настраиваемый отчет с кодом ' + CAST(@Код_отчета AS nvarchar(20)) + N' не найден'
		RETURN -1
	END
	DELETE FROM [Фильтр] WHERE [Код процесса] = @spid
	INSERT INTO [Фильтр] ([Код процесса], [Код аналитики], [Код], [Наименование], [Знак], [Значение1], [Значение2], [Код стадии выполнения заказа], [Ограничения])
	SELECT @spid, [Код аналитики], [Код], [Наименование], [Знак], [Значение1], [Значение2], [Код стадии выполнения заказа], [Ограничения]
	FROM [Фильтры настраиваемых отчетов] WHERE [Код отчета] = @Код_отчета
	RETURN 0
END
GO

-- Фильтр настраиваемого отчёта: рабочий фильтр сеанса -> сохранённый фильтр отчёта;
-- @Только_аналитика — код аналитики, если сохраняется только она ('' — весь фильтр)
CREATE PROCEDURE [dbo].[Настраиваемый_отчет_запись_фильтра]
	@spid int,
	@Код_отчета int,
	@Только_аналитика nvarchar(20) = N'',
	@Сообщение nvarchar(300) = NULL OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	IF NOT EXISTS (SELECT * FROM [Настраиваемые отчеты] WHERE [Код отчета] = @Код_отчета)
	BEGIN
		SET @Сообщение = N'Настраиваемый отчет с кодом ' + CAST(@Код_отчета AS nvarchar(20)) + N' не найден'
		RETURN -1
	END
	DELETE FROM [Фильтры настраиваемых отчетов]
	WHERE [Код отчета] = @Код_отчета AND (ISNULL(@Только_аналитика, N'') = N'' OR [Код аналитики] = CAST(@Только_аналитика AS int))
	INSERT INTO [Фильтры настраиваемых отчетов] ([Код отчета], [Код аналитики], [Код], [Наименование], [Знак], [Значение1], [Значение2], [Код стадии выполнения заказа], [Ограничения])
	SELECT @Код_отчета, [Код аналитики], [Код], [Наименование], [Знак], [Значение1], [Значение2], [Код стадии выполнения заказа], [Ограничения]
	FROM [Фильтр]
	WHERE [Код процесса] = @spid AND (ISNULL(@Только_аналитика, N'') = N'' OR [Код аналитики] = CAST(@Только_аналитика AS int))
	RETURN 0
END
GO
