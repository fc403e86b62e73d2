-- Registri.db: the template that DBCreator copies to <UID>.db for each secure element.
CREATE TABLE Predefinisano (Key TEXT PRIMARY KEY, Value TEXT, Opis TEXT);
INSERT INTO Predefinisano (Key, Value, Opis) VALUES
 ('TaxCoreURL', '', ''), ('UpdateVerificationURL', '', ''), ('CertificatePAC', '', ''),
 ('CertificateCN', '', ''), ('E_SDC_TaxCoreAuthenticationToken', '', ''), ('ESDC', '0', ''),
 ('ESDC_mod_rada', '0', ''), ('SocketIP', 'localhost:8888', ''), ('LAST_AUTOMATIC_AUDIT', '', ''),
 ('UpdateNTPServiceUrl', '', ''), ('EnvironmentParameters', '', ''), ('ESDC_TAX_RATES_JSON', '', '');
-- Title of an alert and its four flags: success shown, error shown, message box, sound.
CREATE TABLE Notifications (Naslov TEXT PRIMARY KEY, Flags TEXT);
-- The FP600 tax group and its label.
CREATE TABLE TaxRates (Stopa TEXT PRIMARY KEY, Eng TEXT);
INSERT INTO TaxRates (Stopa, Eng) VALUES ('Ђ', 'Ђ'), ('Е', 'Е'), ('А', 'А');
CREATE TABLE TaxRatesEng (Eng TEXT PRIMARY KEY, Pcnt NUMERIC, Name TEXT, Type INTEGER, RateID INTEGER, CategoryID INTEGER, groupID INTEGER);
CREATE TABLE RequestsWeb (Number INTEGER PRIMARY KEY AUTOINCREMENT, Request TEXT, Response TEXT, ESDCNumber TEXT, Tip INTEGER, ESDCDate TEXT, PosRequestID TEXT);
CREATE TABLE LSI (RequestID TEXT PRIMARY KEY, JSOn TEXT);
CREATE TABLE FiskalniRacun (ID INTEGER PRIMARY KEY AUTOINCREMENT, Command INTEGER, CommandB TEXT, Counter INTEGER, Iznos NUMERIC, JSON TEXT);
CREATE TABLE Saobracaj (ID INTEGER PRIMARY KEY AUTOINCREMENT, FriendlyName TEXT, Command TEXT, Datum TEXT);
CREATE TABLE EvidencijaRacuna (requestID INTEGER, Godina INTEGER);
CREATE TABLE Neposlato (FileName TEXT UNIQUE, ID INTEGER PRIMARY KEY AUTOINCREMENT);
CREATE TABLE Audits (FileName TEXT PRIMARY KEY, Response TEXT);
CREATE TABLE Artikli (PLU INTEGER PRIMARY KEY, Naziv TEXT, Stopa TEXT, Cena NUMERIC);
CREATE TABLE ResponseFPs (Command TEXT PRIMARY KEY, CommandB TEXT);
CREATE TABLE AuditPeriod (ESDC TEXT PRIMARY KEY, Vreme TEXT);
-- Repairs run once at start: ID and the SQL to run.
CREATE TABLE DBRepair (ID INTEGER PRIMARY KEY, SQL TEXT);
