-- Reinvoice documents: DocRifatTestata (headers), DocRifatRighe (rows), DocRifatRiepilogoIVA (VAT summary).
-- Rows and VAT summary rows go with their header (ON DELETE CASCADE). IDDocRifatTestataRif holds the ID of
-- a DocRifatTestata, or that of a DocAcqTestata (db/10_acq.sql) plus 999000000000000000.

CREATE TABLE DocRifatTestata (
  IDDocRifatTestata BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  IDPV INT NOT NULL DEFAULT -1,
  IDFornitore INT NOT NULL DEFAULT -1,
  IDClienteFatt INT NOT NULL DEFAULT -1,
  IDSchemaPagClienteFatt INT NOT NULL DEFAULT -1,
  FatturaPA_CodStatoTrasm SMALLINT NOT NULL DEFAULT 997,
  FatturaPA_NoteTrasm TEXT NOT NULL DEFAULT '',
  FatturaPA_ProgressivoInvio VARCHAR(20) NOT NULL DEFAULT '',
  FatturaPA_ProgressivoPortale VARCHAR(20) NOT NULL DEFAULT '',
  FatturaPA_IdentificativoSDI VARCHAR(50) NOT NULL DEFAULT '',
  CodTipo SMALLINT NOT NULL DEFAULT 0,
  Numero VARCHAR(20) NULL,
  Suffisso VARCHAR(10) NULL,
  Data DATETIME(3) NOT NULL DEFAULT '1900-01-01',
  SubTotCostoAggVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  SubTotCostoAggPerc DECIMAL(9,4) NOT NULL DEFAULT 0,
  SubTotScontoVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  SubTotScontoPerc DECIMAL(9,4) NOT NULL DEFAULT 0,
  ValCostiScontiSubTot DECIMAL(19,4) NOT NULL DEFAULT 0,
  SpeseTrasportoVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  SpeseTrasportoPerc DECIMAL(9,4) NOT NULL DEFAULT 0,
  SpeseTrasportoIVA DECIMAL(9,4) NOT NULL DEFAULT 0,
  SpeseTrasportoCodIVA VARCHAR(10) NULL,
  Imponibile DECIMAL(19,4) NOT NULL DEFAULT 0,
  Imposta DECIMAL(19,4) NOT NULL DEFAULT 0,
  FLIsDocRif TINYINT(1) NOT NULL DEFAULT 0,
  Nota TEXT NULL,
  TimeStampCol BINARY(8) NULL,
  KEY IX_DocRifatTestata_Numero (CodTipo, IDPV, Data)
);

CREATE TABLE DocRifatRighe (
  IDDocRifatTestata BIGINT NOT NULL,
  NumRiga INT NOT NULL,
  CodTipo SMALLINT NOT NULL DEFAULT 1,
  IDArt INT NOT NULL DEFAULT -1,
  Descrizione VARCHAR(255) NULL,
  IDUnitaMisura INT NOT NULL DEFAULT -1,
  CodAliquotaIVA VARCHAR(10) NULL,
  AliquotaIVA DECIMAL(9,4) NOT NULL DEFAULT 0,
  Prezzo DECIMAL(19,4) NOT NULL DEFAULT 0,
  ScontoVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  ScontoPerc VARCHAR(30) NULL,
  CostoAggVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  CostoAggPerc DECIMAL(9,4) NOT NULL DEFAULT 0,
  PrezzoNetto DECIMAL(19,4) NOT NULL DEFAULT 0,
  Quantita DECIMAL(19,4) NOT NULL DEFAULT 0,
  QtaMisura DECIMAL(19,4) NOT NULL DEFAULT 0,
  Imponibile DECIMAL(19,4) NOT NULL DEFAULT 0,
  Imposta DECIMAL(19,4) NOT NULL DEFAULT 0,
  IDDocRifatTestataRif BIGINT NOT NULL DEFAULT -1,
  NumRigaRif INT NOT NULL DEFAULT -1,
  Nota TEXT NULL,
  CodOmaggio SMALLINT NOT NULL DEFAULT 0,
  TimeStampCol BINARY(8) NULL,
  PRIMARY KEY (IDDocRifatTestata, NumRiga),
  KEY IX_DocRifatRighe_Rif (IDDocRifatTestataRif),
  CONSTRAINT FK_DocRifatRighe_Testata FOREIGN KEY (IDDocRifatTestata)
    REFERENCES DocRifatTestata (IDDocRifatTestata) ON DELETE CASCADE
);

CREATE TABLE DocRifatRiepilogoIVA (
  IDDocRifatTestata BIGINT NOT NULL,
  IDAliquotaIVA INT NOT NULL,
  Imponibile DECIMAL(19,4) NOT NULL DEFAULT 0,
  Imposta DECIMAL(19,4) NOT NULL DEFAULT 0,
  FLEsportato TINYINT(1) NOT NULL DEFAULT 0,
  TimeStampCol BINARY(8) NULL,
  PRIMARY KEY (IDDocRifatTestata, IDAliquotaIVA),
  CONSTRAINT FK_DocRifatRiepilogoIVA_Testata FOREIGN KEY (IDDocRifatTestata)
    REFERENCES DocRifatTestata (IDDocRifatTestata) ON DELETE CASCADE
);

DELIMITER //
CREATE TRIGGER trgDocRifatTestata_Ins BEFORE INSERT ON DocRifatTestata FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
CREATE TRIGGER trgDocRifatTestata_Upd BEFORE UPDATE ON DocRifatTestata FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
CREATE TRIGGER trgDocRifatRighe_Ins BEFORE INSERT ON DocRifatRighe FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
CREATE TRIGGER trgDocRifatRighe_Upd BEFORE UPDATE ON DocRifatRighe FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
CREATE TRIGGER trgDocRifatRiepilogoIVA_Ins BEFORE INSERT ON DocRifatRiepilogoIVA FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
CREATE TRIGGER trgDocRifatRiepilogoIVA_Upd BEFORE UPDATE ON DocRifatRiepilogoIVA FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
DELIMITER ;

-- Totale stays out: ItemList adds it as a DataColumn. IDsDocRif: the documents its rows reference, '|'-joined.
-- IDDocRifatTestataImport: the reinvoice document whose rows reference this one, -1 if none.
CREATE VIEW viewDocRifatTestata AS
SELECT t.*,
  pv.Codice AS CodPV, pv.Descrizione AS DescrPV,
  f.Codice AS CodFornitore, f.RagioneSociale AS DescrFornitore,
  c.RagioneSociale AS ClienteFattRagioneSociale, c.PartitaIVA AS ClienteFattPartitaIVA,
  c.CodiceFiscale AS ClienteFattCodiceFiscale, IFNULL(c.FatturaPA_CodTipo, 0) AS Cliente_FatturaPA_CodTipo,
  0 AS CodPagato,
  CASE t.CodTipo WHEN 1 THEN 'DDT' WHEN 2 THEN 'Fattura Differita' ELSE '' END AS DescrTipo,
  CASE WHEN t.FLIsDocRif = 1 THEN 'Evaso' ELSE 'Aperto' END AS DescrStato,
  (SELECT GROUP_CONCAT(DISTINCT r.IDDocRifatTestataRif ORDER BY r.IDDocRifatTestataRif SEPARATOR '|')
     FROM DocRifatRighe r
    WHERE r.IDDocRifatTestata = t.IDDocRifatTestata AND r.IDDocRifatTestataRif <> -1) AS IDsDocRif,
  CASE t.FatturaPA_CodStatoTrasm WHEN 1 THEN 'OK' WHEN 2 THEN 'Errore' WHEN 3 THEN 'Warning'
    WHEN 996 THEN 'Non trasmissibile' WHEN 997 THEN 'Non trasmessa' WHEN 998 THEN 'Trasmesso'
    WHEN 999 THEN 'Da trasmettere' ELSE '' END AS FatturaPA_DescrStatoTrasm,
  IFNULL((SELECT MIN(i.IDDocRifatTestata) FROM DocRifatRighe i
           WHERE i.IDDocRifatTestataRif = t.IDDocRifatTestata), -1) AS IDDocRifatTestataImport
FROM DocRifatTestata t
LEFT JOIN PuntiVendita pv ON pv.IDPV = t.IDPV
LEFT JOIN Fornitori f ON f.IDFornitore = t.IDFornitore
LEFT JOIN ClientiFatt c ON c.IDClienteFatt = t.IDClienteFatt;

CREATE VIEW viewDocRifatRighe AS
SELECT r.*,
  r.Imponibile + r.Imposta AS Totale,
  IFNULL(u.Sigla, '') AS SiglaUnitaMisura,
  IFNULL(u.FLImballo, 0) AS UnitaMisuraFLImballo,
  IFNULL(a.CodTipoVendArt, 1) AS CodTipoVendArt, IFNULL(a.CodArt, '') AS CodArt
FROM DocRifatRighe r
LEFT JOIN UnitaMisura u ON u.IDUnitaMisura = r.IDUnitaMisura
LEFT JOIN Articoli a ON a.IDArt = r.IDArt;

CREATE VIEW viewDocRifatRiepilogoIVA AS
SELECT s.*,
  IFNULL(a.Codice, '') AS CodAliquota,
  IFNULL(a.Aliquota, 0) AS Aliquota
FROM DocRifatRiepilogoIVA s
LEFT JOIN AliquoteIVA a ON a.IDAliquotaIVA = s.IDAliquotaIVA;

DELIMITER //

-- A FatturaDiff (CodTipo 2) that comes with Numero blank or -1 gets the next number of its point of sale,
-- year and suffix; any other Numero is kept as passed.
CREATE PROCEDURE uspInsDocRifatTestata(
  IDPV INT, IDFornitore INT, IDClienteFatt INT, IDSchemaPagClienteFatt INT, CodTipo SMALLINT,
  Numero VARCHAR(20), Suffisso VARCHAR(10), Data DATETIME(3),
  SubTotCostoAggVal DECIMAL(19,4), SubTotCostoAggPerc DECIMAL(9,4), SubTotScontoVal DECIMAL(19,4),
  SubTotScontoPerc DECIMAL(9,4), ValCostiScontiSubTot DECIMAL(19,4), SpeseTrasportoVal DECIMAL(19,4),
  SpeseTrasportoPerc DECIMAL(9,4), SpeseTrasportoIVA DECIMAL(9,4), SpeseTrasportoCodIVA VARCHAR(10),
  Imponibile DECIMAL(19,4), Imposta DECIMAL(19,4), Nota TEXT,
  INOUT TimeStampCol BINARY(8), INOUT IDDocRifatTestata BIGINT)
BEGIN
  IF CodTipo = 2 AND (Numero IS NULL OR TRIM(Numero) IN ('', '-1')) THEN
    SELECT CAST(IFNULL(MAX(CAST(t.Numero AS UNSIGNED)), 0) + 1 AS CHAR) INTO Numero
      FROM DocRifatTestata t
     WHERE t.CodTipo = 2 AND t.IDPV = IDPV AND YEAR(t.Data) = YEAR(Data)
       AND IFNULL(t.Suffisso, '') = IFNULL(Suffisso, '') AND t.Numero REGEXP '^[0-9]+$';
  END IF;
  INSERT INTO DocRifatTestata (IDPV, IDFornitore, IDClienteFatt, IDSchemaPagClienteFatt, CodTipo, Numero, Suffisso,
    Data, SubTotCostoAggVal, SubTotCostoAggPerc, SubTotScontoVal, SubTotScontoPerc, ValCostiScontiSubTot,
    SpeseTrasportoVal, SpeseTrasportoPerc, SpeseTrasportoIVA, SpeseTrasportoCodIVA, Imponibile, Imposta, Nota)
  VALUES (IDPV, IDFornitore, IDClienteFatt, IDSchemaPagClienteFatt, CodTipo, Numero, Suffisso,
    Data, SubTotCostoAggVal, SubTotCostoAggPerc, SubTotScontoVal, SubTotScontoPerc, ValCostiScontiSubTot,
    SpeseTrasportoVal, SpeseTrasportoPerc, SpeseTrasportoIVA, SpeseTrasportoCodIVA, Imponibile, Imposta, Nota);
  SET IDDocRifatTestata = LAST_INSERT_ID();
  SELECT t.TimeStampCol INTO TimeStampCol FROM DocRifatTestata t WHERE t.IDDocRifatTestata = IDDocRifatTestata;
END//

CREATE PROCEDURE uspUpdDocRifatTestata(
  IDDocRifatTestata BIGINT,
  IDPV INT, IDFornitore INT, IDClienteFatt INT, IDSchemaPagClienteFatt INT, CodTipo SMALLINT,
  Numero VARCHAR(20), Suffisso VARCHAR(10), Data DATETIME(3),
  SubTotCostoAggVal DECIMAL(19,4), SubTotCostoAggPerc DECIMAL(9,4), SubTotScontoVal DECIMAL(19,4),
  SubTotScontoPerc DECIMAL(9,4), ValCostiScontiSubTot DECIMAL(19,4), SpeseTrasportoVal DECIMAL(19,4),
  SpeseTrasportoPerc DECIMAL(9,4), SpeseTrasportoIVA DECIMAL(9,4), SpeseTrasportoCodIVA VARCHAR(10),
  Imponibile DECIMAL(19,4), Imposta DECIMAL(19,4), Nota TEXT,
  OriginalTimeStampCol BINARY(8), INOUT TimeStampCol BINARY(8))
BEGIN
  UPDATE DocRifatTestata t SET t.IDPV = IDPV, t.IDFornitore = IDFornitore, t.IDClienteFatt = IDClienteFatt,
    t.IDSchemaPagClienteFatt = IDSchemaPagClienteFatt, t.CodTipo = CodTipo, t.Numero = Numero,
    t.Suffisso = Suffisso, t.Data = Data, t.SubTotCostoAggVal = SubTotCostoAggVal,
    t.SubTotCostoAggPerc = SubTotCostoAggPerc, t.SubTotScontoVal = SubTotScontoVal,
    t.SubTotScontoPerc = SubTotScontoPerc, t.ValCostiScontiSubTot = ValCostiScontiSubTot,
    t.SpeseTrasportoVal = SpeseTrasportoVal, t.SpeseTrasportoPerc = SpeseTrasportoPerc,
    t.SpeseTrasportoIVA = SpeseTrasportoIVA, t.SpeseTrasportoCodIVA = SpeseTrasportoCodIVA,
    t.Imponibile = Imponibile, t.Imposta = Imposta, t.Nota = Nota
  WHERE t.IDDocRifatTestata = IDDocRifatTestata AND t.TimeStampCol = OriginalTimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocRifatTestata: record changed or deleted by another user';
  END IF;
  SELECT t.TimeStampCol INTO TimeStampCol FROM DocRifatTestata t WHERE t.IDDocRifatTestata = IDDocRifatTestata;
END//

-- Rows and VAT summary rows go with the header (foreign keys ON DELETE CASCADE).
CREATE PROCEDURE uspDelDocRifatTestata(IDDocRifatTestata BIGINT, TimeStampCol BINARY(8))
BEGIN
  DELETE t FROM DocRifatTestata t WHERE t.IDDocRifatTestata = IDDocRifatTestata AND t.TimeStampCol = TimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocRifatTestata: record changed or deleted by another user';
  END IF;
END//

-- Re-checks documents that were referenced: FLIsDocRif follows whether a row still references them
-- (reinvoice rows; for purchase documents also purchase rows).
CREATE PROCEDURE uspCheckDocRifatRifConsistence(IDsDocRifatTestate TEXT, IDsDocAcqTestata TEXT)
BEGIN
  UPDATE DocRifatTestata t
     SET t.FLIsDocRif = EXISTS (SELECT 1 FROM DocRifatRighe r WHERE r.IDDocRifatTestataRif = t.IDDocRifatTestata)
   WHERE ufnInCsv(IDsDocRifatTestate, t.IDDocRifatTestata);
  UPDATE DocAcqTestata a
     SET a.FLIsDocRif = (EXISTS (SELECT 1 FROM DocRifatRighe r WHERE r.IDDocRifatTestataRif = 999000000000000000 + a.IDDocAcqTestata)
                      OR EXISTS (SELECT 1 FROM DocAcqRighe ar WHERE ar.IDDocAcqTestataRif = a.IDDocAcqTestata))
   WHERE ufnInCsv(IDsDocAcqTestata, a.IDDocAcqTestata);
END//

CREATE PROCEDURE uspInsDocRifatRighe(
  IDDocRifatTestata BIGINT, NumRiga INT, CodTipo SMALLINT, IDArt INT, Descrizione VARCHAR(255), IDUnitaMisura INT,
  CodAliquotaIVA VARCHAR(10), AliquotaIVA DECIMAL(9,4), Prezzo DECIMAL(19,4), ScontoVal DECIMAL(19,4),
  ScontoPerc VARCHAR(30), CostoAggVal DECIMAL(19,4), CostoAggPerc DECIMAL(9,4), PrezzoNetto DECIMAL(19,4),
  Quantita DECIMAL(19,4), QtaMisura DECIMAL(19,4), Imponibile DECIMAL(19,4), Imposta DECIMAL(19,4),
  IDDocRifatTestataRif BIGINT, NumRigaRif INT, Nota TEXT, CodOmaggio SMALLINT, INOUT TimeStampCol BINARY(8))
BEGIN
  INSERT INTO DocRifatRighe (IDDocRifatTestata, NumRiga, CodTipo, IDArt, Descrizione, IDUnitaMisura,
    CodAliquotaIVA, AliquotaIVA, Prezzo, ScontoVal, ScontoPerc, CostoAggVal, CostoAggPerc, PrezzoNetto, Quantita,
    QtaMisura, Imponibile, Imposta, IDDocRifatTestataRif, NumRigaRif, Nota, CodOmaggio)
  VALUES (IDDocRifatTestata, NumRiga, CodTipo, IDArt, Descrizione, IDUnitaMisura,
    CodAliquotaIVA, AliquotaIVA, Prezzo, ScontoVal, ScontoPerc, CostoAggVal, CostoAggPerc, PrezzoNetto, Quantita,
    QtaMisura, Imponibile, Imposta, IDDocRifatTestataRif, NumRigaRif, Nota, CodOmaggio);
  SELECT r.TimeStampCol INTO TimeStampCol FROM DocRifatRighe r
   WHERE r.IDDocRifatTestata = IDDocRifatTestata AND r.NumRiga = NumRiga;
END//

CREATE PROCEDURE uspUpdDocRifatRighe(
  IDDocRifatTestata BIGINT, NumRiga INT, CodTipo SMALLINT, IDArt INT, Descrizione VARCHAR(255), IDUnitaMisura INT,
  CodAliquotaIVA VARCHAR(10), AliquotaIVA DECIMAL(9,4), Prezzo DECIMAL(19,4), ScontoVal DECIMAL(19,4),
  ScontoPerc VARCHAR(30), CostoAggVal DECIMAL(19,4), CostoAggPerc DECIMAL(9,4), PrezzoNetto DECIMAL(19,4),
  Quantita DECIMAL(19,4), QtaMisura DECIMAL(19,4), Imponibile DECIMAL(19,4), Imposta DECIMAL(19,4),
  IDDocRifatTestataRif BIGINT, NumRigaRif INT, Nota TEXT, CodOmaggio SMALLINT,
  OriginalTimeStampCol BINARY(8), INOUT TimeStampCol BINARY(8))
BEGIN
  UPDATE DocRifatRighe r SET r.CodTipo = CodTipo, r.IDArt = IDArt, r.Descrizione = Descrizione,
    r.IDUnitaMisura = IDUnitaMisura, r.CodAliquotaIVA = CodAliquotaIVA, r.AliquotaIVA = AliquotaIVA,
    r.Prezzo = Prezzo, r.ScontoVal = ScontoVal, r.ScontoPerc = ScontoPerc, r.CostoAggVal = CostoAggVal,
    r.CostoAggPerc = CostoAggPerc, r.PrezzoNetto = PrezzoNetto, r.Quantita = Quantita, r.QtaMisura = QtaMisura,
    r.Imponibile = Imponibile, r.Imposta = Imposta, r.IDDocRifatTestataRif = IDDocRifatTestataRif,
    r.NumRigaRif = NumRigaRif, r.Nota = Nota, r.CodOmaggio = CodOmaggio
  WHERE r.IDDocRifatTestata = IDDocRifatTestata AND r.NumRiga = NumRiga AND r.TimeStampCol = OriginalTimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocRifatRighe: record changed or deleted by another user';
  END IF;
  SELECT r.TimeStampCol INTO TimeStampCol FROM DocRifatRighe r
   WHERE r.IDDocRifatTestata = IDDocRifatTestata AND r.NumRiga = NumRiga;
END//

CREATE PROCEDURE uspDelDocRifatRighe(IDDocRifatTestata BIGINT, NumRiga INT, TimeStampCol BINARY(8))
BEGIN
  DELETE r FROM DocRifatRighe r
   WHERE r.IDDocRifatTestata = IDDocRifatTestata AND r.NumRiga = NumRiga AND r.TimeStampCol = TimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocRifatRighe: record changed or deleted by another user';
  END IF;
END//

CREATE PROCEDURE uspInsDocRifatRiepilogoIVA(
  IDDocRifatTestata BIGINT, IDAliquotaIVA INT, Imponibile DECIMAL(19,4), Imposta DECIMAL(19,4),
  INOUT TimeStampCol BINARY(8))
BEGIN
  INSERT INTO DocRifatRiepilogoIVA (IDDocRifatTestata, IDAliquotaIVA, Imponibile, Imposta)
  VALUES (IDDocRifatTestata, IDAliquotaIVA, Imponibile, Imposta);
  SELECT s.TimeStampCol INTO TimeStampCol FROM DocRifatRiepilogoIVA s
   WHERE s.IDDocRifatTestata = IDDocRifatTestata AND s.IDAliquotaIVA = IDAliquotaIVA;
END//

DELIMITER ;
