-- База веб магазина (MySQL) в том виде, в каком ее читает и пишет служба WebMagazinSync:
-- заказы, партнеры и файлы сайта, таблицы, которые служба выгружает из базы Маркета, и настройки.

CREATE TABLE `партнеры` (
  `Внутренний_код` int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `код_партнера` int NOT NULL DEFAULT 0,
  `Наименование_партнера` varchar(100) NOT NULL DEFAULT '',
  `Пункт_разгрузки` varchar(100) NULL,
  `Адрес` varchar(150) NULL,
  `Город` varchar(40) NULL,
  `ИНН` varchar(50) NULL,
  `ОКПО` varchar(20) NULL,
  `Контактные_телефоны` varchar(20) NULL,
  `Доверенное_лицо` varchar(50) NULL,
  `Электронная_почта` varchar(50) NULL,
  `логин` varchar(70) NULL,
  `пароль` varchar(70) NULL,
  `bp` varbinary(255) NULL,
  `Активный` tinyint(1) NOT NULL DEFAULT 1,
  `Изменен` tinyint(1) NOT NULL DEFAULT 0,
  `Ошибка_регистрации` varchar(300) NULL,
  `Код_ошибки` int NOT NULL DEFAULT 0,
  `Дата_обновления` timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP
) ENGINE=InnoDB DEFAULT CHARSET=utf8;

CREATE TABLE `временные_партнеры` (
  `код_партнера` int NOT NULL DEFAULT 0,
  `Наименование_партнера` varchar(100) NOT NULL DEFAULT '',
  `Адрес` varchar(150) NULL,
  `Город` varchar(40) NULL,
  `ИНН` varchar(50) NULL,
  `Электронная_почта` varchar(50) NULL,
  `логин` varchar(70) NULL,
  `bp` varbinary(255) NULL,
  `Активный` tinyint(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8;

CREATE TABLE `расчетные счета` (
  `Код_расчетного_счета` int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Внутренний_код_партнера` int NOT NULL,
  `РС` varchar(20) NULL,
  `Наименование_банка` varchar(100) NULL,
  `БИК` varchar(9) NULL,
  `КС` varchar(20) NULL,
  `Филиал` varchar(100) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8;

CREATE TABLE `физлица` (
  `Код_физлица` int NOT NULL DEFAULT 0,
  `ФИО` varchar(100) NOT NULL DEFAULT '',
  `Электронная_почта` varchar(100) NULL,
  `код_партнера` int NOT NULL DEFAULT 0,
  `логин` varchar(70) NULL,
  `bp` varbinary(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8;

-- Код_статуса: 1 получен, 2 не обработан, 3 отправляется (служба забирает), 4 принят, 6 ошибка, 10 удален
CREATE TABLE `документы` (
  `Код_документа` int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Номер_документа` varchar(50) NULL,
  `Дата` datetime NULL,
  `Примечание_к_документу` varchar(255) NULL,
  `Код_договора` int NOT NULL DEFAULT 0,
  `Код_типа_операции` int NOT NULL DEFAULT 2,
  `Сумма` decimal(18,2) NOT NULL DEFAULT 0,
  `guid` varchar(36) NULL,
  `Код_физлица` int NOT NULL DEFAULT 0,
  `Код_раздела_программы` int NOT NULL DEFAULT 0,
  `Код_статуса` int NOT NULL DEFAULT 1,
  `Дата_отправки` datetime NULL,
  `ошибка` varchar(300) NULL,
  `Внутренний_код_партнера` int NOT NULL DEFAULT 0,
  `Код_партнера` int NOT NULL DEFAULT 0,
  `Код_формы_оплаты` int NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8;

CREATE TABLE `временные_документы` (
  `Дата` datetime NULL,
  `Номер_документа` varchar(50) NULL,
  `Код_типа_операции` int NOT NULL DEFAULT 2,
  `Код_партнера` int NOT NULL DEFAULT 0,
  `Код_договора` int NOT NULL DEFAULT 0,
  `Сумма` decimal(18,2) NOT NULL DEFAULT 0,
  `GUID` varchar(36) NULL,
  `Код_формы_оплаты` int NOT NULL DEFAULT 0,
  `удален` tinyint(1) NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8;

CREATE TABLE `товарооборот` (
  `Код_записи` int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Код_документа` int NOT NULL,
  `Код_товара` int NOT NULL,
  `Количество` decimal(18,3) NOT NULL DEFAULT 0,
  `Примечание` varchar(1000) NOT NULL DEFAULT '',
  `guid` varchar(36) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8;

-- Код_статуса_маркета: код статуса документа Маркета, который соответствует статусу сайта
CREATE TABLE `статусы` (
  `Код_статуса` int NOT NULL PRIMARY KEY,
  `Наименование_статуса` varchar(100) NOT NULL,
  `Код_статуса_маркета` int NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8;
INSERT INTO `статусы` VALUES (1, 'Получен', 0), (2, 'Не обработан', 0), (3, 'Отправляется', 0), (4, 'Принят', 0),
  (6, 'Ошибка', 0), (10, 'Удален', 0);

CREATE TABLE `договора` (
  `Код_договора` int NOT NULL DEFAULT 0,
  `Код_фирмы` int NOT NULL DEFAULT 0,
  `код_партнера` int NOT NULL DEFAULT 0,
  `Текущий_договор` tinyint(1) NOT NULL DEFAULT 1,
  `Договор_закрыт` tinyint(1) NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8;

CREATE TABLE `фирмы` (
  `Код_фирмы` int NOT NULL DEFAULT 0,
  `Наименование_фирмы` varchar(100) NOT NULL DEFAULT ''
) ENGINE=InnoDB DEFAULT CHARSET=utf8;

CREATE TABLE `товары` (
  `Код_товара` int NOT NULL DEFAULT 0,
  `Наименование` varchar(255) NOT NULL DEFAULT '',
  `Цена` decimal(18,2) NOT NULL DEFAULT 0,
  `Остаток` decimal(18,3) NOT NULL DEFAULT 0,
  `guid` varchar(36) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8;

-- тип_файла: 1 — изображение товара (выгружает служба), 8 — вложение к строке заказа (скачивает служба по FTP из att/)
CREATE TABLE `файлы` (
  `Код_файла` int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `имя_на_фтп` varchar(255) NOT NULL DEFAULT '',
  `guid_в_таблице` varchar(36) NULL,
  `примечание` varchar(255) NULL,
  `тип_файла` int NOT NULL DEFAULT 1,
  `guid_файла` varchar(36) NULL,
  `код_товара` int NOT NULL DEFAULT 0,
  `реальное_имя` varchar(255) NULL,
  `размер_файла` int NOT NULL DEFAULT 0,
  `скачан` tinyint(1) NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8;

CREATE TABLE `временные_файлы` (
  `имя_на_фтп` varchar(255) NOT NULL DEFAULT '',
  `guid_в_таблице` varchar(36) NULL,
  `примечание` varchar(255) NULL,
  `тип_файла` int NOT NULL DEFAULT 1,
  `guid_файла` varchar(36) NULL,
  `код_товара` int NOT NULL DEFAULT 0,
  `реальное_имя` varchar(255) NULL,
  `размер_файла` int NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8;

CREATE TABLE `группы_товаров` (
  `Код_группы` int NOT NULL DEFAULT 0,
  `Наименование` varchar(100) NOT NULL DEFAULT '',
  `Код_родителя` int NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8;

CREATE TABLE `группы_типов` (
  `Код_группы` int NOT NULL DEFAULT 0,
  `Наименование` varchar(100) NOT NULL DEFAULT '',
  `Код_родителя` int NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8;

CREATE TABLE `дерево_ссылки` (
  `Код_группы` int NOT NULL DEFAULT 0,
  `Код_товара` int NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8;

CREATE TABLE `отчеты` (
  `Код_товара` int NOT NULL DEFAULT 0,
  `Количество` decimal(18,3) NOT NULL DEFAULT 0,
  `Сумма` decimal(18,2) NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8;

CREATE TABLE `общие_настройки` (
  `параметр` varchar(50) NOT NULL PRIMARY KEY,
  `значение` varchar(255) NOT NULL DEFAULT ''
) ENGINE=InnoDB DEFAULT CHARSET=utf8;
INSERT INTO `общие_настройки` (`параметр`) VALUES ('код_гостевого_прайса'), ('Разделение_по_складам'), ('дерево_из_типов'),
  ('Автоимпорт_документа_гостевого'), ('mail_host'), ('mail_port'), ('mail_user'), ('mail_pass');

-- блокировка_обновления = 1, пока служба выгружает таблицы
CREATE TABLE `настройки` (
  `блокировка_обновления` tinyint(1) NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8;
INSERT INTO `настройки` VALUES (0);

-- Код_режима 1: дерево товаров
CREATE TABLE `режимы_работы` (
  `Код_режима` int NOT NULL PRIMARY KEY,
  `Разрешенный` tinyint(1) NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8;
INSERT INTO `режимы_работы` VALUES (1, 1);
