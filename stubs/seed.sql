-- Seed of the SQL Server stand-in (SQLite dialect): the ERP's CDN tables and columns that the
-- program reads, and a few products that reach every branch of the export. objects stands for
-- sys.objects. The photo of link 3 is read from stubs/foto_plik.jpg, relative to the folder the
-- program is started in (the repository's top folder).
CREATE TABLE objects (object_id INTEGER PRIMARY KEY, name nvarchar(128) UNIQUE, type nvarchar(2), params nvarchar(400), definition nvarchar(4000));
CREATE TABLE Towary (Twr_TwrId int PRIMARY KEY, Twr_Kod nvarchar(40), Twr_Typ int, Twr_Stawka decimal(5,2), Twr_WagaKG decimal(15,4), Twr_MrkID int, Twr_EAN nvarchar(40));
CREATE TABLE TwrESklep (Twes_TwrID int, Twes_ESklepId int, Twes_Udostepnij int, Twes_TwGGIDNumer int);
CREATE TABLE TwrJezykObcy (TwrJ_TwrID int, TwrJ_eSklepID int, TwrJ_JezykID int, TwrJ_NazwaHTML nvarchar(255), TwrJ_OpisKrotki nvarchar(255), TwrJ_Opis nvarchar(1000));
CREATE TABLE Marki (Mrk_MrkId int PRIMARY KEY, Mrk_Nazwa nvarchar(50));
CREATE TABLE TwrCeny (TwC_TwrID int, TwC_TwCNumer int, TwC_Wartosc decimal(15,2));
CREATE TABLE Magazyny (Mag_MagId int PRIMARY KEY, Mag_Symbol nvarchar(20));
CREATE TABLE TwrIlosci (TwI_TwrId int, TwI_MagId int, TwI_Data datetime, TwI_Ilosc decimal(15,4), TwI_Rezerwacje decimal(15,4), TwI_Braki decimal(15,4), TwI_Zamowienia decimal(15,4));
CREATE TABLE DaneBinarne (DAB_DABID int PRIMARY KEY, DAB_NazwaPliku nvarchar(255), DAB_Wartosc varbinary);
CREATE TABLE DaneBinarneLinki (DBL_DBLId int PRIMARY KEY, DBL_TwrID int, DBL_DabId int, DBL_Lp int, DBL_WBazie int, DBL_NazwaPliku nvarchar(255), DBL_Sciezka nvarchar(255));
CREATE TABLE DefAtrybuty (DeA_DeAId int PRIMARY KEY, DeA_Kod nvarchar(40));
CREATE TABLE TwrAtrybuty (TwA_TwAId int PRIMARY KEY, TwA_TwrId int, TwA_DeAId int, TwA_DABID int);
CREATE TABLE ZestawyTwr (ZTw_ZTwId int PRIMARY KEY, ZTw_TwrId int, ZTw_Kod nvarchar(40));
CREATE TABLE ZestawyTwrSkladniki (ZTS_ZTSId int PRIMARY KEY, ZTS_ZTwId int, ZTS_TwrId int, ZTS_Ilosc decimal(15,4));

INSERT INTO Marki VALUES (1, 'Porcelana Ćmielów'), (2, 'Usługi');
-- 1 KUBEK: a product in three languages of the list (1, 3, 5) and one outside it (2);
-- 2 MONTAZ: a service; 3 TALERZ: not shared; 4 KOMPLET: a bundle of TALERZ and KUBEK;
-- 5 DUO: a bundle of KUBEK and too few TALERZ, its texts hold a quote and semicolons;
-- 6 ZLY: in shop 2 alone, a bundle with a component of quantity 0.
INSERT INTO Towary VALUES (1, 'KUBEK', 1, 23, 0.35, 1, '5901234123457'), (2, 'MONTAZ', 0, 8, 0, 2, ''),
  (3, 'TALERZ', 1, 23, 0.6, 1, '5901234123464'), (4, 'KOMPLET', 1, 23, 1.55, 1, '5901234123471'),
  (5, 'DUO', 1, 23, 0.95, 1, '5901234123488'), (6, 'ZLY', 1, 23, 1, 1, '');
INSERT INTO TwrESklep VALUES (1, 1, 1, 10), (2, 1, 1, 20), (3, 1, 0, 10), (4, 1, 1, 10), (5, 1, 1, 10), (6, 2, 1, 10);
INSERT INTO TwrJezykObcy VALUES
  (1, 1, 1, 'Kubek żółty', 'Kubek 300 ml', 'Kubek z porcelany, pojemność 300 ml'),
  (1, 1, 5, 'Tasse jaune', 'Tasse 300 ml', 'Tasse en porcelaine'),
  (1, 1, 3, 'Gelbe Tasse', 'Tasse 300 ml', 'Tasse aus Porzellan'),
  (1, 1, 2, 'Yellow mug', 'Mug 300 ml', 'Porcelain mug'),
  (2, 1, 1, 'Montaż', 'Usługa montażu', 'Montaż u klienta'),
  (3, 1, 1, 'Talerz', 'Talerz płytki', 'Talerz płytki 27 cm'),
  (4, 1, 1, 'Komplet śniadaniowy', 'Kubek i dwa talerze', 'Komplet; kubek i dwa talerze'),
  (5, 1, 1, 'Zestaw "Duo"', 'Kubek; talerz', 'Kubek i talerz'), (6, 2, 1, 'Zły zestaw', '', '');
INSERT INTO TwrCeny VALUES (1, 1, 12.50), (1, 2, 15.00), (2, 1, 100), (2, 2, 120), (3, 1, 20.10), (3, 2, 25), (4, 1, 45.99), (4, 2, 50), (5, 1, 30), (6, 1, 1);
INSERT INTO Magazyny VALUES (1, 'MAGAZYN'), (2, 'SKLEP');
-- KUBEK: in warehouse 1 the latest stock not after today (9 less 2 reserved) counts, not the older
-- one nor the future one, and 5 more in warehouse 2; TALERZ: 4 and 3 in the two warehouses.
INSERT INTO TwrIlosci VALUES (1, 1, '2026-01-01 00:00:00', 10, 3, 0, 0), (1, 1, '2026-06-01 00:00:00', 9, 2, 0, 0),
  (1, 1, '2099-01-01 00:00:00', 100, 0, 0, 0), (1, 2, '2026-04-01 00:00:00', 5, 0, 0, 0), (3, 1, '2026-02-01 00:00:00', 5, 1, 0, 0), (3, 2, '2026-03-01 00:00:00', 3, 0, 0, 0);
INSERT INTO DaneBinarne VALUES (1, 'kubek1.jpg', X'FFD8FFE000104A46494601'), (2, 'kubek2.jpg', X'FFD8FFE000104A46494602'),
  (3, 'kubek_atrybut.jpg', X'FFD8FFE000104A46494603'), (4, 'komplet.jpg', X'FFD8FFE000104A46494604'), (5, 'kubek4.jpg', X'FFD8FFE000104A46494605');
-- KUBEK has four links: the first three in DBL_Lp order are sent, one of them read from a file.
INSERT INTO DaneBinarneLinki VALUES (1, 1, 1, 1, 1, 'kubek1.jpg', ''), (2, 1, 5, 4, 1, 'kubek4.jpg', ''),
  (3, 1, NULL, 2, 0, 'foto_plik.jpg', 'stubs/foto_plik.jpg'), (4, 1, 2, 3, 1, 'kubek2.jpg', ''), (5, 4, 4, 1, 1, 'komplet.jpg', '');
INSERT INTO DefAtrybuty VALUES (1, 'FOTO'), (2, 'KOLOR');
INSERT INTO TwrAtrybuty VALUES (1, 1, 1, 3), (2, 1, 2, 2), (3, 4, 1, 4);
INSERT INTO ZestawyTwr VALUES (1, 4, 'KOMPLET'), (2, 5, 'DUO'), (3, 6, 'ZLY');
INSERT INTO ZestawyTwrSkladniki VALUES (1, 1, 3, 2), (2, 1, 1, 1), (3, 2, 1, 1), (4, 2, 3, 10), (5, 3, 1, 0);
