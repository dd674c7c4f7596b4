-- Stock transfers between points of sale: DocTrasfMerciTestate, DocTrasfMerciRighe.

CREATE TABLE DocTrasfMerciTestata (
  IDDocTrasfMerciTestata BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  IDPVSorg INT NOT NULL DEFAULT -1,
  IDPVDest INT NOT NULL DEFAULT -1,
  CodStato SMALLINT NOT NULL DEFAULT 1,
  Numero INT NOT NULL DEFAULT 0,
  Suffisso VARCHAR(10) NOT NULL DEFAULT '',
  Data DATE NOT NULL,
  Imponibile DECIMAL(19,4) NOT NULL DEFAULT 0,
  Imposta DECIMAL(19,4) NOT NULL DEFAULT 0,
  NumColli INT NOT NULL DEFAULT 0,
  FLIsDocRif TINYINT(1) NOT NULL DEFAULT 0,
  FLEsportato TINYINT(1) NOT NULL DEFAULT 0,
  Nota TEXT NULL,
  TimeStampCol BINARY(8) NULL,
  KEY ixDocTrasfMerciTestataNumero (IDPVSorg, Numero, Data)
);

CREATE TABLE DocTrasfMerciRighe (
  IDDocTrasfMerciTestata BIGINT NOT NULL,
  NumRiga INT NOT NULL,
  CodTipo SMALLINT NOT NULL DEFAULT 1,
  IDArt INT NOT NULL DEFAULT -1,
  IDLotto BIGINT NOT NULL DEFAULT -1,
  CodArt VARCHAR(30) NOT NULL DEFAULT '',
  Descrizione VARCHAR(100) NOT NULL DEFAULT '',
  AliquotaIVA DECIMAL(9,4) NOT NULL DEFAULT 0,
  Costo DECIMAL(19,4) NOT NULL DEFAULT 0,
  IDUnitaMisura INT NOT NULL DEFAULT -1,
  Quantita INT NOT NULL DEFAULT 0,
  QtaMisura DECIMAL(19,3) NOT NULL DEFAULT 0,
  IDDocVendTestataRif BIGINT NOT NULL DEFAULT -1,
  NumRigaRif INT NOT NULL DEFAULT -1,
  Nota TEXT NULL,
  TimeStampCol BINARY(8) NULL,
  PRIMARY KEY (IDDocTrasfMerciTestata, NumRiga),
  CONSTRAINT fkDocTrasfMerciRigheTestata FOREIGN KEY (IDDocTrasfMerciTestata)
    REFERENCES DocTrasfMerciTestata (IDDocTrasfMerciTestata) ON DELETE CASCADE
);

CREATE TRIGGER trgDocTrasfMerciTestata_Ins BEFORE INSERT ON DocTrasfMerciTestata FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();
CREATE TRIGGER trgDocTrasfMerciTestata_Upd BEFORE UPDATE ON DocTrasfMerciTestata FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();
CREATE TRIGGER trgDocTrasfMerciRighe_Ins BEFORE INSERT ON DocTrasfMerciRighe FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();
CREATE TRIGGER trgDocTrasfMerciRighe_Upd BEFORE UPDATE ON DocTrasfMerciRighe FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();

CREATE VIEW viewDocTrasfMerciTestata AS
SELECT t.*,
  IFNULL(ps.Codice, '') AS CodPVSorg, IFNULL(ps.Descrizione, '') AS DescrPVSorg,
  IFNULL(pd.Codice, '') AS CodPVDest, IFNULL(pd.Descrizione, '') AS DescrPVDest,
  CASE t.CodStato WHEN 1 THEN 'Verificato' WHEN 999 THEN 'Da verificare' ELSE '' END AS DescrStato
FROM DocTrasfMerciTestata t
LEFT JOIN PuntiVendita ps ON ps.IDPV = t.IDPVSorg
LEFT JOIN PuntiVendita pd ON pd.IDPV = t.IDPVDest;

-- Imponibile is the measured quantity (or, without one, the pieces) times the cost.
CREATE VIEW viewDocTrasfMerciRighe AS
SELECT r.*,
  CAST((CASE WHEN r.QtaMisura = 0 THEN r.Quantita ELSE r.QtaMisura END) * r.Costo AS DECIMAL(19,4)) AS Imponibile,
  CAST((CASE WHEN r.QtaMisura = 0 THEN r.Quantita ELSE r.QtaMisura END) * r.Costo * r.AliquotaIVA / 100
       AS DECIMAL(19,4)) AS Imposta,
  IFNULL(u.Sigla, '') AS SiglaUnitaMisura, a.FLAbilitaGestLotti,
  IFNULL(l.Lotto, '') AS Lotto, IFNULL(l.CodTipo, 0) AS CodTipoLotto,
  IFNULL(l.DataLotto, DATE '1900-01-01') AS DataLotto, IFNULL(l.DataScadenza, DATE '1900-01-01') AS DataScadenzaLotto
FROM DocTrasfMerciRighe r
LEFT JOIN UnitaMisura u ON u.IDUnitaMisura = r.IDUnitaMisura
LEFT JOIN Articoli a ON a.IDArt = r.IDArt
LEFT JOIN ArticoloStoricoLotti l ON l.IDLotto = r.IDLotto;

DELIMITER //
-- Numero -1 takes the next number of the source PV and suffix in the year of Data.
CREATE PROCEDURE uspInsDocTrasfMerciTestata(IN IDPVSorg INT, IN IDPVDest INT, IN CodStato SMALLINT, IN Numero INT,
  IN Suffisso VARCHAR(10), IN Data DATE, IN Imponibile DECIMAL(19,4), IN Imposta DECIMAL(19,4), IN NumColli INT,
  IN FLIsDocRif TINYINT(1), IN Nota TEXT, INOUT TimeStampCol BINARY(8), INOUT IDDocTrasfMerciTestata BIGINT)
BEGIN
  DECLARE NewNumero INT DEFAULT IFNULL(Numero, -1);
  IF NewNumero = -1 THEN
    SELECT IFNULL(MAX(t.Numero), 0) + 1 INTO NewNumero FROM DocTrasfMerciTestata t
    WHERE t.IDPVSorg = IDPVSorg AND t.Suffisso = IFNULL(Suffisso, '') AND YEAR(t.Data) = YEAR(Data);
  END IF;
  INSERT INTO DocTrasfMerciTestata (IDPVSorg, IDPVDest, CodStato, Numero, Suffisso, Data, Imponibile, Imposta,
                                    NumColli, FLIsDocRif, Nota)
  VALUES (IDPVSorg, IDPVDest, CodStato, NewNumero, IFNULL(Suffisso, ''), Data, Imponibile, Imposta, NumColli,
          IFNULL(FLIsDocRif, 0), Nota);
  SET IDDocTrasfMerciTestata = LAST_INSERT_ID();
  SELECT t.TimeStampCol INTO TimeStampCol FROM DocTrasfMerciTestata t
  WHERE t.IDDocTrasfMerciTestata = IDDocTrasfMerciTestata;
END//

CREATE PROCEDURE uspUpdDocTrasfMerciTestata(IN IDDocTrasfMerciTestata BIGINT, IN IDPVSorg INT, IN IDPVDest INT,
  IN CodStato SMALLINT, IN Numero INT, IN Suffisso VARCHAR(10), IN Data DATE, IN Imponibile DECIMAL(19,4),
  IN Imposta DECIMAL(19,4), IN NumColli INT, IN FLIsDocRif TINYINT(1), IN Nota TEXT,
  IN OriginalTimeStampCol BINARY(8), INOUT TimeStampCol BINARY(8))
BEGIN
  IF NOT EXISTS (SELECT 1 FROM DocTrasfMerciTestata t WHERE t.IDDocTrasfMerciTestata = IDDocTrasfMerciTestata
                 AND t.TimeStampCol = OriginalTimeStampCol) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocTrasfMerciTestata: record changed or deleted by another user';
  END IF;
  UPDATE DocTrasfMerciTestata t SET t.IDPVSorg = IDPVSorg, t.IDPVDest = IDPVDest, t.CodStato = CodStato,
    t.Numero = Numero, t.Suffisso = IFNULL(Suffisso, ''), t.Data = Data, t.Imponibile = Imponibile,
    t.Imposta = Imposta, t.NumColli = NumColli, t.FLIsDocRif = IFNULL(FLIsDocRif, 0), t.Nota = Nota
  WHERE t.IDDocTrasfMerciTestata = IDDocTrasfMerciTestata;
  SELECT t.TimeStampCol INTO TimeStampCol FROM DocTrasfMerciTestata t
  WHERE t.IDDocTrasfMerciTestata = IDDocTrasfMerciTestata;
END//

-- The rows go with the header (foreign key ON DELETE CASCADE).
CREATE PROCEDURE uspDelDocTrasfMerciTestata(IN IDDocTrasfMerciTestata BIGINT, IN TimeStampCol BINARY(8))
BEGIN
  DELETE t FROM DocTrasfMerciTestata t
  WHERE t.IDDocTrasfMerciTestata = IDDocTrasfMerciTestata AND t.TimeStampCol = TimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocTrasfMerciTestata: record changed or deleted by another user';
  END IF;
END//

CREATE PROCEDURE uspInsDocTrasfMerciRighe(IN IDDocTrasfMerciTestata BIGINT, IN NumRiga INT, IN CodTipo SMALLINT,
  IN IDArt INT, IN IDLotto BIGINT, IN CodArt VARCHAR(30), IN Descrizione VARCHAR(100), IN AliquotaIVA DECIMAL(9,4),
  IN Costo DECIMAL(19,4), IN IDUnitaMisura INT, IN Quantita INT, IN QtaMisura DECIMAL(19,3),
  IN IDDocVendTestataRif BIGINT, IN NumRigaRif INT, IN Nota TEXT, INOUT TimeStampCol BINARY(8))
BEGIN
  INSERT INTO DocTrasfMerciRighe (IDDocTrasfMerciTestata, NumRiga, CodTipo, IDArt, IDLotto, CodArt, Descrizione,
    AliquotaIVA, Costo, IDUnitaMisura, Quantita, QtaMisura, IDDocVendTestataRif, NumRigaRif, Nota)
  VALUES (IDDocTrasfMerciTestata, NumRiga, CodTipo, IDArt, IDLotto, IFNULL(CodArt, ''), IFNULL(Descrizione, ''),
    AliquotaIVA, Costo, IDUnitaMisura, Quantita, QtaMisura, IDDocVendTestataRif, NumRigaRif, Nota);
  SELECT r.TimeStampCol INTO TimeStampCol FROM DocTrasfMerciRighe r
  WHERE r.IDDocTrasfMerciTestata = IDDocTrasfMerciTestata AND r.NumRiga = NumRiga;
END//

CREATE PROCEDURE uspUpdDocTrasfMerciRighe(IN IDDocTrasfMerciTestata BIGINT, IN NumRiga INT, IN CodTipo SMALLINT,
  IN IDArt INT, IN IDLotto BIGINT, IN CodArt VARCHAR(30), IN Descrizione VARCHAR(100), IN AliquotaIVA DECIMAL(9,4),
  IN Costo DECIMAL(19,4), IN IDUnitaMisura INT, IN Quantita INT, IN QtaMisura DECIMAL(19,3),
  IN IDDocVendTestataRif BIGINT, IN NumRigaRif INT, IN Nota TEXT, IN OriginalTimeStampCol BINARY(8),
  INOUT TimeStampCol BINARY(8))
BEGIN
  IF NOT EXISTS (SELECT 1 FROM DocTrasfMerciRighe r WHERE r.IDDocTrasfMerciTestata = IDDocTrasfMerciTestata
                 AND r.NumRiga = NumRiga AND r.TimeStampCol = OriginalTimeStampCol) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocTrasfMerciRighe: record changed or deleted by another user';
  END IF;
  UPDATE DocTrasfMerciRighe r SET r.CodTipo = CodTipo, r.IDArt = IDArt, r.IDLotto = IDLotto,
    r.CodArt = IFNULL(CodArt, ''), r.Descrizione = IFNULL(Descrizione, ''), r.AliquotaIVA = AliquotaIVA,
    r.Costo = Costo, r.IDUnitaMisura = IDUnitaMisura, r.Quantita = Quantita, r.QtaMisura = QtaMisura,
    r.IDDocVendTestataRif = IDDocVendTestataRif, r.NumRigaRif = NumRigaRif, r.Nota = Nota
  WHERE r.IDDocTrasfMerciTestata = IDDocTrasfMerciTestata AND r.NumRiga = NumRiga;
  SELECT r.TimeStampCol INTO TimeStampCol FROM DocTrasfMerciRighe r
  WHERE r.IDDocTrasfMerciTestata = IDDocTrasfMerciTestata AND r.NumRiga = NumRiga;
END//

CREATE PROCEDURE uspDelDocTrasfMerciRighe(IN IDDocTrasfMerciTestata BIGINT, IN NumRiga INT, IN TimeStampCol BINARY(8))
BEGIN
  DELETE r FROM DocTrasfMerciRighe r
  WHERE r.IDDocTrasfMerciTestata = IDDocTrasfMerciTestata AND r.NumRiga = NumRiga AND r.TimeStampCol = TimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocTrasfMerciRighe: record changed or deleted by another user';
  END IF;
END//
DELIMITER ;
