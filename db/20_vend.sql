-- Sales documents: headers, rows, VAT summaries and customer orders' fulfilment
-- (DocVendTestate, DocVendRighe, DocVendRiepiloghiIVA, OrdiniClienteEvasioneArticoli).

-- Master data only the sales documents join.
CREATE TABLE Vettori (
  IDVettore INT NOT NULL PRIMARY KEY,
  Codice VARCHAR(20) NOT NULL DEFAULT '',
  RagioneSociale VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE SchemiPagClienteFatt (
  IDSchemaPagClienteFatt INT NOT NULL PRIMARY KEY,
  Codice VARCHAR(20) NOT NULL DEFAULT '',
  Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS Nazioni (
  IDNazione INT NOT NULL PRIMARY KEY,
  Sigla VARCHAR(5) NOT NULL DEFAULT '',
  Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

ALTER TABLE ClientiFatt ADD COLUMN IF NOT EXISTS Codice VARCHAR(20) NOT NULL DEFAULT '';

CREATE TABLE DocVendTestata (
  IDDocVendTestata BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  IDPV INT NOT NULL DEFAULT -1,
  IDClienteFatt INT NOT NULL DEFAULT -1,
  FatturaPA_CodStatoTrasm SMALLINT NOT NULL DEFAULT 997,
  FatturaPA_NoteTrasm VARCHAR(2000) NULL DEFAULT '',
  FatturaPA_ProgressivoInvio VARCHAR(20) NOT NULL DEFAULT '',
  FatturaPA_ProgressivoPortale VARCHAR(20) NOT NULL DEFAULT '',
  FatturaPA_IdentificativoSDI VARCHAR(50) NOT NULL DEFAULT '',
  Cliente_Nominativo VARCHAR(100) NULL DEFAULT '',
  Cliente_Cognome VARCHAR(100) NULL DEFAULT '',
  Cliente_PartitaIVA VARCHAR(20) NULL DEFAULT '',
  Cliente_CodiceFiscale VARCHAR(20) NULL DEFAULT '',
  Cliente_Indirizzo VARCHAR(100) NULL DEFAULT '',
  Cliente_Citta VARCHAR(100) NULL DEFAULT '',
  Cliente_Provincia VARCHAR(10) NULL DEFAULT '',
  Cliente_CAP VARCHAR(10) NULL DEFAULT '',
  Cliente_IDNazione INT NOT NULL DEFAULT -1,
  Cliente_IndirizzoEMail VARCHAR(100) NULL DEFAULT '',
  Cliente_Telefono VARCHAR(30) NULL DEFAULT '',
  Cliente_FatturaPA_CodTipo SMALLINT NOT NULL DEFAULT 0,
  Cliente_FatturaPA_IDNazione INT NOT NULL DEFAULT -1,
  Cliente_FatturaPA_Codice VARCHAR(20) NULL DEFAULT '',
  Cliente_FatturaPA_CodEsigibilitaIVA SMALLINT NOT NULL DEFAULT 0,
  Cliente_FatturaPA_IndirizzoPEC VARCHAR(100) NULL DEFAULT '',
  ClienteDest_Nominativo VARCHAR(100) NULL DEFAULT '',
  ClienteDest_Indirizzo VARCHAR(100) NULL DEFAULT '',
  ClienteDest_Citta VARCHAR(100) NULL DEFAULT '',
  ClienteDest_Provincia VARCHAR(10) NULL DEFAULT '',
  ClienteDest_CAP VARCHAR(10) NULL DEFAULT '',
  ClienteDest_IndirizzoEMail VARCHAR(100) NULL DEFAULT '',
  ClienteDest_Telefono VARCHAR(30) NULL DEFAULT '',
  IDVettore INT NOT NULL DEFAULT -1,
  IDClienteFattDest INT NOT NULL DEFAULT -1,
  IDSchemaPagClienteFatt INT NOT NULL DEFAULT -1,
  IDPVRitiro INT NOT NULL DEFAULT -1,
  CodTipo SMALLINT NOT NULL DEFAULT 0,
  CodStato SMALLINT NOT NULL DEFAULT 0,
  CodAspettoBeni SMALLINT NOT NULL DEFAULT 0,
  CodTipoPorto SMALLINT NOT NULL DEFAULT 1,
  CodTipoTrasporto SMALLINT NOT NULL DEFAULT 2,
  DataTrasporto DATETIME(3) NOT NULL DEFAULT '1900-01-01',
  CausaleTrasporto VARCHAR(100) NULL DEFAULT '',
  Numero BIGINT NOT NULL DEFAULT -1,
  Suffisso VARCHAR(10) NOT NULL DEFAULT '',
  Data DATE NOT NULL,
  DataConsegna DATE NOT NULL DEFAULT '1900-01-01',
  SubTotCostoAggVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  SubTotCostoAggPerc DECIMAL(9,4) NOT NULL DEFAULT 0,
  SubTotScontoVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  SubTotScontoPerc DECIMAL(9,4) NOT NULL DEFAULT 0,
  ValCostiScontiSubTot DECIMAL(19,4) NOT NULL DEFAULT 0,
  SpeseTrasportoVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  SpeseTrasportoPerc DECIMAL(9,4) NOT NULL DEFAULT 0,
  SpeseTrasportoIVA DECIMAL(9,4) NOT NULL DEFAULT 0,
  SpeseTrasportoCodIVA VARCHAR(10) NULL DEFAULT '',
  Imponibile DECIMAL(19,4) NOT NULL DEFAULT 0,
  Imposta DECIMAL(19,4) NOT NULL DEFAULT 0,
  Acconto DECIMAL(19,4) NOT NULL DEFAULT 0,
  Peso DECIMAL(19,4) NOT NULL DEFAULT 0,
  NumColli INT NOT NULL DEFAULT 0,
  FLIsDocRif TINYINT(1) NOT NULL DEFAULT 0,
  FLEsportato TINYINT(1) NOT NULL DEFAULT 0,
  FLEsportaInfoFatturaPA TINYINT(1) NOT NULL DEFAULT 0,
  CodPagato SMALLINT NOT NULL DEFAULT 0,
  ECommEsportato TINYINT(1) NOT NULL DEFAULT 0,
  ECommIDOrdine VARCHAR(50) NULL DEFAULT '',
  ECommIDCarrello VARCHAR(50) NULL DEFAULT '',
  ECommTrackingCode VARCHAR(100) NULL DEFAULT '',
  Nota VARCHAR(2000) NULL DEFAULT '',
  TimeStampCol BINARY(8),
  KEY ixDocVendTestata_Numero (IDPV, CodTipo, Numero, Data),
  KEY ixDocVendTestata_Portale (FatturaPA_ProgressivoPortale)
);

CREATE TABLE DocVendRighe (
  IDDocVendTestata BIGINT NOT NULL,
  NumRiga INT NOT NULL,
  CodTipo SMALLINT NOT NULL DEFAULT 1,
  IDArt INT NOT NULL DEFAULT -1,
  IDLotto BIGINT NOT NULL DEFAULT -1,
  Descrizione VARCHAR(255) NULL DEFAULT '',
  CodAliquotaIVA VARCHAR(10) NULL DEFAULT '',
  AliquotaIVA DECIMAL(9,4) NOT NULL DEFAULT 0,
  Prezzo DECIMAL(19,4) NOT NULL DEFAULT 0,
  ScontoVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  ScontoPerc VARCHAR(30) NULL DEFAULT '',
  CostoAggVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  CostoAggPerc DECIMAL(9,4) NOT NULL DEFAULT 0,
  PrezzoNetto DECIMAL(19,4) NOT NULL DEFAULT 0,
  PezziImballo INT NOT NULL DEFAULT 1,
  IDUnitaMisura INT NOT NULL DEFAULT -1,
  Quantita DECIMAL(19,4) NOT NULL DEFAULT 0,
  QtaMisura DECIMAL(19,4) NOT NULL DEFAULT 0,
  Imponibile DECIMAL(19,4) NOT NULL DEFAULT 0,
  Imposta DECIMAL(19,4) NOT NULL DEFAULT 0,
  IDScontrino BIGINT NOT NULL DEFAULT -1,
  IDDocVendTestataRif BIGINT NOT NULL DEFAULT -1,
  NumRigaRif INT NOT NULL DEFAULT -1,
  Nota VARCHAR(2000) NULL DEFAULT '',
  CodOmaggio SMALLINT NOT NULL DEFAULT 0,
  QuantitaEvasa DECIMAL(19,4) NOT NULL DEFAULT 0,
  QtaMisuraEvasa DECIMAL(19,4) NOT NULL DEFAULT 0,
  FLEvaso TINYINT(1) NOT NULL DEFAULT 0,
  TimeStampCol BINARY(8),
  PRIMARY KEY (IDDocVendTestata, NumRiga),
  KEY ixDocVendRighe_Rif (IDDocVendTestataRif),
  KEY ixDocVendRighe_Scontrino (IDScontrino)
);

CREATE TABLE DocVendRiepilogoIVA (
  IDDocVendTestata BIGINT NOT NULL,
  IDAliquotaIVA INT NOT NULL,
  Imponibile DECIMAL(19,4) NOT NULL DEFAULT 0,
  Imposta DECIMAL(19,4) NOT NULL DEFAULT 0,
  FLEsportato TINYINT(1) NOT NULL DEFAULT 0,
  TimeStampCol BINARY(8),
  PRIMARY KEY (IDDocVendTestata, IDAliquotaIVA)
);

DELIMITER //
CREATE TRIGGER trgDocVendTestata_Ins BEFORE INSERT ON DocVendTestata FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
CREATE TRIGGER trgDocVendTestata_Upd BEFORE UPDATE ON DocVendTestata FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
CREATE TRIGGER trgDocVendRighe_Ins BEFORE INSERT ON DocVendRighe FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
CREATE TRIGGER trgDocVendRighe_Upd BEFORE UPDATE ON DocVendRighe FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
CREATE TRIGGER trgDocVendRiepilogoIVA_Ins BEFORE INSERT ON DocVendRiepilogoIVA FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
CREATE TRIGGER trgDocVendRiepilogoIVA_Upd BEFORE UPDATE ON DocVendRiepilogoIVA FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
DELIMITER ;

-- Header with the joined codes, the decoded enums, the documents its rows refer to ('|'-joined)
-- and the document whose rows refer to it (-1 if none). Totale is added by the reader.
CREATE VIEW viewDocVendTestata AS
SELECT t.*,
  pv.Codice AS CodPV, pv.Descrizione AS DescrPV, pv.PartitaIVA AS PartitaIVAPV, pv.CodiceFiscale AS CodiceFiscalePV,
  pvr.Codice AS CodPVRitiro, pvr.Descrizione AS DescrPVRitiro,
  cf.Codice AS CodClienteFatt, v.Codice AS CodVettore, sp.Codice AS CodClienteFattModPag,
  n1.Sigla AS Cliente_SiglaNazione, n2.Sigla AS Cliente_FatturaPA_SiglaNazione,
  CASE t.CodTipo WHEN 1 THEN 'Ordine' WHEN 2 THEN 'DDT' WHEN 3 THEN 'Fattura Accompagnatoria'
    WHEN 4 THEN 'Fattura Differita' WHEN 5 THEN 'Nota di Credito' WHEN 6 THEN 'Reso Merce'
    WHEN 7 THEN 'Preventivo' ELSE '' END AS DescrTipo,
  CASE t.CodStato WHEN 1 THEN 'Aperto' WHEN 2 THEN 'Pronto' WHEN 3 THEN 'Evaso' WHEN 4 THEN 'Annullato'
    WHEN 5 THEN 'Chiuso non ritirato' ELSE '' END AS DescrStato,
  CASE t.FatturaPA_CodStatoTrasm WHEN 0 THEN 'Nessuno' WHEN 1 THEN 'OK' WHEN 2 THEN 'Errore'
    WHEN 3 THEN 'Warning' WHEN 996 THEN 'Non trasmissibile' WHEN 997 THEN 'Non trasmessa'
    WHEN 998 THEN 'Trasmesso' WHEN 999 THEN 'Da trasmettere' ELSE '' END AS FatturaPA_DescrStatoTrasm,
  CAST((SELECT GROUP_CONCAT(DISTINCT r.IDDocVendTestataRif ORDER BY r.IDDocVendTestataRif SEPARATOR '|')
        FROM DocVendRighe r WHERE r.IDDocVendTestata = t.IDDocVendTestata AND r.IDDocVendTestataRif <> -1)
       AS CHAR(1000)) AS IDsDocRif,
  IFNULL((SELECT MAX(r.IDDocVendTestata) FROM DocVendRighe r WHERE r.IDDocVendTestataRif = t.IDDocVendTestata), -1)
    AS IDDocVendTestataImport
FROM DocVendTestata t
LEFT JOIN PuntiVendita pv ON pv.IDPV = t.IDPV
LEFT JOIN PuntiVendita pvr ON pvr.IDPV = t.IDPVRitiro
LEFT JOIN ClientiFatt cf ON cf.IDClienteFatt = t.IDClienteFatt
LEFT JOIN Vettori v ON v.IDVettore = t.IDVettore
LEFT JOIN SchemiPagClienteFatt sp ON sp.IDSchemaPagClienteFatt = t.IDSchemaPagClienteFatt
LEFT JOIN Nazioni n1 ON n1.IDNazione = t.Cliente_IDNazione
LEFT JOIN Nazioni n2 ON n2.IDNazione = t.Cliente_FatturaPA_IDNazione;

CREATE VIEW viewDocVendRighe AS
SELECT r.*, r.Imponibile + r.Imposta AS Totale,
  a.CodArt, IFNULL(a.CodTipoVendArt, 1) AS CodTipoVendArt,
  u.Sigla AS SiglaUnitaMisura, IFNULL(u.FLImballo, 0) AS UnitaMisuraFLImballo,
  l.Lotto, l.CodTipo AS CodTipoLotto, l.DataLotto, l.DataScadenza AS DataScadenzaLotto
FROM DocVendRighe r
LEFT JOIN Articoli a ON a.IDArt = r.IDArt
LEFT JOIN UnitaMisura u ON u.IDUnitaMisura = r.IDUnitaMisura
LEFT JOIN ArticoloStoricoLotti l ON l.IDLotto = r.IDLotto;

CREATE VIEW viewDocVendRiepilogoIVA AS
SELECT ri.*, a.Codice AS CodAliquota, a.Aliquota
FROM DocVendRiepilogoIVA ri
LEFT JOIN AliquoteIVA a ON a.IDAliquotaIVA = ri.IDAliquotaIVA;

-- Article rows of customer orders, with what is left to fulfil.
CREATE VIEW viewOrdiniClienteEvasioneArticoli AS
SELECT t.IDPV, cf.Codice AS CodClienteFatt, t.Cliente_Nominativo, t.IDDocVendTestata, t.Numero, t.Data,
  t.DataConsegna, pvr.Codice AS CodPVRitiro, pvr.Descrizione AS DescrPVRitiro,
  t.Imponibile, t.Imposta, t.Acconto,
  r.NumRiga, a.CodArt, r.Descrizione, u.Sigla AS SiglaUnitaMisura, r.Quantita, r.QtaMisura,
  r.QuantitaEvasa, r.QtaMisuraEvasa, r.Quantita - r.QuantitaEvasa AS QuantitaEvadere,
  r.QtaMisura - r.QtaMisuraEvasa AS QtaMisuraEvadere, r.FLEvaso, r.Nota
FROM DocVendTestata t
JOIN DocVendRighe r ON r.IDDocVendTestata = t.IDDocVendTestata AND r.CodTipo = 1
LEFT JOIN ClientiFatt cf ON cf.IDClienteFatt = t.IDClienteFatt
LEFT JOIN PuntiVendita pvr ON pvr.IDPV = t.IDPVRitiro
LEFT JOIN Articoli a ON a.IDArt = r.IDArt
LEFT JOIN UnitaMisura u ON u.IDUnitaMisura = r.IDUnitaMisura
WHERE t.CodTipo = 1;

DELIMITER //

-- Numero -1: the next number of the year for the point of sale and type (invoices 3 and 4 share one).
CREATE PROCEDURE uspInsDocVendTestata(
  IN IDPV INT, IN IDClienteFatt INT, IN FatturaPA_CodStatoTrasm SMALLINT,
  IN Cliente_Nominativo VARCHAR(100), IN Cliente_Cognome VARCHAR(100), IN Cliente_PartitaIVA VARCHAR(20),
  IN Cliente_CodiceFiscale VARCHAR(20), IN Cliente_Indirizzo VARCHAR(100), IN Cliente_Citta VARCHAR(100),
  IN Cliente_Provincia VARCHAR(10), IN Cliente_CAP VARCHAR(10), IN Cliente_IDNazione INT,
  IN Cliente_IndirizzoEMail VARCHAR(100), IN Cliente_Telefono VARCHAR(30), IN Cliente_FatturaPA_CodTipo SMALLINT,
  IN Cliente_FatturaPA_IDNazione INT, IN Cliente_FatturaPA_Codice VARCHAR(20),
  IN Cliente_FatturaPA_CodEsigibilitaIVA SMALLINT, IN Cliente_FatturaPA_IndirizzoPEC VARCHAR(100),
  IN ClienteDest_Nominativo VARCHAR(100), IN ClienteDest_Indirizzo VARCHAR(100), IN ClienteDest_Citta VARCHAR(100),
  IN ClienteDest_Provincia VARCHAR(10), IN ClienteDest_CAP VARCHAR(10), IN ClienteDest_IndirizzoEMail VARCHAR(100),
  IN ClienteDest_Telefono VARCHAR(30), IN IDVettore INT, IN IDClienteFattDest INT, IN IDSchemaPagClienteFatt INT,
  IN IDPVRitiro INT, IN CodTipo SMALLINT, IN CodStato SMALLINT, IN CodAspettoBeni SMALLINT, IN CodTipoPorto SMALLINT,
  IN CodTipoTrasporto SMALLINT, IN DataTrasporto DATETIME(3), IN CausaleTrasporto VARCHAR(100), IN Numero BIGINT,
  IN Suffisso VARCHAR(10), IN Data DATE, IN DataConsegna DATE, IN SubTotCostoAggVal DECIMAL(19,4),
  IN SubTotCostoAggPerc DECIMAL(9,4), IN SubTotScontoVal DECIMAL(19,4), IN SubTotScontoPerc DECIMAL(9,4),
  IN ValCostiScontiSubTot DECIMAL(19,4), IN SpeseTrasportoVal DECIMAL(19,4), IN SpeseTrasportoPerc DECIMAL(9,4),
  IN SpeseTrasportoIVA DECIMAL(9,4), IN SpeseTrasportoCodIVA VARCHAR(10), IN Imponibile DECIMAL(19,4),
  IN Imposta DECIMAL(19,4), IN Acconto DECIMAL(19,4), IN Peso DECIMAL(19,4), IN NumColli INT,
  IN FLIsDocRif TINYINT(1), IN FLEsportato TINYINT(1), IN ECommEsportato TINYINT(1), IN ECommIDOrdine VARCHAR(50),
  IN ECommIDCarrello VARCHAR(50), IN ECommTrackingCode VARCHAR(100), IN Nota VARCHAR(2000),
  INOUT TimeStampCol BINARY(8), INOUT IDDocVendTestata BIGINT)
BEGIN
  IF Numero = -1 THEN
    SELECT IFNULL(MAX(t.Numero), 0) + 1 INTO Numero FROM DocVendTestata t
    WHERE t.IDPV = IDPV AND YEAR(t.Data) = YEAR(Data)
      AND (t.CodTipo = CodTipo OR (t.CodTipo IN (3, 4) AND CodTipo IN (3, 4)));
  END IF;
  INSERT INTO DocVendTestata (IDPV, IDClienteFatt, FatturaPA_CodStatoTrasm, Cliente_Nominativo, Cliente_Cognome,
    Cliente_PartitaIVA, Cliente_CodiceFiscale, Cliente_Indirizzo, Cliente_Citta, Cliente_Provincia, Cliente_CAP,
    Cliente_IDNazione, Cliente_IndirizzoEMail, Cliente_Telefono, Cliente_FatturaPA_CodTipo, Cliente_FatturaPA_IDNazione,
    Cliente_FatturaPA_Codice, Cliente_FatturaPA_CodEsigibilitaIVA, Cliente_FatturaPA_IndirizzoPEC,
    ClienteDest_Nominativo, ClienteDest_Indirizzo, ClienteDest_Citta, ClienteDest_Provincia, ClienteDest_CAP,
    ClienteDest_IndirizzoEMail, ClienteDest_Telefono, IDVettore, IDClienteFattDest, IDSchemaPagClienteFatt, IDPVRitiro,
    CodTipo, CodStato, CodAspettoBeni, CodTipoPorto, CodTipoTrasporto, DataTrasporto, CausaleTrasporto, Numero,
    Suffisso, Data, DataConsegna, SubTotCostoAggVal, SubTotCostoAggPerc, SubTotScontoVal, SubTotScontoPerc,
    ValCostiScontiSubTot, SpeseTrasportoVal, SpeseTrasportoPerc, SpeseTrasportoIVA, SpeseTrasportoCodIVA,
    Imponibile, Imposta, Acconto, Peso, NumColli, FLIsDocRif, FLEsportato, ECommEsportato, ECommIDOrdine,
    ECommIDCarrello, ECommTrackingCode, Nota)
  VALUES (IDPV, IDClienteFatt, FatturaPA_CodStatoTrasm, Cliente_Nominativo, Cliente_Cognome,
    Cliente_PartitaIVA, Cliente_CodiceFiscale, Cliente_Indirizzo, Cliente_Citta, Cliente_Provincia, Cliente_CAP,
    Cliente_IDNazione, Cliente_IndirizzoEMail, Cliente_Telefono, Cliente_FatturaPA_CodTipo, Cliente_FatturaPA_IDNazione,
    Cliente_FatturaPA_Codice, Cliente_FatturaPA_CodEsigibilitaIVA, Cliente_FatturaPA_IndirizzoPEC,
    ClienteDest_Nominativo, ClienteDest_Indirizzo, ClienteDest_Citta, ClienteDest_Provincia, ClienteDest_CAP,
    ClienteDest_IndirizzoEMail, ClienteDest_Telefono, IDVettore, IDClienteFattDest, IDSchemaPagClienteFatt, IDPVRitiro,
    CodTipo, CodStato, CodAspettoBeni, CodTipoPorto, CodTipoTrasporto, DataTrasporto, CausaleTrasporto, Numero,
    IFNULL(Suffisso, ''), Data, DataConsegna, SubTotCostoAggVal, SubTotCostoAggPerc, SubTotScontoVal, SubTotScontoPerc,
    ValCostiScontiSubTot, SpeseTrasportoVal, SpeseTrasportoPerc, SpeseTrasportoIVA, SpeseTrasportoCodIVA,
    Imponibile, Imposta, Acconto, Peso, NumColli, FLIsDocRif, FLEsportato, ECommEsportato, ECommIDOrdine,
    ECommIDCarrello, ECommTrackingCode, Nota);
  SET IDDocVendTestata = LAST_INSERT_ID();
  SELECT t.TimeStampCol INTO TimeStampCol FROM DocVendTestata t WHERE t.IDDocVendTestata = IDDocVendTestata;
END//

CREATE PROCEDURE uspUpdDocVendTestata(
  IN IDDocVendTestata BIGINT, IN IDPV INT, IN IDClienteFatt INT, IN FatturaPA_CodStatoTrasm SMALLINT,
  IN Cliente_Nominativo VARCHAR(100), IN Cliente_Cognome VARCHAR(100), IN Cliente_PartitaIVA VARCHAR(20),
  IN Cliente_CodiceFiscale VARCHAR(20), IN Cliente_Indirizzo VARCHAR(100), IN Cliente_Citta VARCHAR(100),
  IN Cliente_Provincia VARCHAR(10), IN Cliente_CAP VARCHAR(10), IN Cliente_IDNazione INT,
  IN Cliente_IndirizzoEMail VARCHAR(100), IN Cliente_Telefono VARCHAR(30), IN Cliente_FatturaPA_CodTipo SMALLINT,
  IN Cliente_FatturaPA_IDNazione INT, IN Cliente_FatturaPA_Codice VARCHAR(20),
  IN Cliente_FatturaPA_CodEsigibilitaIVA SMALLINT, IN Cliente_FatturaPA_IndirizzoPEC VARCHAR(100),
  IN ClienteDest_Nominativo VARCHAR(100), IN ClienteDest_Indirizzo VARCHAR(100), IN ClienteDest_Citta VARCHAR(100),
  IN ClienteDest_Provincia VARCHAR(10), IN ClienteDest_CAP VARCHAR(10), IN ClienteDest_IndirizzoEMail VARCHAR(100),
  IN ClienteDest_Telefono VARCHAR(30), IN IDVettore INT, IN IDClienteFattDest INT, IN IDSchemaPagClienteFatt INT,
  IN IDPVRitiro INT, IN CodTipo SMALLINT, IN CodStato SMALLINT, IN CodAspettoBeni SMALLINT, IN CodTipoPorto SMALLINT,
  IN CodTipoTrasporto SMALLINT, IN DataTrasporto DATETIME(3), IN CausaleTrasporto VARCHAR(100), IN Numero BIGINT,
  IN Suffisso VARCHAR(10), IN Data DATE, IN DataConsegna DATE, IN SubTotCostoAggVal DECIMAL(19,4),
  IN SubTotCostoAggPerc DECIMAL(9,4), IN SubTotScontoVal DECIMAL(19,4), IN SubTotScontoPerc DECIMAL(9,4),
  IN ValCostiScontiSubTot DECIMAL(19,4), IN SpeseTrasportoVal DECIMAL(19,4), IN SpeseTrasportoPerc DECIMAL(9,4),
  IN SpeseTrasportoIVA DECIMAL(9,4), IN SpeseTrasportoCodIVA VARCHAR(10), IN Imponibile DECIMAL(19,4),
  IN Imposta DECIMAL(19,4), IN Acconto DECIMAL(19,4), IN Peso DECIMAL(19,4), IN NumColli INT,
  IN FLIsDocRif TINYINT(1), IN FLEsportato TINYINT(1), IN ECommEsportato TINYINT(1), IN ECommIDOrdine VARCHAR(50),
  IN ECommIDCarrello VARCHAR(50), IN ECommTrackingCode VARCHAR(100), IN Nota VARCHAR(2000),
  IN OriginalTimeStampCol BINARY(8), INOUT TimeStampCol BINARY(8))
BEGIN
  UPDATE DocVendTestata t SET t.IDPV = IDPV, t.IDClienteFatt = IDClienteFatt,
    t.FatturaPA_CodStatoTrasm = FatturaPA_CodStatoTrasm, t.Cliente_Nominativo = Cliente_Nominativo,
    t.Cliente_Cognome = Cliente_Cognome, t.Cliente_PartitaIVA = Cliente_PartitaIVA,
    t.Cliente_CodiceFiscale = Cliente_CodiceFiscale, t.Cliente_Indirizzo = Cliente_Indirizzo,
    t.Cliente_Citta = Cliente_Citta, t.Cliente_Provincia = Cliente_Provincia, t.Cliente_CAP = Cliente_CAP,
    t.Cliente_IDNazione = Cliente_IDNazione, t.Cliente_IndirizzoEMail = Cliente_IndirizzoEMail,
    t.Cliente_Telefono = Cliente_Telefono, t.Cliente_FatturaPA_CodTipo = Cliente_FatturaPA_CodTipo,
    t.Cliente_FatturaPA_IDNazione = Cliente_FatturaPA_IDNazione, t.Cliente_FatturaPA_Codice = Cliente_FatturaPA_Codice,
    t.Cliente_FatturaPA_CodEsigibilitaIVA = Cliente_FatturaPA_CodEsigibilitaIVA,
    t.Cliente_FatturaPA_IndirizzoPEC = Cliente_FatturaPA_IndirizzoPEC,
    t.ClienteDest_Nominativo = ClienteDest_Nominativo, t.ClienteDest_Indirizzo = ClienteDest_Indirizzo,
    t.ClienteDest_Citta = ClienteDest_Citta, t.ClienteDest_Provincia = ClienteDest_Provincia,
    t.ClienteDest_CAP = ClienteDest_CAP, t.ClienteDest_IndirizzoEMail = ClienteDest_IndirizzoEMail,
    t.ClienteDest_Telefono = ClienteDest_Telefono, t.IDVettore = IDVettore, t.IDClienteFattDest = IDClienteFattDest,
    t.IDSchemaPagClienteFatt = IDSchemaPagClienteFatt, t.IDPVRitiro = IDPVRitiro, t.CodTipo = CodTipo,
    t.CodStato = CodStato, t.CodAspettoBeni = CodAspettoBeni, t.CodTipoPorto = CodTipoPorto,
    t.CodTipoTrasporto = CodTipoTrasporto, t.DataTrasporto = DataTrasporto, t.CausaleTrasporto = CausaleTrasporto,
    t.Numero = Numero, t.Suffisso = IFNULL(Suffisso, ''), t.Data = Data, t.DataConsegna = DataConsegna,
    t.SubTotCostoAggVal = SubTotCostoAggVal, t.SubTotCostoAggPerc = SubTotCostoAggPerc,
    t.SubTotScontoVal = SubTotScontoVal, t.SubTotScontoPerc = SubTotScontoPerc,
    t.ValCostiScontiSubTot = ValCostiScontiSubTot, t.SpeseTrasportoVal = SpeseTrasportoVal,
    t.SpeseTrasportoPerc = SpeseTrasportoPerc, t.SpeseTrasportoIVA = SpeseTrasportoIVA,
    t.SpeseTrasportoCodIVA = SpeseTrasportoCodIVA, t.Imponibile = Imponibile, t.Imposta = Imposta,
    t.Acconto = Acconto, t.Peso = Peso, t.NumColli = NumColli, t.FLIsDocRif = FLIsDocRif,
    t.FLEsportato = FLEsportato, t.ECommEsportato = ECommEsportato, t.ECommIDOrdine = ECommIDOrdine,
    t.ECommIDCarrello = ECommIDCarrello, t.ECommTrackingCode = ECommTrackingCode, t.Nota = Nota
  WHERE t.IDDocVendTestata = IDDocVendTestata AND t.TimeStampCol = OriginalTimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocVendTestata: record changed or deleted by another user';
  END IF;
  SELECT t.TimeStampCol INTO TimeStampCol FROM DocVendTestata t WHERE t.IDDocVendTestata = IDDocVendTestata;
END//

-- Takes the document's rows and VAT summary with it.
CREATE PROCEDURE uspDelDocVendTestata(IN IDDocVendTestata BIGINT, IN TimeStampCol BINARY(8))
BEGIN
  DELETE FROM DocVendTestata
  WHERE DocVendTestata.IDDocVendTestata = IDDocVendTestata AND DocVendTestata.TimeStampCol = TimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocVendTestata: record changed or deleted by another user';
  END IF;
  DELETE FROM DocVendRighe WHERE DocVendRighe.IDDocVendTestata = IDDocVendTestata;
  DELETE FROM DocVendRiepilogoIVA WHERE DocVendRiepilogoIVA.IDDocVendTestata = IDDocVendTestata;
END//

CREATE PROCEDURE uspInsDocVendRighe(
  IN IDDocVendTestata BIGINT, IN NumRiga INT, IN CodTipo SMALLINT, IN IDArt INT, IN IDLotto BIGINT,
  IN Descrizione VARCHAR(255), IN CodAliquotaIVA VARCHAR(10), IN AliquotaIVA DECIMAL(9,4), IN Prezzo DECIMAL(19,4),
  IN ScontoVal DECIMAL(19,4), IN ScontoPerc VARCHAR(30), IN CostoAggVal DECIMAL(19,4), IN CostoAggPerc DECIMAL(9,4),
  IN PrezzoNetto DECIMAL(19,4), IN PezziImballo INT, IN IDUnitaMisura INT, IN Quantita DECIMAL(19,4),
  IN QtaMisura DECIMAL(19,4), IN Imponibile DECIMAL(19,4), IN Imposta DECIMAL(19,4), IN IDScontrino BIGINT,
  IN IDDocVendTestataRif BIGINT, IN NumRigaRif INT, IN Nota VARCHAR(2000), IN CodOmaggio SMALLINT,
  INOUT TimeStampCol BINARY(8))
BEGIN
  INSERT INTO DocVendRighe (IDDocVendTestata, NumRiga, CodTipo, IDArt, IDLotto, Descrizione, CodAliquotaIVA,
    AliquotaIVA, Prezzo, ScontoVal, ScontoPerc, CostoAggVal, CostoAggPerc, PrezzoNetto, PezziImballo, IDUnitaMisura,
    Quantita, QtaMisura, Imponibile, Imposta, IDScontrino, IDDocVendTestataRif, NumRigaRif, Nota, CodOmaggio)
  VALUES (IDDocVendTestata, NumRiga, CodTipo, IDArt, IDLotto, Descrizione, CodAliquotaIVA,
    AliquotaIVA, Prezzo, ScontoVal, ScontoPerc, CostoAggVal, CostoAggPerc, PrezzoNetto, PezziImballo, IDUnitaMisura,
    Quantita, QtaMisura, Imponibile, Imposta, IDScontrino, IDDocVendTestataRif, NumRigaRif, Nota, CodOmaggio);
  SELECT r.TimeStampCol INTO TimeStampCol FROM DocVendRighe r
  WHERE r.IDDocVendTestata = IDDocVendTestata AND r.NumRiga = NumRiga;
END//

CREATE PROCEDURE uspUpdDocVendRighe(
  IN IDDocVendTestata BIGINT, IN NumRiga INT, IN CodTipo SMALLINT, IN IDArt INT, IN IDLotto BIGINT,
  IN Descrizione VARCHAR(255), IN CodAliquotaIVA VARCHAR(10), IN AliquotaIVA DECIMAL(9,4), IN Prezzo DECIMAL(19,4),
  IN ScontoVal DECIMAL(19,4), IN ScontoPerc VARCHAR(30), IN CostoAggVal DECIMAL(19,4), IN CostoAggPerc DECIMAL(9,4),
  IN PrezzoNetto DECIMAL(19,4), IN PezziImballo INT, IN IDUnitaMisura INT, IN Quantita DECIMAL(19,4),
  IN QtaMisura DECIMAL(19,4), IN Imponibile DECIMAL(19,4), IN Imposta DECIMAL(19,4), IN IDScontrino BIGINT,
  IN IDDocVendTestataRif BIGINT, IN NumRigaRif INT, IN Nota VARCHAR(2000), IN CodOmaggio SMALLINT,
  IN OriginalTimeStampCol BINARY(8), INOUT TimeStampCol BINARY(8))
BEGIN
  UPDATE DocVendRighe r SET r.CodTipo = CodTipo, r.IDArt = IDArt, r.IDLotto = IDLotto, r.Descrizione = Descrizione,
    r.CodAliquotaIVA = CodAliquotaIVA, r.AliquotaIVA = AliquotaIVA, r.Prezzo = Prezzo, r.ScontoVal = ScontoVal,
    r.ScontoPerc = ScontoPerc, r.CostoAggVal = CostoAggVal, r.CostoAggPerc = CostoAggPerc, r.PrezzoNetto = PrezzoNetto,
    r.PezziImballo = PezziImballo, r.IDUnitaMisura = IDUnitaMisura, r.Quantita = Quantita, r.QtaMisura = QtaMisura,
    r.Imponibile = Imponibile, r.Imposta = Imposta, r.IDScontrino = IDScontrino,
    r.IDDocVendTestataRif = IDDocVendTestataRif, r.NumRigaRif = NumRigaRif, r.Nota = Nota, r.CodOmaggio = CodOmaggio
  WHERE r.IDDocVendTestata = IDDocVendTestata AND r.NumRiga = NumRiga AND r.TimeStampCol = OriginalTimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocVendRighe: record changed or deleted by another user';
  END IF;
  SELECT r.TimeStampCol INTO TimeStampCol FROM DocVendRighe r
  WHERE r.IDDocVendTestata = IDDocVendTestata AND r.NumRiga = NumRiga;
END//

CREATE PROCEDURE uspDelDocVendRighe(IN IDDocVendTestata BIGINT, IN NumRiga INT, IN TimeStampCol BINARY(8))
BEGIN
  DELETE FROM DocVendRighe WHERE DocVendRighe.IDDocVendTestata = IDDocVendTestata
    AND DocVendRighe.NumRiga = NumRiga AND DocVendRighe.TimeStampCol = TimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DocVendRighe: record changed or deleted by another user';
  END IF;
END//

CREATE PROCEDURE uspInsDocVendRiepilogoIVA(IN IDDocVendTestata BIGINT, IN IDAliquotaIVA INT,
  IN Imponibile DECIMAL(19,4), IN Imposta DECIMAL(19,4), INOUT TimeStampCol BINARY(8))
BEGIN
  INSERT INTO DocVendRiepilogoIVA (IDDocVendTestata, IDAliquotaIVA, Imponibile, Imposta)
  VALUES (IDDocVendTestata, IDAliquotaIVA, Imponibile, Imposta);
  SELECT ri.TimeStampCol INTO TimeStampCol FROM DocVendRiepilogoIVA ri
  WHERE ri.IDDocVendTestata = IDDocVendTestata AND ri.IDAliquotaIVA = IDAliquotaIVA;
END//

-- VAT summary from the document's rows, one row per rate, as LogicaGestDoc.CalcolaRiepilogoIVA
-- works it out: rows other than notes and gifts, each with its share of the subtotal costs and
-- discounts; transport, when positive, under its own rate. Amounts include VAT.
CREATE PROCEDURE uspGetDocVendCastellettoIVA(IN IDDocVendTestata BIGINT)
BEGIN
  DECLARE Merce, Costi, Trasp DECIMAL(38,10) DEFAULT 0;
  DECLARE TraspIVA DECIMAL(9,4) DEFAULT 0;
  DECLARE TraspCodIVA VARCHAR(10) DEFAULT '';
  SELECT IFNULL(SUM(r.Imponibile + r.Imposta), 0) INTO Merce FROM DocVendRighe r
  WHERE r.IDDocVendTestata = IDDocVendTestata AND r.CodTipo IN (1, 2) AND r.CodOmaggio = 0;
  SELECT t.ValCostiScontiSubTot,
    IF(t.SpeseTrasportoPerc <> 0, ROUND(Merce * t.SpeseTrasportoPerc / 100, 2), 0) + t.SpeseTrasportoVal,
    t.SpeseTrasportoIVA, IFNULL(t.SpeseTrasportoCodIVA, '')
  INTO Costi, Trasp, TraspIVA, TraspCodIVA
  FROM DocVendTestata t WHERE t.IDDocVendTestata = IDDocVendTestata;
  SELECT a.IDAliquotaIVA, a.Codice AS CodAliquota, a.Aliquota,
    ROUND(SUM(x.Totale * 100 / (100 + a.Aliquota)), 2) AS Imponibile,
    ROUND(SUM(x.Totale), 2) - ROUND(SUM(x.Totale * 100 / (100 + a.Aliquota)), 2) AS Imposta,
    ROUND(SUM(x.Totale), 2) AS Totale
  FROM (
    SELECT r.AliquotaIVA AS Aliquota, r.CodAliquotaIVA AS Codice,
      IF(ROUND(r.Imponibile + r.Imposta, 2) <> 0 AND Merce <> 0,
         ROUND(r.Imponibile + r.Imposta, 2) * (1 + Costi / Merce), 0) AS Totale
    FROM DocVendRighe r
    WHERE r.IDDocVendTestata = IDDocVendTestata AND r.CodTipo <> 3 AND r.CodOmaggio = 0
    UNION ALL
    SELECT TraspIVA, TraspCodIVA, Trasp FROM DUAL WHERE Trasp > 0
  ) x
  JOIN AliquoteIVA a ON a.Aliquota = x.Aliquota AND a.Codice = x.Codice
  GROUP BY a.IDAliquotaIVA, a.Codice, a.Aliquota
  ORDER BY a.IDAliquotaIVA;
END//

-- The documents the rows of a document refer to; IDs from 999000000000000000 up are stock
-- transfers (ID + 999000000000000000).
CREATE PROCEDURE uspGetElencoDocVendRif(IN IDDocVendTestata BIGINT)
BEGIN
  IF NOT EXISTS (SELECT 1 FROM DocVendRighe r WHERE r.IDDocVendTestata = IDDocVendTestata
                 AND r.IDDocVendTestataRif >= 999000000000000000) THEN
    SELECT d.IDDocVendTestata, d.CodTipo, v.DescrTipo, d.Numero, d.Suffisso, d.Data, d.Imponibile, d.Imposta, d.Nota
    FROM DocVendTestata d JOIN viewDocVendTestata v ON v.IDDocVendTestata = d.IDDocVendTestata
    WHERE d.IDDocVendTestata IN (SELECT r.IDDocVendTestataRif FROM DocVendRighe r WHERE r.IDDocVendTestata = IDDocVendTestata)
    ORDER BY d.Data, d.IDDocVendTestata;
  ELSE
    SELECT d.IDDocVendTestata, d.CodTipo, v.DescrTipo, d.Numero, d.Suffisso, d.Data, d.Imponibile, d.Imposta, d.Nota
    FROM DocVendTestata d JOIN viewDocVendTestata v ON v.IDDocVendTestata = d.IDDocVendTestata
    WHERE d.IDDocVendTestata IN (SELECT r.IDDocVendTestataRif FROM DocVendRighe r WHERE r.IDDocVendTestata = IDDocVendTestata)
    UNION ALL
    SELECT m.IDDocTrasfMerciTestata + 999000000000000000, 0, 'Trasferimento Merci', m.Numero, m.Suffisso, m.Data,
      m.Imponibile, m.Imposta, m.Nota
    FROM DocTrasfMerciTestata m
    WHERE m.IDDocTrasfMerciTestata + 999000000000000000 IN
      (SELECT r.IDDocVendTestataRif FROM DocVendRighe r WHERE r.IDDocVendTestata = IDDocVendTestata)
    ORDER BY 6, 1;
  END IF;
END//

-- Documents that no row refers to any more lose their reference flag; an order closed by the
-- reference goes back to Pronto (all article rows fulfilled) or Aperto.
CREATE PROCEDURE uspCheckDocVendRifConsistence(IN IDsDocVendTestate VARCHAR(8000), IN IDsDocTrasfMerciTestata VARCHAR(8000))
BEGIN
  IF IFNULL(IDsDocVendTestate, '') <> '' THEN
    UPDATE DocVendTestata t SET t.FLIsDocRif = 0,
      t.CodStato = CASE WHEN t.CodTipo = 1 AND t.CodStato = 3 THEN
        IF(EXISTS (SELECT 1 FROM DocVendRighe o WHERE o.IDDocVendTestata = t.IDDocVendTestata
                   AND o.CodTipo = 1 AND o.FLEvaso = 0), 1, 2) ELSE t.CodStato END
    WHERE ufnInCsv(IDsDocVendTestate, t.IDDocVendTestata) AND t.FLIsDocRif = 1
      AND NOT EXISTS (SELECT 1 FROM DocVendRighe r WHERE r.IDDocVendTestataRif = t.IDDocVendTestata);
  END IF;
  IF IFNULL(IDsDocTrasfMerciTestata, '') <> '' THEN
    UPDATE DocTrasfMerciTestata m SET m.FLIsDocRif = 0
    WHERE ufnInCsv(IDsDocTrasfMerciTestata, m.IDDocTrasfMerciTestata) AND m.FLIsDocRif = 1
      AND NOT EXISTS (SELECT 1 FROM DocVendRighe r
                      WHERE r.IDDocVendTestataRif = m.IDDocTrasfMerciTestata + 999000000000000000);
  END IF;
END//

DELIMITER ;
