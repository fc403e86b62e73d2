-- settings.db: the program's settings, read by LoadDefSettings (Main.2.vb). Socket mode on
-- localhost:8888.
CREATE TABLE Predefinisano (Key TEXT PRIMARY KEY, Value TEXT, Opis TEXT);
INSERT INTO Predefinisano (Key, Value, Opis) VALUES
 ('_MODE', '1', 'Stampa: 0 FP600, 1 ESC/POS'),
 ('Port1', '/dev/ttyS10', 'Serijski port prema kasi'),
 ('Port2', '/dev/ttyS11', 'Serijski port prema stampacu'),
 ('BaudRate1', '115200', ''),
 ('BaudRate2', '115200', ''),
 ('QR_show', '1', ''),
 ('FR_show', '1', ''),
 ('Prompt_for_PIN', '1', ''),
 ('XPOS', 'XPOS', 'Stampac racuna'),
 ('SocketIP', 'localhost:8888', ''),
 ('Socket_or_Printer_or_Files', '0', '0 socket, 1 FP600 serijski, 2 fajlovi'),
 ('iPrintLineLength', '40', ''),
 ('V_E_SDC', '0', '0 LPFR, 1 VPFR, 2 VPFR/LPFR'),
 ('Files_FileExtension', 'json', ''),
 ('Files_FilePath', '/tmp/LPFR/files', ''),
 ('iPrintLaser', '1', ''),
 ('ESDC_Minutes', '15', ''),
 ('AdminPWD', '', ''),
 ('BWWAUTO', '1', ''),
 ('dKorekcijaRacuna', '0', ''),
 ('SLEEP_TIME_MILLISECONDS', '200', ''),
 ('ESDC_putanja_do_fajlova', '/tmp/LPFR', 'Folder AUDIT paketa'),
 ('iFormatJournal', '0', ''),
 ('VSDC_Server', '', ''),
 ('msgboxes', '00', '');
