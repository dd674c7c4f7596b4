-- Till receipts: header and lines, with the till master data the views decode.

CREATE TABLE IF NOT EXISTS RegistratoriCassa (
  IDRegCassa INT NOT NULL PRIMARY KEY,
  IDPV INT NOT NULL DEFAULT -1,
  Codice VARCHAR(20) NOT NULL DEFAULT '',
  Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS OperatoriRegCassa (
  IDOperatoreRegCassa INT NOT NULL PRIMARY KEY,
  Codice VARCHAR(20) NOT NULL DEFAULT '',
  Nome VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS RepartiCassa (
  IDRepartoCassa INT NOT NULL PRIMARY KEY,
  Codice INT NOT NULL DEFAULT -1,
  Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS RaccolteFidelity (
  IDRaccoltaFid INT NOT NULL PRIMARY KEY,
  Codice VARCHAR(20) NOT NULL DEFAULT '',
  Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE Scontrino (
  IDScontrino BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  CodTipo SMALLINT NOT NULL DEFAULT 1,
  CodStato INT NOT NULL DEFAULT 1,
  IDPV INT NOT NULL DEFAULT -1,
  IDRegCassa INT NOT NULL DEFAULT -1,
  IDOperatoreRegCassa INT NOT NULL DEFAULT -1,
  CodTessera VARCHAR(30) NULL DEFAULT '',
  CodClienteFatt VARCHAR(20) NULL DEFAULT '',
  Inizio DATETIME(3) NOT NULL,
  Fine DATETIME(3) NOT NULL,
  NumTransazione INT NOT NULL DEFAULT 0,
  NumFiscale INT NOT NULL DEFAULT 0,
  Totale DECIMAL(19,4) NOT NULL DEFAULT 0,
  Imposta DECIMAL(19,4) NOT NULL DEFAULT 0,
  Resto DECIMAL(19,4) NOT NULL DEFAULT 0,
  NumPezzi INT NOT NULL DEFAULT 0,
  Elaborato TINYINT(1) NOT NULL DEFAULT 0,
  IDScontrinoRef BIGINT NOT NULL DEFAULT -1,
  FLEsportato TINYINT(1) NOT NULL DEFAULT 0,
  TimeStampCol BINARY(8) NULL,
  KEY ixScontrino_RegCassa (IDRegCassa, Inizio),
  KEY ixScontrino_Trans (IDPV, IDRegCassa, NumTransazione, Inizio),
  KEY ixScontrino_Tipo (CodTipo, Inizio)
);

CREATE TABLE ScontrinoDettaglio (
  IDScontrinoDettaglio BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  IDScontrino BIGINT NOT NULL,
  NumRiga INT NOT NULL,
  CodTipo SMALLINT NOT NULL DEFAULT 1,
  CodStato SMALLINT NOT NULL DEFAULT 1,
  Codice VARCHAR(30) NULL DEFAULT '',
  Descrizione VARCHAR(100) NULL DEFAULT '',
  Importo DECIMAL(19,4) NOT NULL DEFAULT 0,
  AliquotaIVA DECIMAL(9,4) NOT NULL DEFAULT 0,
  Quantita INT NOT NULL DEFAULT 0,
  Peso DECIMAL(18,3) NOT NULL DEFAULT 0,
  IDRepartoCassa INT NOT NULL DEFAULT -1,
  IDRepStatPV BIGINT NOT NULL DEFAULT -1,
  CodTipoInput SMALLINT NOT NULL DEFAULT 1,
  CodTipoPrezzo SMALLINT NOT NULL DEFAULT 2,
  CodTipoOfferta SMALLINT NOT NULL DEFAULT -1,
  FLOffertaFid TINYINT(1) NOT NULL DEFAULT 0,
  Punti INT NOT NULL DEFAULT 0,
  IDRaccoltaFid INT NOT NULL DEFAULT -1,
  FLFidelityImported TINYINT(1) NOT NULL DEFAULT 0,
  DataInserimento DATETIME(3) NOT NULL DEFAULT CURRENT_TIMESTAMP(3),
  DataModifica DATETIME(3) NULL,
  TimeStampCol BINARY(8) NULL,
  UNIQUE KEY uxScontrinoDettaglio_Riga (IDScontrino, NumRiga),
  CONSTRAINT fkScontrinoDettaglio FOREIGN KEY (IDScontrino) REFERENCES Scontrino (IDScontrino) ON DELETE CASCADE
);

DELIMITER //
CREATE TRIGGER trgScontrino_Ins BEFORE INSERT ON Scontrino FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
CREATE TRIGGER trgScontrino_Upd BEFORE UPDATE ON Scontrino FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
CREATE TRIGGER trgScontrinoDettaglio_Ins BEFORE INSERT ON ScontrinoDettaglio FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
CREATE TRIGGER trgScontrinoDettaglio_Upd BEFORE UPDATE ON ScontrinoDettaglio FOR EACH ROW
BEGIN
  SET NEW.TimeStampCol = ufnNewTimeStamp();
  SET NEW.DataModifica = NOW(3);
END//
DELIMITER ;

CREATE VIEW viewScontrino AS
SELECT s.*,
  c.RagioneSociale AS RagioneSocialeClienteFatt,
  CASE s.CodTipo WHEN 1 THEN 'Vendita' WHEN 2 THEN 'Apertura cassiere' WHEN 3 THEN 'Chiusura cassiere'
    WHEN 4 THEN 'Inizio pausa cassiere' WHEN 5 THEN 'Fine pausa cassiere' WHEN 6 THEN 'Annullo telematico'
    WHEN 9998 THEN 'Chiusura serale' WHEN 9999 THEN 'Vendita B' ELSE '' END AS DescrTipo,
  CASE s.CodStato WHEN 1 THEN 'Valido' WHEN 2 THEN 'Annullato' WHEN 3 THEN 'Sospeso' ELSE '' END AS DescrStato,
  pv.Codice AS CodPV,
  pv.Descrizione AS DescrPV,
  rc.Codice AS CodRegCassa,
  o.Codice AS CodOperatoreRegCassa
FROM Scontrino s
LEFT JOIN ClientiFatt c ON CAST(c.IDClienteFatt AS CHAR) = s.CodClienteFatt
LEFT JOIN PuntiVendita pv ON pv.IDPV = s.IDPV
LEFT JOIN RegistratoriCassa rc ON rc.IDRegCassa = s.IDRegCassa
LEFT JOIN OperatoriRegCassa o ON o.IDOperatoreRegCassa = s.IDOperatoreRegCassa;

CREATE VIEW viewScontrinoDettaglio AS
SELECT d.*,
  IFNULL((SELECT a.IDArt FROM Articoli a WHERE a.CodArt = d.Codice LIMIT 1), -1) AS IDArt,
  r.Codice AS CodRepartoCassa,
  r.Descrizione AS DescrRepartoCassa,
  f.Codice AS CodRaccoltaFidelity,
  CASE d.CodStato WHEN 1 THEN 'Valido' WHEN 2 THEN 'Annullato' WHEN 3 THEN 'Storno' WHEN 4 THEN 'Sospeso' ELSE '' END AS DescrStato,
  CASE d.CodTipo WHEN 1 THEN 'Vendita' WHEN 2 THEN 'Reso' WHEN 3 THEN 'Offerta' WHEN 4 THEN 'Premio ritiro immediato'
    WHEN 5 THEN 'Premio prenotazione' WHEN 6 THEN 'Premio ritiro prenotazione' WHEN 7 THEN 'Tender'
    WHEN 998 THEN 'Sconto subtotale da ventilare' WHEN 999 THEN 'Info chiusura serale' ELSE '' END AS DescrTipo,
  CASE WHEN d.CodTipo = 7 THEN d.Codice ELSE NULL END AS CodTender
FROM ScontrinoDettaglio d
LEFT JOIN RepartiCassa r ON r.IDRepartoCassa = d.IDRepartoCassa
LEFT JOIN RaccolteFidelity f ON f.IDRaccoltaFid = d.IDRaccoltaFid;

DELIMITER //
CREATE PROCEDURE uspInsScontrino(
  CodTipo SMALLINT, CodStato INT, IDPV INT, IDRegCassa INT, IDOperatoreRegCassa INT, CodTessera VARCHAR(30),
  CodClienteFatt VARCHAR(20), Inizio DATETIME(3), Fine DATETIME(3), NumTransazione INT, NumFiscale INT,
  Totale DECIMAL(19,4), Resto DECIMAL(19,4), NumPezzi INT, Elaborato TINYINT(1),
  INOUT TimeStampCol BINARY(8), INOUT IDScontrino BIGINT)
BEGIN
  INSERT INTO Scontrino (CodTipo, CodStato, IDPV, IDRegCassa, IDOperatoreRegCassa, CodTessera, CodClienteFatt, Inizio, Fine,
    NumTransazione, NumFiscale, Totale, Resto, NumPezzi, Elaborato)
  VALUES (CodTipo, CodStato, IDPV, IDRegCassa, IDOperatoreRegCassa, CodTessera, CodClienteFatt, Inizio, Fine,
    NumTransazione, NumFiscale, Totale, Resto, NumPezzi, Elaborato);
  SET IDScontrino = LAST_INSERT_ID();
  SELECT s.TimeStampCol INTO TimeStampCol FROM Scontrino s WHERE s.IDScontrino = IDScontrino;
END//

CREATE PROCEDURE uspUpdScontrino(
  IDScontrino BIGINT, CodTipo SMALLINT, CodStato INT, IDPV INT, IDRegCassa INT, IDOperatoreRegCassa INT, CodTessera VARCHAR(30),
  CodClienteFatt VARCHAR(20), Inizio DATETIME(3), Fine DATETIME(3), NumTransazione INT, NumFiscale INT,
  Totale DECIMAL(19,4), Resto DECIMAL(19,4), NumPezzi INT, Elaborato TINYINT(1),
  OriginalTimeStampCol BINARY(8), INOUT TimeStampCol BINARY(8))
BEGIN
  IF NOT EXISTS (SELECT 1 FROM Scontrino s WHERE s.IDScontrino = IDScontrino AND s.TimeStampCol = OriginalTimeStampCol) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Scontrino: record changed or deleted by another user';
  END IF;
  UPDATE Scontrino s SET s.CodTipo = CodTipo, s.CodStato = CodStato, s.IDPV = IDPV, s.IDRegCassa = IDRegCassa,
    s.IDOperatoreRegCassa = IDOperatoreRegCassa, s.CodTessera = CodTessera, s.CodClienteFatt = CodClienteFatt,
    s.Inizio = Inizio, s.Fine = Fine, s.NumTransazione = NumTransazione, s.NumFiscale = NumFiscale, s.Totale = Totale,
    s.Resto = Resto, s.NumPezzi = NumPezzi, s.Elaborato = Elaborato
  WHERE s.IDScontrino = IDScontrino AND s.TimeStampCol = OriginalTimeStampCol;
  SELECT s.TimeStampCol INTO TimeStampCol FROM Scontrino s WHERE s.IDScontrino = IDScontrino;
END//

-- Deletes the receipt; its lines go with it (ON DELETE CASCADE).
CREATE PROCEDURE uspDelScontrino(IDScontrino BIGINT, TimeStampCol BINARY(8))
BEGIN
  IF NOT EXISTS (SELECT 1 FROM Scontrino s WHERE s.IDScontrino = IDScontrino AND s.TimeStampCol = TimeStampCol) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Scontrino: record changed or deleted by another user';
  END IF;
  DELETE s FROM Scontrino s WHERE s.IDScontrino = IDScontrino AND s.TimeStampCol = TimeStampCol;
END//

CREATE PROCEDURE uspInsScontrinoDettaglio(
  IDScontrino BIGINT, NumRiga INT, CodTipo SMALLINT, CodStato SMALLINT, Codice VARCHAR(30), Descrizione VARCHAR(100),
  Importo DECIMAL(19,4), AliquotaIVA DECIMAL(9,4), Quantita INT, Peso DECIMAL(18,3), IDRepartoCassa INT, IDRepStatPV BIGINT,
  CodTipoInput SMALLINT, CodTipoPrezzo SMALLINT, CodTipoOfferta SMALLINT, FLOffertaFid TINYINT(1), Punti INT,
  IDRaccoltaFid INT, FLFidelityImported TINYINT(1),
  INOUT TimeStampCol BINARY(8), INOUT IDScontrinoDettaglio BIGINT)
BEGIN
  INSERT INTO ScontrinoDettaglio (IDScontrino, NumRiga, CodTipo, CodStato, Codice, Descrizione, Importo, AliquotaIVA, Quantita, Peso,
    IDRepartoCassa, IDRepStatPV, CodTipoInput, CodTipoPrezzo, CodTipoOfferta, FLOffertaFid, Punti, IDRaccoltaFid, FLFidelityImported)
  VALUES (IDScontrino, NumRiga, CodTipo, CodStato, Codice, Descrizione, Importo, AliquotaIVA, Quantita, Peso,
    IDRepartoCassa, IDRepStatPV, CodTipoInput, CodTipoPrezzo, CodTipoOfferta, FLOffertaFid, Punti, IDRaccoltaFid, FLFidelityImported);
  SET IDScontrinoDettaglio = LAST_INSERT_ID();
  SELECT d.TimeStampCol INTO TimeStampCol FROM ScontrinoDettaglio d WHERE d.IDScontrinoDettaglio = IDScontrinoDettaglio;
END//

CREATE PROCEDURE uspUpdScontrinoDettaglio(
  IDScontrinoDettaglio BIGINT, IDScontrino BIGINT, NumRiga INT, CodTipo SMALLINT, CodStato SMALLINT, Codice VARCHAR(30),
  Descrizione VARCHAR(100), Importo DECIMAL(19,4), AliquotaIVA DECIMAL(9,4), Quantita INT, Peso DECIMAL(18,3),
  IDRepartoCassa INT, IDRepStatPV BIGINT, CodTipoInput SMALLINT, CodTipoPrezzo SMALLINT, CodTipoOfferta SMALLINT,
  FLOffertaFid TINYINT(1), Punti INT, IDRaccoltaFid INT, FLFidelityImported TINYINT(1),
  OriginalTimeStampCol BINARY(8), INOUT TimeStampCol BINARY(8))
BEGIN
  IF NOT EXISTS (SELECT 1 FROM ScontrinoDettaglio d WHERE d.IDScontrinoDettaglio = IDScontrinoDettaglio
                 AND d.TimeStampCol = OriginalTimeStampCol) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'ScontrinoDettaglio: record changed or deleted by another user';
  END IF;
  UPDATE ScontrinoDettaglio d SET d.IDScontrino = IDScontrino, d.NumRiga = NumRiga, d.CodTipo = CodTipo, d.CodStato = CodStato,
    d.Codice = Codice, d.Descrizione = Descrizione, d.Importo = Importo, d.AliquotaIVA = AliquotaIVA, d.Quantita = Quantita,
    d.Peso = Peso, d.IDRepartoCassa = IDRepartoCassa, d.IDRepStatPV = IDRepStatPV, d.CodTipoInput = CodTipoInput,
    d.CodTipoPrezzo = CodTipoPrezzo, d.CodTipoOfferta = CodTipoOfferta, d.FLOffertaFid = FLOffertaFid, d.Punti = Punti,
    d.IDRaccoltaFid = IDRaccoltaFid, d.FLFidelityImported = FLFidelityImported
  WHERE d.IDScontrinoDettaglio = IDScontrinoDettaglio AND d.TimeStampCol = OriginalTimeStampCol;
  SELECT d.TimeStampCol INTO TimeStampCol FROM ScontrinoDettaglio d WHERE d.IDScontrinoDettaglio = IDScontrinoDettaglio;
END//

-- Deletes one receipt line; the header's Totale and NumPezzi stay as its own Add/Upd wrote them.
CREATE PROCEDURE uspDelDettaglioScontrino(IDScontrinoDettaglio BIGINT, TimeStampCol BINARY(8))
BEGIN
  IF NOT EXISTS (SELECT 1 FROM ScontrinoDettaglio d WHERE d.IDScontrinoDettaglio = IDScontrinoDettaglio
                 AND d.TimeStampCol = TimeStampCol) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'ScontrinoDettaglio: record changed or deleted by another user';
  END IF;
  DELETE d FROM ScontrinoDettaglio d WHERE d.IDScontrinoDettaglio = IDScontrinoDettaglio AND d.TimeStampCol = TimeStampCol;
END//
DELIMITER ;
