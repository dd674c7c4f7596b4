-- Purchase documents: headers (DocAcqTestata) and rows (DocAcqRighe), their views and procedures.

CREATE TABLE DocAcqTestata (
  IDDocAcqTestata BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  IDPV INT NOT NULL,
  IDFornitore INT NOT NULL DEFAULT -1,
  IDFornitoreCeDi INT NOT NULL DEFAULT -1,
  IDSchemaPagForn INT NOT NULL DEFAULT -1,
  CodStato SMALLINT NOT NULL DEFAULT 1,
  CodTipo SMALLINT NOT NULL DEFAULT 0,
  Numero VARCHAR(30) NOT NULL DEFAULT '',
  Data DATE NOT NULL,
  DataMov DATE NOT NULL,
  SubTotCostoAggPerc DECIMAL(19,4) NOT NULL DEFAULT 0,
  SubTotCostoAggVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  SubTotScontoPerc DECIMAL(19,4) NOT NULL DEFAULT 0,
  SubTotScontoVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  SpeseTrasportoVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  SpeseTrasportoPerc DECIMAL(19,4) NOT NULL DEFAULT 0,
  SpeseTrasportoIVA DECIMAL(19,4) NOT NULL DEFAULT 0,
  Imponibile DECIMAL(19,4) NOT NULL DEFAULT 0,
  Imposta DECIMAL(19,4) NOT NULL DEFAULT 0,
  FLMultiForn TINYINT(1) NOT NULL DEFAULT 0,
  DataTrasmissione DATETIME(3) NOT NULL DEFAULT '1900-01-01',
  Nota VARCHAR(2000) NULL,
  FLIsDocRif TINYINT(1) NOT NULL DEFAULT 0,
  FLEsportato TINYINT(1) NOT NULL DEFAULT 0,
  TimeStampCol BINARY(8) NULL,
  KEY IX_DocAcqTestata_Forn (IDFornitore, CodTipo, Numero, Data),
  KEY IX_DocAcqTestata_PV (IDPV, CodTipo, Data)
);

-- Rows; (IDDocAcqTestataRif, NumRigaRif) points at a row of another purchase document (-1: none).
CREATE TABLE DocAcqRighe (
  IDDocAcqTestata BIGINT NOT NULL,
  NumRiga INT NOT NULL,
  CodTipo SMALLINT NOT NULL DEFAULT 1,
  IDArt INT NOT NULL DEFAULT -1,
  IDLotto BIGINT NOT NULL DEFAULT -1,
  IDFornitore INT NOT NULL DEFAULT -1,
  IDDeposito INT NOT NULL DEFAULT -1,
  CodArtForn VARCHAR(30) NULL,
  CodArtFornCeDi VARCHAR(30) NULL,
  CodVendita VARCHAR(30) NULL,
  CodLetturaTerm VARCHAR(30) NULL,
  QtaConf DECIMAL(19,4) NOT NULL DEFAULT 1,
  Descrizione VARCHAR(100) NULL,
  DescrArtForn VARCHAR(100) NULL,
  IDUnitaMisura INT NOT NULL DEFAULT -1,
  PezziCartone INT NOT NULL DEFAULT 1,
  AliquotaIVA DECIMAL(9,4) NOT NULL DEFAULT 0,
  FLOrdinabile TINYINT(1) NOT NULL DEFAULT 0,
  CodTipoListino SMALLINT NOT NULL DEFAULT 0,
  CostoNettoSconti DECIMAL(19,4) NOT NULL DEFAULT 0,
  CostoAggVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  CostoAggPerc DECIMAL(19,4) NOT NULL DEFAULT 0,
  ScontoVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  ScontoPerc VARCHAR(30) NULL,
  ScontoMerce VARCHAR(30) NULL,
  Costo DECIMAL(19,4) NOT NULL DEFAULT 0,
  IDUnitaMisuraAcq INT NOT NULL DEFAULT -1,
  Quantita DECIMAL(19,4) NOT NULL DEFAULT 0,
  QtaMisura DECIMAL(19,3) NOT NULL DEFAULT 0,
  FLEsportato TINYINT(1) NOT NULL DEFAULT 0,
  Nota VARCHAR(2000) NULL,
  InfoExport VARCHAR(2000) NULL,
  FLOrdDeposito TINYINT(1) NOT NULL DEFAULT 0,
  CodOmaggio SMALLINT NOT NULL DEFAULT 0,
  IDDocAcqTestataRif BIGINT NOT NULL DEFAULT -1,
  NumRigaRif INT NOT NULL DEFAULT -1,
  TimeStampCol BINARY(8) NULL,
  PRIMARY KEY (IDDocAcqTestata, NumRiga),
  KEY IX_DocAcqRighe_Rif (IDDocAcqTestataRif),
  CONSTRAINT FK_DocAcqRighe_Testata FOREIGN KEY (IDDocAcqTestata)
    REFERENCES DocAcqTestata (IDDocAcqTestata) ON DELETE CASCADE
);

CREATE TRIGGER trgDocAcqTestata_Ins BEFORE INSERT ON DocAcqTestata FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();
CREATE TRIGGER trgDocAcqTestata_Upd BEFORE UPDATE ON DocAcqTestata FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();
CREATE TRIGGER trgDocAcqRighe_Ins BEFORE INSERT ON DocAcqRighe FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();
CREATE TRIGGER trgDocAcqRighe_Upd BEFORE UPDATE ON DocAcqRighe FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();

-- viewDocAcqTestata is in db/35_acq_rifat.sql, as it reads the reinvoice rows of db/30_rifat.sql.

-- The client adds ImportoRigaOrdine, ImportoRiga, ImpostaRiga, CostoNettoScontiIvato, SelectionCollumn.
-- Columns with no source in this database (stock, classification, label flags) are blank/0 for
-- the client to fill (Item2DataRow).
CREATE VIEW viewDocAcqRighe AS
SELECT r.IDDocAcqTestata, r.NumRiga, r.CodTipo, r.IDArt, r.IDLotto, r.IDFornitore, r.IDDeposito, r.CodArtForn,
  r.CodArtFornCeDi, r.CodVendita, r.CodLetturaTerm, r.QtaConf, r.Descrizione, r.DescrArtForn, r.IDUnitaMisura,
  r.PezziCartone, r.AliquotaIVA, r.FLOrdinabile, r.CodTipoListino, r.CostoNettoSconti, r.CostoAggVal, r.CostoAggPerc,
  r.ScontoVal, r.ScontoPerc, r.ScontoMerce, r.Costo, r.IDUnitaMisuraAcq, r.Quantita, r.QtaMisura, r.FLEsportato,
  r.Nota, r.InfoExport, r.FLOrdDeposito, r.CodOmaggio, r.IDDocAcqTestataRif, r.NumRigaRif, r.TimeStampCol,
  IFNULL(a.CodArt, '') AS CodArt, IFNULL(a.CodStato, 0) AS CodStatoArt,
  IFNULL(um.Sigla, '') AS SiglaUnitaMisura, IFNULL(uma.Sigla, '') AS SiglaUnitaMisuraAcq,
  IFNULL(uma.FLImballo, 0) AS UnitaMisuraAcqFLImballo,
  CASE WHEN uma.FLImballo = 1 AND r.PezziCartone <> 0 THEN ROUND(r.CostoNettoSconti / r.PezziCartone, 3)
    ELSE r.CostoNettoSconti END AS CostoUnitarioNettoSconti,
  IFNULL(l.Lotto, '') AS Lotto, IFNULL(l.CodTipo, 0) AS CodTipoLotto,
  IFNULL(l.FLConservazioneATM, 0) AS FLConservazioneATMLotto,
  IFNULL(l.DataScadenza, DATE '1900-01-01') AS DataScadenzaLotto, IFNULL(l.CodBilancia, '') AS CodBilanciaLotto,
  0 AS FLEvidenziaDocAcq, 0 AS QtaGiacenza, CAST(0 AS DECIMAL(19,3)) AS QtaMisuraGiacenza,
  0 AS FLStampaEtichettaScaffale, 0 AS FLStampaEtichettaProdotto, 0 AS FLStampaEtichettaLotto,
  '' AS CodRepartoCassa, '' AS DescrRepartoCassa, '' AS CodCategoria, '' AS DescrCategoria,
  '' AS CodClasse, '' AS DescrClasse, '' AS CodSottoClasse, '' AS DescrSottoClasse,
  '' AS CodProduttore, '' AS DescrProduttore
FROM DocAcqRighe r
LEFT JOIN Articoli a ON a.IDArt = r.IDArt
LEFT JOIN UnitaMisura um ON um.IDUnitaMisura = r.IDUnitaMisura
LEFT JOIN UnitaMisura uma ON uma.IDUnitaMisura = r.IDUnitaMisuraAcq
LEFT JOIN ArticoloStoricoLotti l ON l.IDLotto = r.IDLotto;

DELIMITER //

-- Numero '-1': the next number of the point of sale, type and year; any other Numero, a blank one included, is stored as it came.
CREATE PROCEDURE uspInsDocAcqTestata(
  IN IDPV INT, IN IDFornitore INT, IN IDFornitoreCeDi INT, IN IDSchemaPagForn INT,
  IN CodStato SMALLINT, IN CodTipo SMALLINT, IN Numero VARCHAR(30), IN Data DATE, IN DataMov DATE,
  IN SubTotCostoAggPerc DECIMAL(19,4), IN SubTotCostoAggVal DECIMAL(19,4),
  IN SubTotScontoPerc DECIMAL(19,4), IN SubTotScontoVal DECIMAL(19,4),
  IN SpeseTrasportoVal DECIMAL(19,4), IN SpeseTrasportoPerc DECIMAL(19,4), IN SpeseTrasportoIVA DECIMAL(19,4),
  IN Imponibile DECIMAL(19,4), IN Imposta DECIMAL(19,4), IN FLMultiForn TINYINT(1),
  IN DataTrasmissione DATETIME(3), IN Nota VARCHAR(2000),
  INOUT TimeStampCol BINARY(8), INOUT IDDocAcqTestata BIGINT)
BEGIN
  DECLARE vNumero VARCHAR(30) DEFAULT IFNULL(TRIM(Numero), '');
  IF vNumero = '-1' THEN
    SELECT CAST(IFNULL(MAX(CAST(t.Numero AS UNSIGNED)), 0) + 1 AS CHAR) INTO vNumero
    FROM DocAcqTestata t
    WHERE t.IDPV = IDPV AND t.CodTipo = CodTipo AND YEAR(t.Data) = YEAR(Data) AND t.Numero REGEXP '^[0-9]+$';
  ELSE
    SET vNumero = IFNULL(Numero, '');
  END IF;
  INSERT INTO DocAcqTestata (IDPV, IDFornitore, IDFornitoreCeDi, IDSchemaPagForn, CodStato, CodTipo, Numero, Data,
    DataMov, SubTotCostoAggPerc, SubTotCostoAggVal, SubTotScontoPerc, SubTotScontoVal, SpeseTrasportoVal,
    SpeseTrasportoPerc, SpeseTrasportoIVA, Imponibile, Imposta, FLMultiForn, DataTrasmissione, Nota)
  VALUES (IDPV, IFNULL(IDFornitore, -1), IFNULL(IDFornitoreCeDi, -1), IFNULL(IDSchemaPagForn, -1), CodStato, CodTipo,
    vNumero, Data, DataMov, IFNULL(SubTotCostoAggPerc, 0), IFNULL(SubTotCostoAggVal, 0), IFNULL(SubTotScontoPerc, 0),
    IFNULL(SubTotScontoVal, 0), IFNULL(SpeseTrasportoVal, 0), IFNULL(SpeseTrasportoPerc, 0),
    IFNULL(SpeseTrasportoIVA, 0), IFNULL(Imponibile, 0), IFNULL(Imposta, 0), IFNULL(FLMultiForn, 0),
    IFNULL(DataTrasmissione, '1900-01-01'), Nota);
  SET IDDocAcqTestata = LAST_INSERT_ID();
  SELECT t.TimeStampCol INTO TimeStampCol FROM DocAcqTestata t WHERE t.IDDocAcqTestata = IDDocAcqTestata;
END//

CREATE PROCEDURE uspUpdDocAcqTestata(
  IN IDDocAcqTestata BIGINT, IN IDPV INT, IN IDFornitore INT, IN IDFornitoreCeDi INT, IN IDSchemaPagForn INT,
  IN CodStato SMALLINT, IN CodTipo SMALLINT, IN Numero VARCHAR(30), IN Data DATE, IN DataMov DATE,
  IN SubTotCostoAggPerc DECIMAL(19,4), IN SubTotCostoAggVal DECIMAL(19,4),
  IN SubTotScontoPerc DECIMAL(19,4), IN SubTotScontoVal DECIMAL(19,4),
  IN SpeseTrasportoVal DECIMAL(19,4), IN SpeseTrasportoPerc DECIMAL(19,4), IN SpeseTrasportoIVA DECIMAL(19,4),
  IN Imponibile DECIMAL(19,4), IN Imposta DECIMAL(19,4), IN FLMultiForn TINYINT(1),
  IN DataTrasmissione DATETIME(3), IN Nota VARCHAR(2000),
  IN OriginalTimeStampCol BINARY(8), INOUT TimeStampCol BINARY(8))
BEGIN
  UPDATE DocAcqTestata t SET t.IDPV = IDPV, t.IDFornitore = IFNULL(IDFornitore, -1),
    t.IDFornitoreCeDi = IFNULL(IDFornitoreCeDi, -1), t.IDSchemaPagForn = IFNULL(IDSchemaPagForn, -1),
    t.CodStato = CodStato, t.CodTipo = CodTipo, t.Numero = IFNULL(Numero, ''), t.Data = Data, t.DataMov = DataMov,
    t.SubTotCostoAggPerc = IFNULL(SubTotCostoAggPerc, 0), t.SubTotCostoAggVal = IFNULL(SubTotCostoAggVal, 0),
    t.SubTotScontoPerc = IFNULL(SubTotScontoPerc, 0), t.SubTotScontoVal = IFNULL(SubTotScontoVal, 0),
    t.SpeseTrasportoVal = IFNULL(SpeseTrasportoVal, 0), t.SpeseTrasportoPerc = IFNULL(SpeseTrasportoPerc, 0),
    t.SpeseTrasportoIVA = IFNULL(SpeseTrasportoIVA, 0), t.Imponibile = IFNULL(Imponibile, 0),
    t.Imposta = IFNULL(Imposta, 0), t.FLMultiForn = IFNULL(FLMultiForn, 0),
    t.DataTrasmissione = IFNULL(DataTrasmissione, '1900-01-01'), t.Nota = Nota
  WHERE t.IDDocAcqTestata = IDDocAcqTestata AND t.TimeStampCol = OriginalTimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocAcqTestata: record changed or deleted by another user';
  END IF;
  SELECT t.TimeStampCol INTO TimeStampCol FROM DocAcqTestata t WHERE t.IDDocAcqTestata = IDDocAcqTestata;
END//

-- The rows go with the header (ON DELETE CASCADE).
CREATE PROCEDURE uspDelDocAcqTestata(IN IDDocAcqTestata BIGINT, IN TimeStampCol BINARY(8))
BEGIN
  DELETE t FROM DocAcqTestata t WHERE t.IDDocAcqTestata = IDDocAcqTestata AND t.TimeStampCol = TimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocAcqTestata: record changed or deleted by another user';
  END IF;
END//

-- For each header of the comma list: FLIsDocRif = 1 while a purchase row or a reinvoice row
-- (IDDocRifatTestataRif = 999000000000000000 + ID) still refers to it, else 0 (unchanged flags keep
-- their row version).
CREATE PROCEDURE uspCheckDocAcqRifConsistence(IN IDsDocAcqTestate TEXT)
BEGIN
  UPDATE DocAcqTestata t
  SET t.FLIsDocRif = (EXISTS (SELECT 1 FROM DocAcqRighe r WHERE r.IDDocAcqTestataRif = t.IDDocAcqTestata)
    OR EXISTS (SELECT 1 FROM DocRifatRighe rf WHERE rf.IDDocRifatTestataRif = 999000000000000000 + t.IDDocAcqTestata))
  WHERE ufnInCsv(IDsDocAcqTestate, t.IDDocAcqTestata)
    AND t.FLIsDocRif <> (EXISTS (SELECT 1 FROM DocAcqRighe r WHERE r.IDDocAcqTestataRif = t.IDDocAcqTestata)
    OR EXISTS (SELECT 1 FROM DocRifatRighe rf WHERE rf.IDDocRifatTestataRif = 999000000000000000 + t.IDDocAcqTestata));
END//

CREATE PROCEDURE uspInsDocAcqRighe(
  IN IDDocAcqTestata BIGINT, IN NumRiga INT, IN CodTipo SMALLINT, IN IDArt INT, IN IDLotto BIGINT,
  IN IDFornitore INT, IN IDDeposito INT, IN CodArtForn VARCHAR(30), IN CodArtFornCeDi VARCHAR(30),
  IN CodVendita VARCHAR(30), IN CodLetturaTerm VARCHAR(30), IN QtaConf DECIMAL(19,4),
  IN Descrizione VARCHAR(100), IN DescrArtForn VARCHAR(100), IN IDUnitaMisura INT, IN PezziCartone INT,
  IN AliquotaIVA DECIMAL(9,4), IN FLOrdinabile TINYINT(1), IN CodTipoListino SMALLINT,
  IN CostoNettoSconti DECIMAL(19,4), IN CostoAggVal DECIMAL(19,4), IN CostoAggPerc DECIMAL(19,4),
  IN ScontoVal DECIMAL(19,4), IN ScontoPerc VARCHAR(30), IN ScontoMerce VARCHAR(30), IN Costo DECIMAL(19,4),
  IN IDUnitaMisuraAcq INT, IN Quantita DECIMAL(19,4), IN QtaMisura DECIMAL(19,3), IN FLEsportato TINYINT(1),
  IN Nota VARCHAR(2000), IN InfoExport VARCHAR(2000), IN FLOrdDeposito TINYINT(1), IN CodOmaggio SMALLINT,
  IN IDDocAcqTestataRif BIGINT, IN NumRigaRif INT,
  INOUT TimeStampCol BINARY(8))
BEGIN
  INSERT INTO DocAcqRighe (IDDocAcqTestata, NumRiga, CodTipo, IDArt, IDLotto, IDFornitore, IDDeposito, CodArtForn,
    CodArtFornCeDi, CodVendita, CodLetturaTerm, QtaConf, Descrizione, DescrArtForn, IDUnitaMisura, PezziCartone,
    AliquotaIVA, FLOrdinabile, CodTipoListino, CostoNettoSconti, CostoAggVal, CostoAggPerc, ScontoVal, ScontoPerc,
    ScontoMerce, Costo, IDUnitaMisuraAcq, Quantita, QtaMisura, FLEsportato, Nota, InfoExport, FLOrdDeposito,
    CodOmaggio, IDDocAcqTestataRif, NumRigaRif)
  VALUES (IDDocAcqTestata, NumRiga, CodTipo, IFNULL(IDArt, -1), IFNULL(IDLotto, -1), IFNULL(IDFornitore, -1),
    IFNULL(IDDeposito, -1), CodArtForn, CodArtFornCeDi, CodVendita, CodLetturaTerm, IFNULL(QtaConf, 1), Descrizione,
    DescrArtForn, IFNULL(IDUnitaMisura, -1), IFNULL(PezziCartone, 1), IFNULL(AliquotaIVA, 0), IFNULL(FLOrdinabile, 0),
    IFNULL(CodTipoListino, 0), IFNULL(CostoNettoSconti, 0), IFNULL(CostoAggVal, 0), IFNULL(CostoAggPerc, 0),
    IFNULL(ScontoVal, 0), ScontoPerc, ScontoMerce, IFNULL(Costo, 0), IFNULL(IDUnitaMisuraAcq, -1),
    IFNULL(Quantita, 0), IFNULL(QtaMisura, 0), IFNULL(FLEsportato, 0), Nota, InfoExport, IFNULL(FLOrdDeposito, 0),
    IFNULL(CodOmaggio, 0), IFNULL(IDDocAcqTestataRif, -1), IFNULL(NumRigaRif, -1));
  SELECT r.TimeStampCol INTO TimeStampCol FROM DocAcqRighe r
  WHERE r.IDDocAcqTestata = IDDocAcqTestata AND r.NumRiga = NumRiga;
END//

CREATE PROCEDURE uspUpdDocAcqRighe(
  IN IDDocAcqTestata BIGINT, IN NumRiga INT, IN CodTipo SMALLINT, IN IDArt INT, IN IDLotto BIGINT,
  IN IDFornitore INT, IN IDDeposito INT, IN CodArtForn VARCHAR(30), IN CodArtFornCeDi VARCHAR(30),
  IN CodVendita VARCHAR(30), IN CodLetturaTerm VARCHAR(30), IN QtaConf DECIMAL(19,4),
  IN Descrizione VARCHAR(100), IN DescrArtForn VARCHAR(100), IN IDUnitaMisura INT, IN PezziCartone INT,
  IN AliquotaIVA DECIMAL(9,4), IN FLOrdinabile TINYINT(1), IN CodTipoListino SMALLINT,
  IN CostoNettoSconti DECIMAL(19,4), IN CostoAggVal DECIMAL(19,4), IN CostoAggPerc DECIMAL(19,4),
  IN ScontoVal DECIMAL(19,4), IN ScontoPerc VARCHAR(30), IN ScontoMerce VARCHAR(30), IN Costo DECIMAL(19,4),
  IN IDUnitaMisuraAcq INT, IN Quantita DECIMAL(19,4), IN QtaMisura DECIMAL(19,3), IN FLEsportato TINYINT(1),
  IN Nota VARCHAR(2000), IN InfoExport VARCHAR(2000), IN FLOrdDeposito TINYINT(1), IN CodOmaggio SMALLINT,
  IN IDDocAcqTestataRif BIGINT, IN NumRigaRif INT,
  IN OriginalTimeStampCol BINARY(8), INOUT TimeStampCol BINARY(8))
BEGIN
  UPDATE DocAcqRighe r SET r.CodTipo = CodTipo, r.IDArt = IFNULL(IDArt, -1), r.IDLotto = IFNULL(IDLotto, -1),
    r.IDFornitore = IFNULL(IDFornitore, -1), r.IDDeposito = IFNULL(IDDeposito, -1), r.CodArtForn = CodArtForn,
    r.CodArtFornCeDi = CodArtFornCeDi, r.CodVendita = CodVendita, r.CodLetturaTerm = CodLetturaTerm,
    r.QtaConf = IFNULL(QtaConf, 1), r.Descrizione = Descrizione, r.DescrArtForn = DescrArtForn,
    r.IDUnitaMisura = IFNULL(IDUnitaMisura, -1), r.PezziCartone = IFNULL(PezziCartone, 1),
    r.AliquotaIVA = IFNULL(AliquotaIVA, 0), r.FLOrdinabile = IFNULL(FLOrdinabile, 0),
    r.CodTipoListino = IFNULL(CodTipoListino, 0), r.CostoNettoSconti = IFNULL(CostoNettoSconti, 0),
    r.CostoAggVal = IFNULL(CostoAggVal, 0), r.CostoAggPerc = IFNULL(CostoAggPerc, 0),
    r.ScontoVal = IFNULL(ScontoVal, 0), r.ScontoPerc = ScontoPerc, r.ScontoMerce = ScontoMerce,
    r.Costo = IFNULL(Costo, 0), r.IDUnitaMisuraAcq = IFNULL(IDUnitaMisuraAcq, -1), r.Quantita = IFNULL(Quantita, 0),
    r.QtaMisura = IFNULL(QtaMisura, 0), r.FLEsportato = IFNULL(FLEsportato, 0), r.Nota = Nota,
    r.InfoExport = InfoExport, r.FLOrdDeposito = IFNULL(FLOrdDeposito, 0), r.CodOmaggio = IFNULL(CodOmaggio, 0),
    r.IDDocAcqTestataRif = IFNULL(IDDocAcqTestataRif, -1), r.NumRigaRif = IFNULL(NumRigaRif, -1)
  WHERE r.IDDocAcqTestata = IDDocAcqTestata AND r.NumRiga = NumRiga AND r.TimeStampCol = OriginalTimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocAcqRighe: record changed or deleted by another user';
  END IF;
  SELECT r.TimeStampCol INTO TimeStampCol FROM DocAcqRighe r
  WHERE r.IDDocAcqTestata = IDDocAcqTestata AND r.NumRiga = NumRiga;
END//

CREATE PROCEDURE uspDelDocAcqRighe(IN IDDocAcqTestata BIGINT, IN NumRiga INT, IN TimeStampCol BINARY(8))
BEGIN
  DELETE r FROM DocAcqRighe r
  WHERE r.IDDocAcqTestata = IDDocAcqTestata AND r.NumRiga = NumRiga AND r.TimeStampCol = TimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocAcqRighe: record changed or deleted by another user';
  END IF;
END//

DELIMITER ;
