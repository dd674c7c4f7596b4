-- Master data read by TPAnag, TPPosConfigurazioni and the document views.
CREATE TABLE PuntiVendita (
  IDPV INT NOT NULL PRIMARY KEY,
  Codice VARCHAR(20) NOT NULL DEFAULT '',
  Descrizione VARCHAR(100) NOT NULL DEFAULT '',
  RagioneSociale VARCHAR(100) NOT NULL DEFAULT '',
  PartitaIVA VARCHAR(20) NOT NULL DEFAULT '',
  CodiceFiscale VARCHAR(20) NOT NULL DEFAULT '',
  Indirizzo VARCHAR(100) NOT NULL DEFAULT '',
  Localita VARCHAR(100) NOT NULL DEFAULT '',
  IDClusterPrezzi INT NOT NULL DEFAULT -1
);

CREATE TABLE Fornitori (
  IDFornitore INT NOT NULL PRIMARY KEY,
  Codice VARCHAR(20) NOT NULL DEFAULT '',
  RagioneSociale VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE AliquoteIVA (
  IDAliquotaIVA INT NOT NULL PRIMARY KEY,
  Codice VARCHAR(10) NOT NULL DEFAULT '',
  Descrizione VARCHAR(100) NOT NULL DEFAULT '',
  Aliquota DECIMAL(9,4) NOT NULL DEFAULT 0
);

CREATE TABLE UnitaMisura (
  IDUnitaMisura INT NOT NULL PRIMARY KEY,
  Sigla VARCHAR(10) NOT NULL DEFAULT '',
  Descrizione VARCHAR(100) NOT NULL DEFAULT '',
  FLImballo TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE Articoli (
  IDArt INT NOT NULL PRIMARY KEY,
  CodArt VARCHAR(30) NOT NULL DEFAULT '',
  Descrizione VARCHAR(100) NOT NULL DEFAULT '',
  IDAliquotaIVA INT NOT NULL DEFAULT -1,
  IDUnitaMisura INT NOT NULL DEFAULT -1,
  CodStato SMALLINT NOT NULL DEFAULT 0,
  CodTipoVendArt SMALLINT NOT NULL DEFAULT 1,
  FLAbilitaGestLotti TINYINT(1) NOT NULL DEFAULT 0,
  CodTipo SMALLINT NOT NULL DEFAULT 1,          -- kind of article, 1 = goods bought from suppliers
  NumPezzi INT NOT NULL DEFAULT 1               -- pieces in one sale unit
);

-- Lots of an article.
CREATE TABLE ArticoloStoricoLotti (
  IDLotto BIGINT NOT NULL PRIMARY KEY,
  IDArt INT NOT NULL DEFAULT -1,
  Lotto VARCHAR(50) NOT NULL DEFAULT '',
  CodTipo SMALLINT NOT NULL DEFAULT 0,
  DataLotto DATE NOT NULL DEFAULT '1900-01-01',
  DataScadenza DATE NOT NULL DEFAULT '1900-01-01',
  FLConservazioneATM TINYINT(1) NOT NULL DEFAULT 0,
  CodBilancia VARCHAR(20) NOT NULL DEFAULT ''
);

CREATE TABLE ClientiFatt (
  IDClienteFatt INT NOT NULL PRIMARY KEY,
  RagioneSociale VARCHAR(100) NOT NULL DEFAULT '',
  Cognome VARCHAR(100) NOT NULL DEFAULT '',
  PartitaIVA VARCHAR(20) NOT NULL DEFAULT '',
  CodiceFiscale VARCHAR(20) NOT NULL DEFAULT '',
  Indirizzo VARCHAR(100) NOT NULL DEFAULT '',
  Citta VARCHAR(100) NOT NULL DEFAULT '',
  Provincia VARCHAR(10) NOT NULL DEFAULT '',
  CAP VARCHAR(10) NOT NULL DEFAULT '',
  IDNazione INT NOT NULL DEFAULT -1,
  IndirizzoEMail VARCHAR(100) NOT NULL DEFAULT '',
  Telefono VARCHAR(30) NOT NULL DEFAULT '',
  FatturaPA_CodTipo SMALLINT NOT NULL DEFAULT 0,
  FatturaPA_IDNazione INT NOT NULL DEFAULT -1,
  FatturaPA_Codice VARCHAR(20) NOT NULL DEFAULT '',
  FatturaPA_CodEsigibilitaIVA SMALLINT NOT NULL DEFAULT 0,
  FatturaPA_IndirizzoPEC VARCHAR(100) NOT NULL DEFAULT '',
  IDSchemaPagClienteFatt INT NOT NULL DEFAULT -1,
  IDClusterPrezzi INT NOT NULL DEFAULT -1,
  CodPrezzo SMALLINT NOT NULL DEFAULT 1
);

-- Suppliers' articles.
CREATE TABLE Fornitore_Articoli (
  IDArtForn BIGINT NOT NULL PRIMARY KEY,
  IDFornitore INT NOT NULL,
  IDArt INT NOT NULL,
  CodArtForn VARCHAR(30) NOT NULL DEFAULT '',
  PezziCartone INT NOT NULL DEFAULT 1,
  FLAttivo TINYINT(1) NOT NULL DEFAULT 1
);

-- Per point of sale settings of a supplier's article.
CREATE TABLE ArticoliFornPV (
  IDArtForn BIGINT NOT NULL,
  IDPV INT NOT NULL,
  IDDepositoForn INT NOT NULL DEFAULT -1,
  FLOrdinabile TINYINT(1) NOT NULL DEFAULT 1,
  FLRiordinabile TINYINT(1) NOT NULL DEFAULT 1,
  PRIMARY KEY (IDArtForn, IDPV)
);

-- Supplier price lists of an article, per price cluster, from a starting date.
CREATE TABLE ArtFornPrezziListino (
  IDArtFornPrezzoListino BIGINT NOT NULL PRIMARY KEY,
  IDArtForn BIGINT NOT NULL,
  IDClusterPrezzi INT NOT NULL DEFAULT -1,
  DataInizioValidita DATE NOT NULL,
  CodTipo SMALLINT NOT NULL DEFAULT 1,          -- TipoPrezzoListino: 1 Standard, 2 SellIn
  Prezzo DECIMAL(19,4) NOT NULL DEFAULT 0,
  CostoAggVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  CostoAggPerc DECIMAL(9,4) NOT NULL DEFAULT 0,
  ScontoVal DECIMAL(19,4) NOT NULL DEFAULT 0,
  ScontoPerc VARCHAR(30) NOT NULL DEFAULT '',
  PrezzoNetto DECIMAL(19,4) NOT NULL DEFAULT 0
);

-- Sales prices of an article per price cluster: VAT-inclusive price 1 and the alternative prices 2 to 5
-- (0 = not set), the markup of each over the purchase cost PrezzoAcq (per sale unit) they rest on.
CREATE TABLE ArtPrezziVendCluster (
  IDArt INT NOT NULL,
  IDClusterPrezzi INT NOT NULL,
  PrezzoVendIvato DECIMAL(19,4) NOT NULL DEFAULT 0,
  PrezzoVendIvato2 DECIMAL(19,4) NOT NULL DEFAULT 0,
  PrezzoVendIvato3 DECIMAL(19,4) NOT NULL DEFAULT 0,
  PrezzoVendIvato4 DECIMAL(19,4) NOT NULL DEFAULT 0,
  PrezzoVendIvato5 DECIMAL(19,4) NOT NULL DEFAULT 0,
  PercRicarico DECIMAL(9,4) NOT NULL DEFAULT 0,
  PercRicarico2 DECIMAL(9,4) NOT NULL DEFAULT 0,
  PercRicarico3 DECIMAL(9,4) NOT NULL DEFAULT 0,
  PercRicarico4 DECIMAL(9,4) NOT NULL DEFAULT 0,
  PercRicarico5 DECIMAL(9,4) NOT NULL DEFAULT 0,
  PrezzoAcq DECIMAL(19,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (IDArt, IDClusterPrezzi)
);

-- The alternative prices 2 to 5 of an article in a cluster, one row each, with the article's VAT rate
-- and the price net of VAT.
CREATE VIEW viewArtPrezziVendAlternativi AS
SELECT x.*, ROUND(x.PrezzoVendIvato * 100 / (100 + x.AliquotaIVA), 4) AS PrezzoVend
FROM (SELECT p.IDArt, p.IDClusterPrezzi, n.CodPrezzo, IFNULL(i.Aliquota, 0) AS AliquotaIVA,
        CASE n.CodPrezzo WHEN 2 THEN p.PrezzoVendIvato2 WHEN 3 THEN p.PrezzoVendIvato3
                         WHEN 4 THEN p.PrezzoVendIvato4 ELSE p.PrezzoVendIvato5 END AS PrezzoVendIvato,
        CASE n.CodPrezzo WHEN 2 THEN p.PercRicarico2 WHEN 3 THEN p.PercRicarico3
                         WHEN 4 THEN p.PercRicarico4 ELSE p.PercRicarico5 END AS PercRicarico
      FROM ArtPrezziVendCluster p
      JOIN Articoli a ON a.IDArt = p.IDArt
      LEFT JOIN AliquoteIVA i ON i.IDAliquotaIVA = a.IDAliquotaIVA
      CROSS JOIN (SELECT 2 AS CodPrezzo UNION ALL SELECT 3 UNION ALL SELECT 4 UNION ALL SELECT 5) n) x;

-- Suppliers of a point of sale, by priority (0 = not used).
CREATE TABLE FornitorePuntiVendita (
  IDFornitore INT NOT NULL,
  IDPV INT NOT NULL,
  CodPrioritaForn SMALLINT NOT NULL DEFAULT 0,
  PRIMARY KEY (IDFornitore, IDPV)
);

-- Configuration values by kind and index.
CREATE TABLE Configurazioni (
  CodTipo SMALLINT NOT NULL,
  Indice INT NOT NULL,
  Valore VARCHAR(255) NOT NULL DEFAULT '',
  PRIMARY KEY (CodTipo, Indice)
);
