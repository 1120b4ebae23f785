-- Замена MS SQL Server (stubs/SqlServer): затравка базы Маркет, продолжение Market.sql — товары, партнёры,
-- договоры, торговые агенты, документы с товарооборотом и файлы, которые читают и создают задания обмена
-- (014 обмен с КПК, 006 веб магазины). Партнеры, документы и физические лица общие с MarketExchange.sql:
-- таблица создается, если ее нет.

IF OBJECT_ID(N'[dbo].[Физические_лица]') IS NULL
CREATE TABLE [dbo].[Физические_лица] (
	[Код физического лица] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[ФИО] nvarchar(100) NOT NULL DEFAULT (''),
	[Адрес электронной почты] nvarchar(100) NULL,
	[Код партнера] int NOT NULL DEFAULT (0),
	[Логин] nvarchar(70) NULL,
	[Пароль] nvarchar(70) NULL
)
GO

CREATE TABLE [dbo].[Торговые агенты] (
	[Код торгового агента] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[ФИО агента] nvarchar(100) NULL,
	[Код физического лица] int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[Фирмы] (
	[Код фирмы] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование фирмы] nvarchar(100) NOT NULL
)
GO

IF OBJECT_ID(N'[dbo].[Партнеры]') IS NULL
CREATE TABLE [dbo].[Партнеры] (
	[Код партнера] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование партнера] nvarchar(255) NOT NULL,
	[Пункт разгрузки] nvarchar(100) NULL,
	[Адрес] nvarchar(255) NULL,
	[Город] nvarchar(40) NULL,
	[ИНН] nvarchar(50) NULL,
	[ОКПО] nvarchar(20) NULL,
	[Контактные телефоны] nvarchar(20) NULL,
	[Доверенное лицо] nvarchar(50) NULL,
	[Адрес_электронной_почты_партнера] nvarchar(50) NULL,
	[Логин] nvarchar(70) NULL,
	[Пароль] nvarchar(70) NULL,
	[Не уведомлять об изменении статуса веб-заказа] bit NOT NULL DEFAULT (0),
	[Активный] bit NOT NULL DEFAULT (1)
)
GO

CREATE TABLE [dbo].[Расчетные счета] (
	[Код расчетного счета] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код партнера] int NOT NULL,
	[РС] nvarchar(20) NULL,
	[Наименование банка] nvarchar(100) NULL,
	[БИК] nvarchar(9) NULL,
	[КС] nvarchar(20) NULL,
	[Филиал] nvarchar(100) NULL
)
GO

CREATE TABLE [dbo].[Договора] (
	[Код договора] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код партнера] int NOT NULL,
	[Код фирмы] int NOT NULL DEFAULT (0),
	[Торговый агент в договоре] int NOT NULL DEFAULT (0),
	[Текущий договор] bit NOT NULL DEFAULT (1),
	[Договор закрыт] bit NOT NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[Товарные группы] (
	[Код группы] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование группы] nvarchar(100) NOT NULL,
	[Код родителя] int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[Товары] (
	[Код товара] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Наименование товара] nvarchar(255) NOT NULL,
	[Код группы] int NOT NULL DEFAULT (0),
	[Цена] decimal(18,2) NOT NULL DEFAULT (0),
	[Остаток] decimal(18,3) NOT NULL DEFAULT (0),
	[GUID] nvarchar(36) NULL
)
GO

-- Документы (расход — код типа операции 2) и их строки
IF OBJECT_ID(N'[dbo].[Документы]') IS NULL
CREATE TABLE [dbo].[Документы] (
	[Код документа] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Номер документа] nvarchar(50) NULL,
	[Дата] datetime NULL DEFAULT (GETDATE()),
	[Код типа операции] int NOT NULL DEFAULT (2),
	[Код договора] int NOT NULL DEFAULT (0),
	[Код партнера] int NULL DEFAULT (0),
	[Код физического лица] int NOT NULL DEFAULT (0),
	[Код статуса] int NULL DEFAULT (0),
	[Код формы оплаты] int NOT NULL DEFAULT (0),
	[Сумма] decimal(18,2) NOT NULL DEFAULT (0),
	[Примечание к документу] nvarchar(512) NULL,
	[Удален] bit NOT NULL DEFAULT (0),
	[GUID] nvarchar(36) NULL
)
GO

CREATE TABLE [dbo].[Товарооборот] (
	[Код записи] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Код документа] int NOT NULL,
	[Код товара] int NOT NULL,
	[Код партии товара] int NOT NULL DEFAULT (0),
	[Количество] decimal(18,3) NOT NULL DEFAULT (0),
	[Цена] decimal(18,2) NOT NULL DEFAULT (0),
	[Примечание] nvarchar(1000) NULL
)
GO

-- Файлы, привязанные к записям таблиц (по GUID записи); вид файла 8 — вложение к строке заказа
CREATE TABLE [dbo].[Файлы] (
	[Код файла] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[GUID в таблице] nvarchar(36) NULL,
	[Код вида файла] int NOT NULL DEFAULT (0),
	[Название файла] nvarchar(255) NULL,
	[Путь] nvarchar(260) NULL,
	[GUID файла] nvarchar(36) NULL
)
GO
