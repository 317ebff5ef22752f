-- Stand-in for Microsoft SQL Server: the ERP database that the program and the ERP API stand-in
-- read and write, in its plainest form, with sample data.
CREATE TABLE tw__Towar (tw_Id INTEGER PRIMARY KEY, tw_Symbol TEXT NOT NULL UNIQUE, tw_Nazwa TEXT NOT NULL, tw_Rodzaj INTEGER NOT NULL DEFAULT 1,
  tw_Zablokowany INTEGER NOT NULL DEFAULT 0, tw_PodstKodKresk TEXT, tw_Opis TEXT, tw_Uwagi TEXT, tw_IdVatSp INTEGER, tw_CenaKart REAL);
CREATE TABLE tw_KodKreskowy (kk_IdTowar INTEGER NOT NULL, kk_Kod TEXT NOT NULL);
CREATE TABLE tw_Parametr (twp_KodUnikalny INTEGER NOT NULL);
CREATE TABLE tw_Stan (st_TowId INTEGER NOT NULL, st_MagId INTEGER NOT NULL, st_Stan REAL NOT NULL, st_StanRez REAL NOT NULL DEFAULT 0);
CREATE TABLE dok_Parametr (dkp_Typ INTEGER NOT NULL, dkp_Podtyp INTEGER NOT NULL, dkp_InsxTwSortuj INTEGER, dkp_InsxTwWarunekAnd INTEGER,
  dkp_InsxLiczbaPozTw INTEGER, dkp_InsxTwBezZerowych INTEGER, dkp_InsxTwRezerwacje INTEGER);
CREATE TABLE extended_properties (class_desc TEXT, name TEXT, value TEXT);
CREATE TABLE sl_Magazyn (mag_Id INTEGER PRIMARY KEY, mag_Symbol TEXT, mag_Nazwa TEXT);
CREATE TABLE pd_Uzytkownik (uz_Id INTEGER PRIMARY KEY, uz_Nazwa TEXT NOT NULL);
CREATE TABLE pd_Podmiot (pd_Nazwa TEXT);

INSERT INTO extended_properties VALUES ('DATABASE', 'wer', '1.74');
INSERT INTO tw_Parametr VALUES (1);
INSERT INTO dok_Parametr VALUES (2, 0, 1, 0, 20, 0, 0);
INSERT INTO pd_Podmiot VALUES ('Przedsiębiorstwo Handlowe Żuraw Sp. z o.o.');
INSERT INTO pd_Uzytkownik VALUES (1, 'Szef');
INSERT INTO sl_Magazyn VALUES (1, 'MAG', 'Magazyn główny'), (2, 'HURT', 'Magazyn hurtowy');
INSERT INTO tw__Towar (tw_Id, tw_Symbol, tw_Nazwa, tw_Zablokowany, tw_PodstKodKresk, tw_IdVatSp, tw_CenaKart) VALUES
  (1, 'SRUBA-M6', 'Śruba M6 ocynkowana', 0, '5901234123457', 100001, 0.35),
  (2, 'SRUBA-M8', 'Śruba M8 nierdzewna', 0, NULL, 100001, 0.55),
  (3, 'NAKR-M6', 'Nakrętka M6', 0, NULL, 100001, 0.12),
  (4, 'PODK-M6', 'Podkładka M6 płaska', 0, NULL, 100001, 0.05),
  (5, 'KLUCZ-10', 'Klucz płaski 10 mm', 0, NULL, 100001, 18.9),
  (6, 'MLOT-500', 'Młotek ślusarski 500 g', 0, NULL, 100001, 32.5),
  (7, 'PILA-300', 'Piła do metalu 300 mm', 0, NULL, 100001, 27),
  (8, 'WIERT-5', 'Wiertło do stali 5 mm', 0, NULL, 100001, 6.4),
  (9, 'TASMA-IZ', 'Taśma izolacyjna żółta', 0, NULL, 100001, 4.2),
  (10, 'LINKA-5', 'Linka stalowa 5 m', 0, NULL, 100001, 15),
  (11, 'KLEJ-WIK', 'Klej wikol 250 g', 0, NULL, 100001, 9.99),
  (12, 'SRUBA-OLD', 'Śruba M6 stara seria', 1, NULL, 100001, 0.3);
INSERT INTO tw_KodKreskowy VALUES (2, '5900000000017');
INSERT INTO tw_Stan VALUES (1, 1, 100, 0), (2, 1, 5, 5), (3, 1, 40, 10), (4, 2, 300, 0), (5, 1, 3, 0), (6, 1, 2, 1),
  (7, 2, 4, 0), (8, 1, 25, 0), (9, 1, 12, 0), (12, 1, 50, 0);
