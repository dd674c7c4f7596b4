-- Received e-invoices (FatturaPA): header, rows, payment terms.

CREATE TABLE FatturaPA_Testata (
  IDFatturaPA BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  CodStato SMALLINT NOT NULL DEFAULT 999,
  CodTipo SMALLINT NOT NULL DEFAULT 1,
  Data DATE NOT NULL,
  Numero VARCHAR(20) NULL DEFAULT '',
  Divisa VARCHAR(3) NULL DEFAULT 'EUR',
  MaggiorazioneVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  MaggiorazionePerc DECIMAL(19,4) NOT NULL DEFAULT 0,
  ScontoVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  ScontoPerc VARCHAR(30) NULL DEFAULT '',
  ImportoTotale DECIMAL(19,4) NOT NULL DEFAULT 0,
  Arrotondamento DECIMAL(19,4) NOT NULL DEFAULT 0,
  Causale TEXT NULL,
  FLArt73 TINYINT(1) NOT NULL DEFAULT 0,
  Trasmittente_IDPaese INT NOT NULL DEFAULT -1,
  Trasmittente_IDCodice VARCHAR(28) NULL DEFAULT '',
  Trasmittente_Telefono VARCHAR(12) NULL DEFAULT '',
  Trasmittente_EMail VARCHAR(256) NULL DEFAULT '',
  ProgressivoInvio VARCHAR(10) NULL DEFAULT '',
  Destinatario_Codice VARCHAR(7) NULL DEFAULT '',
  Destinatario_IndirizzoPEC VARCHAR(256) NULL DEFAULT '',
  IDFornitore INT NOT NULL DEFAULT -1,
  Cedente_IDPaese INT NOT NULL DEFAULT -1,
  Cedente_IDCodice VARCHAR(28) NULL DEFAULT '',
  Cedente_CodiceFiscale VARCHAR(16) NULL DEFAULT '',
  Cedente_Denominazione VARCHAR(80) NULL DEFAULT '',
  Cedente_Nome VARCHAR(60) NULL DEFAULT '',
  Cedente_Cognome VARCHAR(60) NULL DEFAULT '',
  Cedente_Titolo VARCHAR(10) NULL DEFAULT '',
  Cedente_SedeIndirizzo VARCHAR(60) NULL DEFAULT '',
  Cedente_SedeCAP VARCHAR(5) NULL DEFAULT '',
  Cedente_SedeComune VARCHAR(60) NULL DEFAULT '',
  Cedente_SedeProvincia VARCHAR(2) NULL DEFAULT '',
  Cedente_SedeIDNazione INT NOT NULL DEFAULT -1,
  IDPV INT NOT NULL DEFAULT -1,
  Committente_IDPaese INT NOT NULL DEFAULT -1,
  Committente_IDCodice VARCHAR(28) NULL DEFAULT '',
  Committente_CodiceFiscale VARCHAR(16) NULL DEFAULT '',
  Committente_Denominazione VARCHAR(80) NULL DEFAULT '',
  Committente_Nome VARCHAR(60) NULL DEFAULT '',
  Committente_Cognome VARCHAR(60) NULL DEFAULT '',
  Committente_Titolo VARCHAR(10) NULL DEFAULT '',
  Committente_SedeIndirizzo VARCHAR(60) NULL DEFAULT '',
  Committente_SedeCAP VARCHAR(5) NULL DEFAULT '',
  Committente_SedeComune VARCHAR(60) NULL DEFAULT '',
  Committente_SedeProvincia VARCHAR(2) NULL DEFAULT '',
  Committente_SedeIDNazione INT NOT NULL DEFAULT -1,
  Nota TEXT NULL,
  TimeStampCol BINARY(8) NULL,
  KEY ixFatturaPA_Testata_Doc (CodTipo, Numero, Data)
);

CREATE TABLE FatturaPA_Riga (
  IDFatturaPA BIGINT NOT NULL,
  NumRiga INT NOT NULL,
  CodiceArt VARCHAR(20) NULL DEFAULT '',
  CodiceEAN VARCHAR(13) NULL DEFAULT '',
  Descrizione VARCHAR(800) NULL DEFAULT '',
  Quantita DECIMAL(18,2) NOT NULL DEFAULT 0,
  UnitaMisura VARCHAR(10) NULL DEFAULT '',
  DataInizioPeriodo DATE NOT NULL DEFAULT '1900-01-01',
  DataFinePeriodo DATE NOT NULL DEFAULT '1900-01-01',
  PrezzoUnitario DECIMAL(18,2) NOT NULL DEFAULT 0,
  MaggiorazioneVal DECIMAL(18,2) NOT NULL DEFAULT 0,
  MaggiorazionePerc DECIMAL(18,2) NOT NULL DEFAULT 0,
  ScontoVal DECIMAL(18,2) NOT NULL DEFAULT 0,
  ScontoPerc VARCHAR(30) NULL DEFAULT '',
  AliquotaIVA DECIMAL(18,2) NOT NULL DEFAULT 0,
  PrezzoTotale DECIMAL(18,2) NOT NULL DEFAULT 0,
  TimeStampCol BINARY(8) NULL,
  PRIMARY KEY (IDFatturaPA, NumRiga),
  CONSTRAINT fkFatturaPA_Riga FOREIGN KEY (IDFatturaPA) REFERENCES FatturaPA_Testata (IDFatturaPA) ON DELETE CASCADE
);

-- Decode tables of the payment terms (SdI codes TP01-TP03, MP01-MP22).
CREATE TABLE FatturaPA_CondizioniPagamenti (
  CodCondizione TINYINT NOT NULL PRIMARY KEY,
  Descrizione VARCHAR(60) NULL DEFAULT ''
);
INSERT INTO FatturaPA_CondizioniPagamenti VALUES
  (1, 'TP01 pagamento a rate'), (2, 'TP02 pagamento completo'), (3, 'TP03 anticipo');

CREATE TABLE FatturaPA_ModalitaPagamenti (
  CodModalita TINYINT NOT NULL PRIMARY KEY,
  Descrizione VARCHAR(60) NULL DEFAULT ''
);
INSERT INTO FatturaPA_ModalitaPagamenti VALUES
  (1, 'MP01 contanti'), (2, 'MP02 assegno'), (3, 'MP03 assegno circolare'), (4, 'MP04 contanti presso Tesoreria'),
  (5, 'MP05 bonifico'), (6, 'MP06 vaglia cambiario'), (7, 'MP07 bollettino bancario'), (8, 'MP08 carta di pagamento'),
  (9, 'MP09 RID'), (10, 'MP10 RID utenze'), (11, 'MP11 RID veloce'), (12, 'MP12 RIBA'), (13, 'MP13 MAV'),
  (14, 'MP14 quietanza erario'), (15, 'MP15 giroconto su conti di contabilità speciale'),
  (16, 'MP16 domiciliazione bancaria'), (17, 'MP17 domiciliazione postale'), (18, 'MP18 bollettino di c/c postale'),
  (19, 'MP19 SEPA Direct Debit'), (20, 'MP20 SEPA Direct Debit CORE'), (21, 'MP21 SEPA Direct Debit B2B'),
  (22, 'MP22 trattenuta su somme già riscosse');

CREATE TABLE FatturaPA_Pagamento (
  IDFatturaPAPagamento BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  IDFatturaPA BIGINT NOT NULL,
  CodCondizione TINYINT NOT NULL DEFAULT 2,
  Beneficiario VARCHAR(80) NULL DEFAULT '',
  CodModalita TINYINT NOT NULL DEFAULT 1,
  DataRifTermini DATE NOT NULL DEFAULT '1900-01-01',
  GGTermini SMALLINT NOT NULL DEFAULT 0,
  DataScadenza DATE NOT NULL DEFAULT '1900-01-01',
  Importo DECIMAL(15,2) NOT NULL DEFAULT 0,
  IBAN VARCHAR(34) NULL DEFAULT '',
  ABI VARCHAR(5) NULL DEFAULT '',
  CAB VARCHAR(5) NULL DEFAULT '',
  ScontoPagAnticipato DECIMAL(15,2) NOT NULL DEFAULT 0,
  DataLimitePagAnticipato DATE NOT NULL DEFAULT '1900-01-01',
  PenalitaPagRitardato DECIMAL(15,2) NOT NULL DEFAULT 0,
  DataDecorrenzaPenale DATE NOT NULL DEFAULT '1900-01-01',
  Codice VARCHAR(60) NULL DEFAULT '',
  TimeStampCol BINARY(8) NULL,
  CONSTRAINT fkFatturaPA_Pagamento FOREIGN KEY (IDFatturaPA) REFERENCES FatturaPA_Testata (IDFatturaPA) ON DELETE CASCADE
);

DELIMITER //
CREATE TRIGGER trgFatturaPA_Testata_Ins BEFORE INSERT ON FatturaPA_Testata FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
CREATE TRIGGER trgFatturaPA_Testata_Upd BEFORE UPDATE ON FatturaPA_Testata FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
CREATE TRIGGER trgFatturaPA_Riga_Ins BEFORE INSERT ON FatturaPA_Riga FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
CREATE TRIGGER trgFatturaPA_Riga_Upd BEFORE UPDATE ON FatturaPA_Riga FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
CREATE TRIGGER trgFatturaPA_Pagamento_Ins BEFORE INSERT ON FatturaPA_Pagamento FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
CREATE TRIGGER trgFatturaPA_Pagamento_Upd BEFORE UPDATE ON FatturaPA_Pagamento FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();//
DELIMITER ;

CREATE VIEW viewFatturaPA_Testata AS
SELECT t.*,
  CASE t.CodTipo WHEN 1 THEN 'Fattura' WHEN 2 THEN 'Acconto/Anticipo su fattura' WHEN 3 THEN 'Acconto/Anticipo su parcella'
    WHEN 4 THEN 'Nota di Credito' WHEN 5 THEN 'Nota di Debito' WHEN 6 THEN 'Parcella' ELSE '' END AS DescrTipo,
  CASE t.CodStato WHEN 1 THEN 'Verificato/Trasmesso' WHEN 999 THEN 'Da verificare' ELSE '' END AS DescrStato,
  IFNULL(f.RagioneSociale, '') AS Fornitore,
  IFNULL(pv.Descrizione, '') AS PuntoVendita
FROM FatturaPA_Testata t
LEFT JOIN Fornitori f ON f.IDFornitore = t.IDFornitore
LEFT JOIN PuntiVendita pv ON pv.IDPV = t.IDPV;

CREATE VIEW viewFatturaPA_Riga AS
SELECT r.* FROM FatturaPA_Riga r;

CREATE VIEW viewFatturaPA_Pagamento AS
SELECT p.*,
  IFNULL(c.Descrizione, '') AS DescrCondizione,
  IFNULL(m.Descrizione, '') AS DescrModalita
FROM FatturaPA_Pagamento p
LEFT JOIN FatturaPA_CondizioniPagamenti c ON c.CodCondizione = p.CodCondizione
LEFT JOIN FatturaPA_ModalitaPagamenti m ON m.CodModalita = p.CodModalita;

DELIMITER //
CREATE PROCEDURE uspInsFatturaPATestata(
  CodStato SMALLINT, CodTipo SMALLINT, Data DATE, Numero VARCHAR(20), Divisa VARCHAR(3),
  MaggiorazioneVal DECIMAL(19,4), MaggiorazionePerc DECIMAL(19,4), ScontoVal DECIMAL(19,4), ScontoPerc VARCHAR(30),
  ImportoTotale DECIMAL(19,4), Arrotondamento DECIMAL(19,4), Causale TEXT, FLArt73 TINYINT(1),
  Trasmittente_IDPaese INT, Trasmittente_IDCodice VARCHAR(28), Trasmittente_Telefono VARCHAR(12), Trasmittente_EMail VARCHAR(256),
  ProgressivoInvio VARCHAR(10), Destinatario_Codice VARCHAR(7), Destinatario_IndirizzoPEC VARCHAR(256),
  IDFornitore INT, Cedente_IDPaese INT, Cedente_IDCodice VARCHAR(28), Cedente_CodiceFiscale VARCHAR(16),
  Cedente_Denominazione VARCHAR(80), Cedente_Nome VARCHAR(60), Cedente_Cognome VARCHAR(60), Cedente_Titolo VARCHAR(10),
  Cedente_SedeIndirizzo VARCHAR(60), Cedente_SedeCAP VARCHAR(5), Cedente_SedeComune VARCHAR(60), Cedente_SedeProvincia VARCHAR(2),
  Cedente_SedeIDNazione INT, IDPV INT,
  Committente_IDPaese INT, Committente_IDCodice VARCHAR(28), Committente_CodiceFiscale VARCHAR(16),
  Committente_Denominazione VARCHAR(80), Committente_Nome VARCHAR(60), Committente_Cognome VARCHAR(60), Committente_Titolo VARCHAR(10),
  Committente_SedeIndirizzo VARCHAR(60), Committente_SedeCAP VARCHAR(5), Committente_SedeComune VARCHAR(60),
  Committente_SedeProvincia VARCHAR(2), Committente_SedeIDNazione INT,
  INOUT TimeStampCol BINARY(8), INOUT IDFatturaPA BIGINT)
BEGIN
  INSERT INTO FatturaPA_Testata (CodStato, CodTipo, Data, Numero, Divisa, MaggiorazioneVal, MaggiorazionePerc, ScontoVal, ScontoPerc,
    ImportoTotale, Arrotondamento, Causale, FLArt73, Trasmittente_IDPaese, Trasmittente_IDCodice, Trasmittente_Telefono, Trasmittente_EMail,
    ProgressivoInvio, Destinatario_Codice, Destinatario_IndirizzoPEC, IDFornitore, Cedente_IDPaese, Cedente_IDCodice, Cedente_CodiceFiscale,
    Cedente_Denominazione, Cedente_Nome, Cedente_Cognome, Cedente_Titolo, Cedente_SedeIndirizzo, Cedente_SedeCAP, Cedente_SedeComune,
    Cedente_SedeProvincia, Cedente_SedeIDNazione, IDPV, Committente_IDPaese, Committente_IDCodice, Committente_CodiceFiscale,
    Committente_Denominazione, Committente_Nome, Committente_Cognome, Committente_Titolo, Committente_SedeIndirizzo, Committente_SedeCAP,
    Committente_SedeComune, Committente_SedeProvincia, Committente_SedeIDNazione)
  VALUES (CodStato, CodTipo, Data, Numero, Divisa, MaggiorazioneVal, MaggiorazionePerc, ScontoVal, ScontoPerc,
    ImportoTotale, Arrotondamento, Causale, FLArt73, Trasmittente_IDPaese, Trasmittente_IDCodice, Trasmittente_Telefono,
    Trasmittente_EMail, ProgressivoInvio, Destinatario_Codice, Destinatario_IndirizzoPEC,
    IDFornitore, Cedente_IDPaese, Cedente_IDCodice, Cedente_CodiceFiscale,
    Cedente_Denominazione, Cedente_Nome, Cedente_Cognome, Cedente_Titolo,
    Cedente_SedeIndirizzo, Cedente_SedeCAP, Cedente_SedeComune, Cedente_SedeProvincia,
    Cedente_SedeIDNazione, IDPV, Committente_IDPaese, Committente_IDCodice, Committente_CodiceFiscale,
    Committente_Denominazione, Committente_Nome, Committente_Cognome, Committente_Titolo,
    Committente_SedeIndirizzo, Committente_SedeCAP, Committente_SedeComune,
    Committente_SedeProvincia, Committente_SedeIDNazione);
  SET IDFatturaPA = LAST_INSERT_ID();
  SELECT t.TimeStampCol INTO TimeStampCol FROM FatturaPA_Testata t WHERE t.IDFatturaPA = IDFatturaPA;
END//

CREATE PROCEDURE uspUpdFatturaPATestata(
  IDFatturaPA BIGINT,
  CodStato SMALLINT, CodTipo SMALLINT, Data DATE, Numero VARCHAR(20), Divisa VARCHAR(3),
  MaggiorazioneVal DECIMAL(19,4), MaggiorazionePerc DECIMAL(19,4), ScontoVal DECIMAL(19,4), ScontoPerc VARCHAR(30),
  ImportoTotale DECIMAL(19,4), Arrotondamento DECIMAL(19,4), Causale TEXT, FLArt73 TINYINT(1),
  Trasmittente_IDPaese INT, Trasmittente_IDCodice VARCHAR(28), Trasmittente_Telefono VARCHAR(12), Trasmittente_EMail VARCHAR(256),
  ProgressivoInvio VARCHAR(10), Destinatario_Codice VARCHAR(7), Destinatario_IndirizzoPEC VARCHAR(256),
  IDFornitore INT, Cedente_IDPaese INT, Cedente_IDCodice VARCHAR(28), Cedente_CodiceFiscale VARCHAR(16),
  Cedente_Denominazione VARCHAR(80), Cedente_Nome VARCHAR(60), Cedente_Cognome VARCHAR(60), Cedente_Titolo VARCHAR(10),
  Cedente_SedeIndirizzo VARCHAR(60), Cedente_SedeCAP VARCHAR(5), Cedente_SedeComune VARCHAR(60), Cedente_SedeProvincia VARCHAR(2),
  Cedente_SedeIDNazione INT, IDPV INT,
  Committente_IDPaese INT, Committente_IDCodice VARCHAR(28), Committente_CodiceFiscale VARCHAR(16),
  Committente_Denominazione VARCHAR(80), Committente_Nome VARCHAR(60), Committente_Cognome VARCHAR(60), Committente_Titolo VARCHAR(10),
  Committente_SedeIndirizzo VARCHAR(60), Committente_SedeCAP VARCHAR(5), Committente_SedeComune VARCHAR(60),
  Committente_SedeProvincia VARCHAR(2), Committente_SedeIDNazione INT,
  OriginalTimeStampCol BINARY(8), INOUT TimeStampCol BINARY(8))
BEGIN
  IF NOT EXISTS (SELECT 1 FROM FatturaPA_Testata t WHERE t.IDFatturaPA = IDFatturaPA AND t.TimeStampCol = OriginalTimeStampCol) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'FatturaPA_Testata: record changed or deleted by another user';
  END IF;
  UPDATE FatturaPA_Testata t SET t.CodStato = CodStato, t.CodTipo = CodTipo, t.Data = Data, t.Numero = Numero,
    t.Divisa = Divisa, t.MaggiorazioneVal = MaggiorazioneVal, t.MaggiorazionePerc = MaggiorazionePerc,
    t.ScontoVal = ScontoVal, t.ScontoPerc = ScontoPerc, t.ImportoTotale = ImportoTotale, t.Arrotondamento = Arrotondamento,
    t.Causale = Causale, t.FLArt73 = FLArt73, t.Trasmittente_IDPaese = Trasmittente_IDPaese,
    t.Trasmittente_IDCodice = Trasmittente_IDCodice, t.Trasmittente_Telefono = Trasmittente_Telefono,
    t.Trasmittente_EMail = Trasmittente_EMail, t.ProgressivoInvio = ProgressivoInvio,
    t.Destinatario_Codice = Destinatario_Codice, t.Destinatario_IndirizzoPEC = Destinatario_IndirizzoPEC,
    t.IDFornitore = IDFornitore, t.Cedente_IDPaese = Cedente_IDPaese, t.Cedente_IDCodice = Cedente_IDCodice,
    t.Cedente_CodiceFiscale = Cedente_CodiceFiscale, t.Cedente_Denominazione = Cedente_Denominazione,
    t.Cedente_Nome = Cedente_Nome, t.Cedente_Cognome = Cedente_Cognome, t.Cedente_Titolo = Cedente_Titolo,
    t.Cedente_SedeIndirizzo = Cedente_SedeIndirizzo, t.Cedente_SedeCAP = Cedente_SedeCAP,
    t.Cedente_SedeComune = Cedente_SedeComune, t.Cedente_SedeProvincia = Cedente_SedeProvincia,
    t.Cedente_SedeIDNazione = Cedente_SedeIDNazione, t.IDPV = IDPV, t.Committente_IDPaese = Committente_IDPaese,
    t.Committente_IDCodice = Committente_IDCodice, t.Committente_CodiceFiscale = Committente_CodiceFiscale,
    t.Committente_Denominazione = Committente_Denominazione, t.Committente_Nome = Committente_Nome,
    t.Committente_Cognome = Committente_Cognome, t.Committente_Titolo = Committente_Titolo,
    t.Committente_SedeIndirizzo = Committente_SedeIndirizzo, t.Committente_SedeCAP = Committente_SedeCAP,
    t.Committente_SedeComune = Committente_SedeComune, t.Committente_SedeProvincia = Committente_SedeProvincia,
    t.Committente_SedeIDNazione = Committente_SedeIDNazione
  WHERE t.IDFatturaPA = IDFatturaPA AND t.TimeStampCol = OriginalTimeStampCol;
  SELECT t.TimeStampCol INTO TimeStampCol FROM FatturaPA_Testata t WHERE t.IDFatturaPA = IDFatturaPA;
END//

CREATE PROCEDURE uspInsFatturaPARiga(
  IDFatturaPA BIGINT, NumRiga INT, CodiceArt VARCHAR(20), CodiceEAN VARCHAR(13), Descrizione VARCHAR(800),
  Quantita DECIMAL(18,2), UnitaMisura VARCHAR(10), DataInizioPeriodo DATE, DataFinePeriodo DATE,
  PrezzoUnitario DECIMAL(18,2), MaggiorazioneVal DECIMAL(18,2), MaggiorazionePerc DECIMAL(18,2), ScontoVal DECIMAL(18,2),
  ScontoPerc VARCHAR(30), AliquotaIVA DECIMAL(18,2), PrezzoTotale DECIMAL(18,2),
  INOUT TimeStampCol BINARY(8))
BEGIN
  INSERT INTO FatturaPA_Riga (IDFatturaPA, NumRiga, CodiceArt, CodiceEAN, Descrizione, Quantita, UnitaMisura, DataInizioPeriodo,
    DataFinePeriodo, PrezzoUnitario, MaggiorazioneVal, MaggiorazionePerc, ScontoVal, ScontoPerc, AliquotaIVA, PrezzoTotale)
  VALUES (IDFatturaPA, NumRiga, CodiceArt, CodiceEAN, Descrizione, Quantita, UnitaMisura,
    DataInizioPeriodo, DataFinePeriodo, PrezzoUnitario, MaggiorazioneVal, MaggiorazionePerc, ScontoVal, ScontoPerc,
    AliquotaIVA, PrezzoTotale);
  SELECT r.TimeStampCol INTO TimeStampCol FROM FatturaPA_Riga r WHERE r.IDFatturaPA = IDFatturaPA AND r.NumRiga = NumRiga;
END//

-- VAT summary of an invoice, computed from its rows.
CREATE PROCEDURE uspGetFatturaPARiepilogoIVA(IDFatturaPA BIGINT)
BEGIN
  SELECT s.AliquotaIVA, s.Imponibile, CAST(ROUND(s.Imponibile * s.AliquotaIVA / 100, 2) AS DECIMAL(18,2)) AS Imposta
  FROM (SELECT r.AliquotaIVA, CAST(SUM(r.PrezzoTotale) AS DECIMAL(18,2)) AS Imponibile
        FROM FatturaPA_Riga r WHERE r.IDFatturaPA = IDFatturaPA GROUP BY r.AliquotaIVA) s
  ORDER BY s.AliquotaIVA;
END//

CREATE PROCEDURE uspInsFatturaPAPagamento(
  IDFatturaPA BIGINT, CodCondizione TINYINT, Beneficiario VARCHAR(80), CodModalita TINYINT, DataRifTermini DATE,
  GGTermini SMALLINT, DataScadenza DATE, Importo DECIMAL(15,2), IBAN VARCHAR(34), ABI VARCHAR(5), CAB VARCHAR(5),
  ScontoPagAnticipato DECIMAL(15,2), DataLimitePagAnticipato DATE, PenalitaPagRitardato DECIMAL(15,2),
  DataDecorrenzaPenale DATE, Codice VARCHAR(60),
  INOUT TimeStampCol BINARY(8), INOUT IDFatturaPAPagamento BIGINT)
BEGIN
  INSERT INTO FatturaPA_Pagamento (IDFatturaPA, CodCondizione, Beneficiario, CodModalita, DataRifTermini, GGTermini, DataScadenza,
    Importo, IBAN, ABI, CAB, ScontoPagAnticipato, DataLimitePagAnticipato, PenalitaPagRitardato, DataDecorrenzaPenale, Codice)
  VALUES (IDFatturaPA, CodCondizione, Beneficiario, CodModalita, DataRifTermini, GGTermini, DataScadenza,
    Importo, IBAN, ABI, CAB, ScontoPagAnticipato, DataLimitePagAnticipato, PenalitaPagRitardato,
    DataDecorrenzaPenale, Codice);
  SET IDFatturaPAPagamento = LAST_INSERT_ID();
  SELECT p.TimeStampCol INTO TimeStampCol FROM FatturaPA_Pagamento p WHERE p.IDFatturaPAPagamento = IDFatturaPAPagamento;
END//
DELIMITER ;
