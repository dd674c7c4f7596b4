-- Production documents with bills of materials: DocProdTestate, DocProdRighe,
-- DocProdRigaDistintaBaseComponenti.

-- Master data only production needs.
CREATE TABLE RepartiProd (
  IDRepProd INT NOT NULL PRIMARY KEY,
  Codice VARCHAR(20) NOT NULL DEFAULT '',
  Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE MagazziniProd (
  IDMagProd INT NOT NULL PRIMARY KEY,
  Codice VARCHAR(20) NOT NULL DEFAULT '',
  Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE OperatoriProd (
  IDOperatoreProd INT NOT NULL PRIMARY KEY,
  Codice VARCHAR(20) NOT NULL DEFAULT '',
  Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

-- BOM components. Quantities of a component are given in IDUnitaMisura; its costs are kept per
-- thousandth of the reference unit IDUnitaMisuraRif, one IDUnitaMisura being CoefConvUMRif of it.
CREATE TABLE ComponentiDistintaBase (
  IDCompDistintaBase INT NOT NULL PRIMARY KEY,
  Codice VARCHAR(30) NOT NULL DEFAULT '',
  Descrizione VARCHAR(100) NOT NULL DEFAULT '',
  CodTipo SMALLINT NOT NULL DEFAULT 1,
  CodTipoUtilizzo SMALLINT NOT NULL DEFAULT 0,
  IDUnitaMisura INT NOT NULL DEFAULT -1,
  IDUnitaMisuraRif INT NOT NULL DEFAULT -1,
  CoefConvUMRif DECIMAL(19,6) NOT NULL DEFAULT 1
);

-- Unit cost of a component per department and warehouse, valid from a date.
CREATE TABLE ComponentiDistintaBaseCosti (
  IDCompDistintaBase INT NOT NULL,
  IDRepProd INT NOT NULL,
  IDMagProd INT NOT NULL,
  DataInizioValidita DATE NOT NULL,
  CostoUnitario DECIMAL(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (IDCompDistintaBase, IDRepProd, IDMagProd, DataInizioValidita)
);

-- Documents.
CREATE TABLE DocProdTestata (
  IDDocProdTestata BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  IDPV INT NOT NULL DEFAULT -1,
  IDRepProd INT NOT NULL DEFAULT -1,
  IDMagProd INT NOT NULL DEFAULT -1,
  IDOperatoreProd INT NOT NULL DEFAULT -1,
  CodTipo SMALLINT NOT NULL DEFAULT 1,
  CodStato SMALLINT NOT NULL DEFAULT 1,
  Numero VARCHAR(30) NOT NULL DEFAULT '',
  Data DATE NOT NULL,
  Imponibile DECIMAL(19,4) NOT NULL DEFAULT 0,
  Imposta DECIMAL(19,4) NOT NULL DEFAULT 0,
  Nota TEXT NULL,
  TimeStampCol BINARY(8) NULL,
  KEY ixDocProdTestataNumero (IDPV, CodTipo, Data)
);

CREATE TABLE DocProdRighe (
  IDDocProdTestata BIGINT NOT NULL,
  NumRiga INT NOT NULL,
  CodTipo SMALLINT NOT NULL DEFAULT 1,
  IDArt INT NOT NULL DEFAULT -1,
  CodArt VARCHAR(30) NOT NULL DEFAULT '',
  DescrArt VARCHAR(100) NOT NULL DEFAULT '',
  IDUnitaMisuraArt INT NOT NULL DEFAULT -1,
  QuantitaArt INT NOT NULL DEFAULT 0,
  QtaMisuraArt DECIMAL(19,3) NOT NULL DEFAULT 0,
  CostoArt DECIMAL(19,4) NOT NULL DEFAULT 0,
  AliquotaIVA DECIMAL(9,4) NOT NULL DEFAULT 0,
  Imponibile DECIMAL(19,4) NOT NULL DEFAULT 0,
  Imposta DECIMAL(19,4) NOT NULL DEFAULT 0,
  IDArtDistintaBase INT NOT NULL DEFAULT -1,
  TempoOperatore INT NOT NULL DEFAULT 0,
  IDCompDistintaBase INT NOT NULL DEFAULT -1,
  CodCompDistintaBase VARCHAR(30) NOT NULL DEFAULT '',
  DescrCompDistintaBase VARCHAR(100) NOT NULL DEFAULT '',
  IDUnitaMisuraCompDistinaBase INT NOT NULL DEFAULT -1,
  QuantitaCompDistintaBase DECIMAL(19,4) NOT NULL DEFAULT 0,
  Nota TEXT NULL,
  TimeStampCol BINARY(8) NULL,
  PRIMARY KEY (IDDocProdTestata, NumRiga),
  CONSTRAINT fkDocProdRigheTestata FOREIGN KEY (IDDocProdTestata)
    REFERENCES DocProdTestata (IDDocProdTestata) ON DELETE CASCADE
);

CREATE TABLE DocProdRiga_DistintaBaseComp (
  IDDocProdTestata BIGINT NOT NULL,
  NumRiga INT NOT NULL,
  IDCompDistintaBase INT NOT NULL,
  NumRigaDistintaBase INT NOT NULL,
  DescrCompDistintaBase VARCHAR(100) NOT NULL DEFAULT '',
  CodTipoCompDistintaBase SMALLINT NOT NULL DEFAULT 1,
  IDUnitaMisuraCompDistintaBase INT NOT NULL DEFAULT -1,
  QuantitaCompDistintaBase DECIMAL(19,4) NOT NULL DEFAULT 0,
  PercScartoCompDistintaBase DECIMAL(9,4) NOT NULL DEFAULT 0,
  CostoUnitarioCompDistintaBase DECIMAL(18,6) NOT NULL DEFAULT 0,
  CostoCompDistintaBase DECIMAL(19,4) NOT NULL DEFAULT 0,
  FLFissoCompDistintaBase TINYINT(1) NOT NULL DEFAULT 0,
  IDUnitaMisura INT NOT NULL DEFAULT -1,
  QtaCalcolataCompDistintaBase DECIMAL(19,4) NOT NULL DEFAULT 0,
  Quantita DECIMAL(19,4) NOT NULL DEFAULT 0,
  QtaLordaScarto DECIMAL(19,4) NOT NULL DEFAULT 0,
  Costo DECIMAL(19,4) NOT NULL DEFAULT 0,
  Nota TEXT NULL,
  TimeStampCol BINARY(8) NULL,
  PRIMARY KEY (IDDocProdTestata, NumRiga, IDCompDistintaBase, NumRigaDistintaBase),
  CONSTRAINT fkDocProdRigaCompRiga FOREIGN KEY (IDDocProdTestata, NumRiga)
    REFERENCES DocProdRighe (IDDocProdTestata, NumRiga) ON DELETE CASCADE
);

CREATE TRIGGER trgDocProdTestata_Ins BEFORE INSERT ON DocProdTestata FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();
CREATE TRIGGER trgDocProdTestata_Upd BEFORE UPDATE ON DocProdTestata FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();
CREATE TRIGGER trgDocProdRighe_Ins BEFORE INSERT ON DocProdRighe FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();
CREATE TRIGGER trgDocProdRighe_Upd BEFORE UPDATE ON DocProdRighe FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();
CREATE TRIGGER trgDocProdRiga_DistintaBaseComp_Ins BEFORE INSERT ON DocProdRiga_DistintaBaseComp FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();
CREATE TRIGGER trgDocProdRiga_DistintaBaseComp_Upd BEFORE UPDATE ON DocProdRiga_DistintaBaseComp FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();

-- Views.
CREATE VIEW viewDocProdTestata AS
SELECT t.*,
  IFNULL(pv.Codice, '') AS CodPV, IFNULL(pv.Descrizione, '') AS DescrPV,
  IFNULL(pv.RagioneSociale, '') AS RagioneSocialePV, IFNULL(pv.PartitaIVA, '') AS PartitaIVAPV,
  IFNULL(pv.CodiceFiscale, '') AS CodiceFiscalePV, IFNULL(pv.Indirizzo, '') AS IndirizzoPV,
  IFNULL(pv.Localita, '') AS LocalitaPV, IFNULL(pv.Indirizzo, '') AS IndirizzoPVSede,
  IFNULL(pv.Localita, '') AS LocalitaPVSede,
  CASE t.CodTipo WHEN 1 THEN 'Uscita magazzino - carico materie prime'
                 WHEN 2 THEN 'Entrata magazzino - scarico materie prime' ELSE '' END AS DescrTipo,
  CASE t.CodStato WHEN 1 THEN 'Verificato' WHEN 999 THEN 'Da verificare' ELSE '' END AS DescrStato,
  IFNULL(rp.Descrizione, '') AS DescrRepProd, IFNULL(mp.Descrizione, '') AS DescrMagProd,
  IFNULL(op.Descrizione, '') AS DescrOperatoreProd
FROM DocProdTestata t
LEFT JOIN PuntiVendita pv ON pv.IDPV = t.IDPV
LEFT JOIN RepartiProd rp ON rp.IDRepProd = t.IDRepProd
LEFT JOIN MagazziniProd mp ON mp.IDMagProd = t.IDMagProd
LEFT JOIN OperatoriProd op ON op.IDOperatoreProd = t.IDOperatoreProd;

CREATE VIEW viewDocProdRighe AS
SELECT r.*,
  IFNULL(ab.CodArt, '') AS CodArtDistintaBase,
  IFNULL(CONCAT(ab.CodArt, ' - ', ab.Descrizione), '') AS DescrEstesaArtDistintaBase,
  IFNULL(ua.Sigla, '') AS SiglaUMArt, IFNULL(uc.Sigla, '') AS SiglaUMCompDistintaBase,
  t.CodTipo AS CodTipoTestata,
  IFNULL(c.CodTipoUtilizzo, 0) AS CodTipoUtilizoCompDistintaBase
FROM DocProdRighe r
JOIN DocProdTestata t ON t.IDDocProdTestata = r.IDDocProdTestata
LEFT JOIN Articoli ab ON ab.IDArt = r.IDArtDistintaBase
LEFT JOIN UnitaMisura ua ON ua.IDUnitaMisura = r.IDUnitaMisuraArt
LEFT JOIN UnitaMisura uc ON uc.IDUnitaMisura = r.IDUnitaMisuraCompDistinaBase
LEFT JOIN ComponentiDistintaBase c ON c.IDCompDistintaBase = r.IDCompDistintaBase;

CREATE VIEW viewDocProdRiga_DistintaBaseComp AS
SELECT d.*,
  CASE d.CodTipoCompDistintaBase WHEN 1 THEN 'Articolo' ELSE '' END AS DescrTipoCompDistintaBase,
  IFNULL(uc.Sigla, '') AS SiglaUMCompDistintaBase, IFNULL(ur.Sigla, '') AS SiglaUMRifCompDistintaBase,
  IFNULL(c.CoefConvUMRif, 1) AS CoefConvUMRifCompDistintaBase, IFNULL(u.Sigla, '') AS SiglaUM
FROM DocProdRiga_DistintaBaseComp d
LEFT JOIN ComponentiDistintaBase c ON c.IDCompDistintaBase = d.IDCompDistintaBase
LEFT JOIN UnitaMisura uc ON uc.IDUnitaMisura = d.IDUnitaMisuraCompDistintaBase
LEFT JOIN UnitaMisura ur ON ur.IDUnitaMisura = c.IDUnitaMisuraRif
LEFT JOIN UnitaMisura u ON u.IDUnitaMisura = d.IDUnitaMisura;

DELIMITER //
-- Unit cost (per thousandth of the reference unit) valid at Data in that department and warehouse; 0 when none.
CREATE FUNCTION ufnComputeCostoUnitarioCompDistintaBase(Data DATE, IDRepProd INT, IDMagProd INT, IDCompDistintaBase INT)
RETURNS DECIMAL(18,6) NOT DETERMINISTIC READS SQL DATA
BEGIN
  RETURN IFNULL((SELECT k.CostoUnitario FROM ComponentiDistintaBaseCosti k
                 WHERE k.IDCompDistintaBase = IDCompDistintaBase AND k.IDRepProd = IDRepProd
                   AND k.IDMagProd = IDMagProd AND k.DataInizioValidita <= Data
                 ORDER BY k.DataInizioValidita DESC LIMIT 1), 0);
END//

-- Cost of Quantita of a component given in unit IDUMCompDistintaBase; 0 when no cost is found.
CREATE FUNCTION ufnComputeCostoCompDistintaBase(Data DATE, IDRepProd INT, IDMagProd INT, IDCompDistintaBase INT,
                                                IDUMCompDistintaBase INT, Quantita DECIMAL(18,4))
RETURNS DECIMAL(19,4) NOT DETERMINISTIC READS SQL DATA
BEGIN
  DECLARE Coef DECIMAL(19,6) DEFAULT IFNULL((
    SELECT CASE WHEN c.IDUnitaMisuraRif <> IDUMCompDistintaBase AND c.IDUnitaMisura = IDUMCompDistintaBase
                THEN c.CoefConvUMRif ELSE 1 END
    FROM ComponentiDistintaBase c WHERE c.IDCompDistintaBase = IDCompDistintaBase), 1);
  RETURN ROUND(ufnComputeCostoUnitarioCompDistintaBase(Data, IDRepProd, IDMagProd, IDCompDistintaBase)
               * IFNULL(Quantita, 0) * 1000 * Coef, 4);
END//

-- Headers. Numero '-1': the next number of the point of sale, type and year; any other Numero, a blank one
-- included, is stored as it came.
CREATE PROCEDURE uspInsDocProdTestata(IN IDPV INT, IN IDRepProd INT, IN IDMagProd INT, IN IDOperatoreProd INT,
  IN CodTipo SMALLINT, IN CodStato SMALLINT, IN Numero VARCHAR(30), IN Data DATE, IN Imponibile DECIMAL(19,4),
  IN Imposta DECIMAL(19,4), IN Nota TEXT, INOUT TimeStampCol BINARY(8), INOUT IDDocProdTestata BIGINT)
BEGIN
  DECLARE NewNumero VARCHAR(30) DEFAULT IFNULL(Numero, '');
  IF TRIM(NewNumero) = '-1' THEN
    SELECT CAST(IFNULL(MAX(CAST(t.Numero AS UNSIGNED)), 0) + 1 AS CHAR) INTO NewNumero
    FROM DocProdTestata t
    WHERE t.IDPV = IDPV AND t.CodTipo = CodTipo AND YEAR(t.Data) = YEAR(Data) AND t.Numero REGEXP '^[0-9]+$';
  END IF;
  INSERT INTO DocProdTestata (IDPV, IDRepProd, IDMagProd, IDOperatoreProd, CodTipo, CodStato, Numero, Data,
                              Imponibile, Imposta, Nota)
  VALUES (IDPV, IDRepProd, IDMagProd, IDOperatoreProd, CodTipo, CodStato, NewNumero, Data, Imponibile, Imposta, Nota);
  SET IDDocProdTestata = LAST_INSERT_ID();
  SELECT t.TimeStampCol INTO TimeStampCol FROM DocProdTestata t WHERE t.IDDocProdTestata = IDDocProdTestata;
END//

CREATE PROCEDURE uspUpdDocProdTestata(IN IDDocProdTestata BIGINT, IN IDPV INT, IN IDRepProd INT, IN IDMagProd INT,
  IN IDOperatoreProd INT, IN CodTipo SMALLINT, IN CodStato SMALLINT, IN Numero VARCHAR(30), IN Data DATE,
  IN Imponibile DECIMAL(19,4), IN Imposta DECIMAL(19,4), IN Nota TEXT, IN OriginalTimeStampCol BINARY(8),
  INOUT TimeStampCol BINARY(8))
BEGIN
  IF NOT EXISTS (SELECT 1 FROM DocProdTestata t
                 WHERE t.IDDocProdTestata = IDDocProdTestata AND t.TimeStampCol = OriginalTimeStampCol) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocProdTestata: record changed or deleted by another user';
  END IF;
  UPDATE DocProdTestata t SET t.IDPV = IDPV, t.IDRepProd = IDRepProd, t.IDMagProd = IDMagProd,
    t.IDOperatoreProd = IDOperatoreProd, t.CodTipo = CodTipo, t.CodStato = CodStato, t.Numero = Numero,
    t.Data = Data, t.Imponibile = Imponibile, t.Imposta = Imposta, t.Nota = Nota
  WHERE t.IDDocProdTestata = IDDocProdTestata;
  SELECT t.TimeStampCol INTO TimeStampCol FROM DocProdTestata t WHERE t.IDDocProdTestata = IDDocProdTestata;
END//

CREATE PROCEDURE uspDelDocProdTestata(IN IDDocProdTestata BIGINT, IN TimeStampCol BINARY(8))
BEGIN
  DELETE t FROM DocProdTestata t WHERE t.IDDocProdTestata = IDDocProdTestata AND t.TimeStampCol = TimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocProdTestata: record changed or deleted by another user';
  END IF;
END//

-- Rows. The update names its component ID parameter IDCompDistinaBase, as DocProdRighe.UpdItem passes it.
CREATE PROCEDURE uspInsDocProdRighe(IN IDDocProdTestata BIGINT, IN NumRiga INT, IN CodTipo SMALLINT, IN IDArt INT,
  IN CodArt VARCHAR(30), IN DescrArt VARCHAR(100), IN IDUnitaMisuraArt INT, IN QuantitaArt INT,
  IN QtaMisuraArt DECIMAL(19,3), IN CostoArt DECIMAL(19,4), IN AliquotaIVA DECIMAL(9,4), IN Imponibile DECIMAL(19,4),
  IN Imposta DECIMAL(19,4), IN IDArtDistintaBase INT, IN TempoOperatore INT, IN IDCompDistintaBase INT,
  IN CodCompDistintaBase VARCHAR(30), IN DescrCompDistintaBase VARCHAR(100), IN IDUnitaMisuraCompDistinaBase INT,
  IN QuantitaCompDistintaBase DECIMAL(19,4), IN Nota TEXT, INOUT TimeStampCol BINARY(8))
BEGIN
  INSERT INTO DocProdRighe (IDDocProdTestata, NumRiga, CodTipo, IDArt, CodArt, DescrArt, IDUnitaMisuraArt, QuantitaArt,
    QtaMisuraArt, CostoArt, AliquotaIVA, Imponibile, Imposta, IDArtDistintaBase, TempoOperatore, IDCompDistintaBase,
    CodCompDistintaBase, DescrCompDistintaBase, IDUnitaMisuraCompDistinaBase, QuantitaCompDistintaBase, Nota)
  VALUES (IDDocProdTestata, NumRiga, CodTipo, IDArt, IFNULL(CodArt, ''), IFNULL(DescrArt, ''), IDUnitaMisuraArt,
    QuantitaArt, QtaMisuraArt, CostoArt, AliquotaIVA, Imponibile, Imposta, IDArtDistintaBase, TempoOperatore,
    IDCompDistintaBase, IFNULL(CodCompDistintaBase, ''), IFNULL(DescrCompDistintaBase, ''),
    IDUnitaMisuraCompDistinaBase, QuantitaCompDistintaBase, Nota);
  SELECT r.TimeStampCol INTO TimeStampCol FROM DocProdRighe r
  WHERE r.IDDocProdTestata = IDDocProdTestata AND r.NumRiga = NumRiga;
END//

CREATE PROCEDURE uspUpdDocProdRighe(IN IDDocProdTestata BIGINT, IN NumRiga INT, IN CodTipo SMALLINT, IN IDArt INT,
  IN CodArt VARCHAR(30), IN DescrArt VARCHAR(100), IN IDUnitaMisuraArt INT, IN QuantitaArt INT,
  IN QtaMisuraArt DECIMAL(19,3), IN CostoArt DECIMAL(19,4), IN AliquotaIVA DECIMAL(9,4), IN Imponibile DECIMAL(19,4),
  IN Imposta DECIMAL(19,4), IN IDArtDistintaBase INT, IN TempoOperatore INT, IN IDCompDistinaBase INT,
  IN CodCompDistintaBase VARCHAR(30), IN DescrCompDistintaBase VARCHAR(100), IN IDUnitaMisuraCompDistinaBase INT,
  IN QuantitaCompDistintaBase DECIMAL(19,4), IN Nota TEXT, IN OriginalTimeStampCol BINARY(8),
  INOUT TimeStampCol BINARY(8))
BEGIN
  IF NOT EXISTS (SELECT 1 FROM DocProdRighe r WHERE r.IDDocProdTestata = IDDocProdTestata AND r.NumRiga = NumRiga
                 AND r.TimeStampCol = OriginalTimeStampCol) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocProdRighe: record changed or deleted by another user';
  END IF;
  UPDATE DocProdRighe r SET r.CodTipo = CodTipo, r.IDArt = IDArt, r.CodArt = IFNULL(CodArt, ''),
    r.DescrArt = IFNULL(DescrArt, ''), r.IDUnitaMisuraArt = IDUnitaMisuraArt, r.QuantitaArt = QuantitaArt,
    r.QtaMisuraArt = QtaMisuraArt, r.CostoArt = CostoArt, r.AliquotaIVA = AliquotaIVA, r.Imponibile = Imponibile,
    r.Imposta = Imposta, r.IDArtDistintaBase = IDArtDistintaBase, r.TempoOperatore = TempoOperatore,
    r.IDCompDistintaBase = IDCompDistinaBase, r.CodCompDistintaBase = IFNULL(CodCompDistintaBase, ''),
    r.DescrCompDistintaBase = IFNULL(DescrCompDistintaBase, ''),
    r.IDUnitaMisuraCompDistinaBase = IDUnitaMisuraCompDistinaBase,
    r.QuantitaCompDistintaBase = QuantitaCompDistintaBase, r.Nota = Nota
  WHERE r.IDDocProdTestata = IDDocProdTestata AND r.NumRiga = NumRiga;
  SELECT r.TimeStampCol INTO TimeStampCol FROM DocProdRighe r
  WHERE r.IDDocProdTestata = IDDocProdTestata AND r.NumRiga = NumRiga;
END//

-- The row's components go with it (foreign key ON DELETE CASCADE).
CREATE PROCEDURE uspDelDocProdRighe(IN IDDocProdTestata BIGINT, IN NumRiga INT, IN TimeStampCol BINARY(8))
BEGIN
  DELETE r FROM DocProdRighe r
  WHERE r.IDDocProdTestata = IDDocProdTestata AND r.NumRiga = NumRiga AND r.TimeStampCol = TimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocProdRighe: record changed or deleted by another user';
  END IF;
END//

CREATE PROCEDURE uspInsDocProdRigaDistintaBaseComp(IN IDDocProdTestata BIGINT, IN NumRiga INT,
  IN IDCompDistintaBase INT, IN NumRigaDistintaBase INT, IN DescrCompDistintaBase VARCHAR(100),
  IN CodTipoCompDistintaBase SMALLINT, IN IDUnitaMisuraCompDistintaBase INT, IN QuantitaCompDistintaBase DECIMAL(19,4),
  IN PercScartoCompDistintaBase DECIMAL(9,4), IN CostoUnitarioCompDistintaBase DECIMAL(18,6),
  IN CostoCompDistintaBase DECIMAL(19,4), IN FLFissoCompDistintaBase TINYINT(1), IN IDUnitaMisura INT,
  IN QtaCalcolataCompDistintaBase DECIMAL(19,4), IN Quantita DECIMAL(19,4), IN QtaLordaScarto DECIMAL(19,4),
  IN Costo DECIMAL(19,4), IN Nota TEXT, INOUT TimeStampCol BINARY(8))
BEGIN
  INSERT INTO DocProdRiga_DistintaBaseComp (IDDocProdTestata, NumRiga, IDCompDistintaBase, NumRigaDistintaBase,
    DescrCompDistintaBase, CodTipoCompDistintaBase, IDUnitaMisuraCompDistintaBase, QuantitaCompDistintaBase,
    PercScartoCompDistintaBase, CostoUnitarioCompDistintaBase, CostoCompDistintaBase, FLFissoCompDistintaBase,
    IDUnitaMisura, QtaCalcolataCompDistintaBase, Quantita, QtaLordaScarto, Costo, Nota)
  VALUES (IDDocProdTestata, NumRiga, IDCompDistintaBase, NumRigaDistintaBase, IFNULL(DescrCompDistintaBase, ''),
    CodTipoCompDistintaBase, IDUnitaMisuraCompDistintaBase, QuantitaCompDistintaBase, PercScartoCompDistintaBase,
    CostoUnitarioCompDistintaBase, CostoCompDistintaBase, FLFissoCompDistintaBase, IDUnitaMisura,
    QtaCalcolataCompDistintaBase, Quantita, QtaLordaScarto, Costo, Nota);
  SELECT d.TimeStampCol INTO TimeStampCol FROM DocProdRiga_DistintaBaseComp d
  WHERE d.IDDocProdTestata = IDDocProdTestata AND d.NumRiga = NumRiga AND d.IDCompDistintaBase = IDCompDistintaBase
    AND d.NumRigaDistintaBase = NumRigaDistintaBase;
END//
DELIMITER ;
