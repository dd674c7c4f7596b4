-- Inventories (Inventari, ListeInventario, ArticoliListaInventario): stock counts of a point of sale,
-- their count lists and the articles counted in each list.

CREATE TABLE Inventario (
  IDInventario BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  IDPV INT NOT NULL DEFAULT -1,
  CodTipo SMALLINT NOT NULL DEFAULT 0,
  CodStato SMALLINT NOT NULL DEFAULT 999,
  Numero INT NOT NULL DEFAULT -1,
  Data DATE NOT NULL DEFAULT '1900-01-01',
  IDUtenteAtt INT NOT NULL DEFAULT -1,
  DataAtt DATETIME NOT NULL DEFAULT '1900-01-01',
  FLEsportato TINYINT(1) NOT NULL DEFAULT 0,
  Nota VARCHAR(1000) NULL,
  TimeStampCol BINARY(8),
  UNIQUE KEY uqInventario (IDPV, Numero, Data)
);

CREATE TABLE Inventario_Liste (
  IDListaInv BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  IDInventario BIGINT NOT NULL,
  Codice VARCHAR(20) NOT NULL DEFAULT '',
  Descrizione VARCHAR(100) NULL,
  Nota VARCHAR(1000) NULL,
  TimeStampCol BINARY(8),
  UNIQUE KEY uqInventario_Liste (IDInventario, Codice),
  CONSTRAINT fkInventario_Liste FOREIGN KEY (IDInventario) REFERENCES Inventario (IDInventario) ON DELETE CASCADE
);

CREATE TABLE Inventario_Lista_Articoli (
  IDArtListaInv BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  IDListaInv BIGINT NOT NULL,
  IDArt INT NOT NULL DEFAULT -1,
  NumRiga INT NOT NULL DEFAULT -1,
  CodCassa VARCHAR(30) NULL,
  CodLetturaTerm VARCHAR(50) NULL,
  QtaConf DECIMAL(19,4) NOT NULL DEFAULT 0,
  IDUnitaMisuraConf INT NOT NULL DEFAULT -1,
  Descrizione VARCHAR(100) NULL,
  AliquotaIVA DECIMAL(19,4) NOT NULL DEFAULT 0,
  Quantita DECIMAL(19,4) NOT NULL DEFAULT 0,
  PrezzoAcq DECIMAL(19,4) NOT NULL DEFAULT 0,
  PrezzoVendIvato DECIMAL(19,4) NOT NULL DEFAULT 0,
  Nota VARCHAR(1000) NULL,
  TimeStampCol BINARY(8),
  UNIQUE KEY uqInventario_Lista_Articoli (IDListaInv, NumRiga),
  CONSTRAINT fkInventario_Lista_Articoli FOREIGN KEY (IDListaInv) REFERENCES Inventario_Liste (IDListaInv) ON DELETE CASCADE
);

CREATE TRIGGER trgInventario_Ins BEFORE INSERT ON Inventario FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();
CREATE TRIGGER trgInventario_Upd BEFORE UPDATE ON Inventario FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();
CREATE TRIGGER trgInventario_Liste_Ins BEFORE INSERT ON Inventario_Liste FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();
CREATE TRIGGER trgInventario_Liste_Upd BEFORE UPDATE ON Inventario_Liste FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();
CREATE TRIGGER trgInventario_Lista_Articoli_Ins BEFORE INSERT ON Inventario_Lista_Articoli FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();
CREATE TRIGGER trgInventario_Lista_Articoli_Upd BEFORE UPDATE ON Inventario_Lista_Articoli FOR EACH ROW SET NEW.TimeStampCol = ufnNewTimeStamp();

DELIMITER //

-- Number of distinct articles counted in the lists of an inventory (0 when none).
CREATE FUNCTION ufnCountNumArtInventario(pIDInventario BIGINT) RETURNS INT READS SQL DATA
BEGIN
  RETURN (SELECT COUNT(DISTINCT r.IDArt) FROM Inventario_Lista_Articoli r
            JOIN Inventario_Liste l ON l.IDListaInv = r.IDListaInv
           WHERE l.IDInventario = pIDInventario);
END//

-- Value of an inventory: the sum of Quantita * PrezzoAcq of its articles (0 when none).
CREATE FUNCTION ufnComputeValoreTotaleInventario(pIDInventario BIGINT) RETURNS DECIMAL(28,8) READS SQL DATA
BEGIN
  RETURN (SELECT IFNULL(SUM(r.Quantita * r.PrezzoAcq), 0) FROM Inventario_Lista_Articoli r
            JOIN Inventario_Liste l ON l.IDListaInv = r.IDListaInv
           WHERE l.IDInventario = pIDInventario);
END//

CREATE PROCEDURE uspInsInventario(IN IDPV INT, IN CodTipo SMALLINT, IN CodStato SMALLINT, IN Numero INT, IN Data DATE,
  IN IDUtenteAtt INT, IN DataAtt DATETIME, IN Nota VARCHAR(1000), INOUT TimeStampCol BINARY(8), INOUT IDInventario BIGINT)
BEGIN
  IF Numero = -1 THEN
    SELECT IFNULL(MAX(t.Numero), 0) + 1 INTO Numero FROM Inventario t WHERE t.IDPV = IDPV;
  END IF;
  INSERT INTO Inventario (IDPV, CodTipo, CodStato, Numero, Data, IDUtenteAtt, DataAtt, Nota)
  VALUES (IDPV, CodTipo, CodStato, Numero, Data, IDUtenteAtt, DataAtt, Nota);
  SET IDInventario = LAST_INSERT_ID();
  SELECT t.TimeStampCol INTO TimeStampCol FROM Inventario t WHERE t.IDInventario = IDInventario;
END//

CREATE PROCEDURE uspUpdInventario(IN IDInventario BIGINT, IN IDPV INT, IN CodTipo SMALLINT, IN CodStato SMALLINT, IN Numero INT,
  IN Data DATE, IN IDUtenteAtt INT, IN DataAtt DATETIME, IN Nota VARCHAR(1000), IN OriginalTimeStampCol BINARY(8),
  INOUT TimeStampCol BINARY(8))
BEGIN
  UPDATE Inventario t SET t.IDPV = IDPV, t.CodTipo = CodTipo, t.CodStato = CodStato, t.Numero = Numero, t.Data = Data,
         t.IDUtenteAtt = IDUtenteAtt, t.DataAtt = DataAtt, t.Nota = Nota
   WHERE t.IDInventario = IDInventario AND t.TimeStampCol = OriginalTimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Inventario: record changed or deleted by another user';
  END IF;
  SELECT t.TimeStampCol INTO TimeStampCol FROM Inventario t WHERE t.IDInventario = IDInventario;
END//

-- Deletes the inventory; its lists and their articles go with it (ON DELETE CASCADE).
CREATE PROCEDURE uspDelInventario(IN IDInventario BIGINT, IN TimeStampCol BINARY(8))
BEGIN
  DELETE t FROM Inventario t WHERE t.IDInventario = IDInventario AND t.TimeStampCol = TimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Inventario: record changed or deleted by another user';
  END IF;
END//

-- The inventory becomes current (Attualizzato), with the date of the actualisation.
CREATE PROCEDURE uspAttualizzaInventario(IN IDInventario BIGINT)
BEGIN
  UPDATE Inventario t SET t.CodStato = 1, t.DataAtt = NOW() WHERE t.IDInventario = IDInventario;
END//

-- Brings the purchase values of the inventory's articles up to date: the last purchase unit cost at or
-- before the inventory date for its point of sale (article rows of delivery notes and accompanying
-- invoices, not gifts), else the master purchase cost of the PV's price cluster, else the value stays.
CREATE PROCEDURE uspAggiornaValAcqInventario(IN IDInventario BIGINT)
BEGIN
  UPDATE Inventario_Lista_Articoli r
    JOIN Inventario_Liste l ON l.IDListaInv = r.IDListaInv
    JOIN Inventario i ON i.IDInventario = l.IDInventario
     SET r.PrezzoAcq = COALESCE(
           (SELECT CASE WHEN um.FLImballo = 1 AND dr.PezziCartone > 0
                        THEN ROUND(dr.CostoNettoSconti / dr.PezziCartone, 3) ELSE dr.CostoNettoSconti END
              FROM DocAcqRighe dr
              JOIN DocAcqTestata dt ON dt.IDDocAcqTestata = dr.IDDocAcqTestata
              LEFT JOIN UnitaMisura um ON um.IDUnitaMisura = dr.IDUnitaMisuraAcq
             WHERE dr.IDArt = r.IDArt AND dr.CodTipo = 1 AND dr.CodOmaggio = 0
               AND dt.IDPV = i.IDPV AND dt.CodTipo IN (2, 3) AND dt.Data <= i.Data
             ORDER BY dt.Data DESC, dt.IDDocAcqTestata DESC, dr.NumRiga DESC LIMIT 1),
           (SELECT p.PrezzoAcq
              FROM ArtPrezziVendCluster p
              JOIN PuntiVendita pv ON pv.IDClusterPrezzi = p.IDClusterPrezzi
             WHERE p.IDArt = r.IDArt AND pv.IDPV = i.IDPV),
           r.PrezzoAcq)
   WHERE i.IDInventario = IDInventario;
END//

-- A blank Codice gets the next number of the inventory's lists, as text.
CREATE PROCEDURE uspInsListaInventario(IN IDInventario BIGINT, IN Codice VARCHAR(20), IN Descrizione VARCHAR(100),
  IN Nota VARCHAR(1000), INOUT TimeStampCol BINARY(8), INOUT IDListaInv BIGINT)
BEGIN
  IF TRIM(IFNULL(Codice, '')) = '' THEN
    SELECT CAST(IFNULL(MAX(CAST(t.Codice AS UNSIGNED)), 0) + 1 AS CHAR) INTO Codice
      FROM Inventario_Liste t WHERE t.IDInventario = IDInventario AND t.Codice REGEXP '^[0-9]+$';
  END IF;
  INSERT INTO Inventario_Liste (IDInventario, Codice, Descrizione, Nota) VALUES (IDInventario, Codice, Descrizione, Nota);
  SET IDListaInv = LAST_INSERT_ID();
  SELECT t.TimeStampCol INTO TimeStampCol FROM Inventario_Liste t WHERE t.IDListaInv = IDListaInv;
END//

CREATE PROCEDURE uspUpdListaInventario(IN IDListaInv BIGINT, IN IDInventario BIGINT, IN Codice VARCHAR(20),
  IN Descrizione VARCHAR(100), IN Nota VARCHAR(1000), IN OriginalTimeStampCol BINARY(8), INOUT TimeStampCol BINARY(8))
BEGIN
  UPDATE Inventario_Liste t SET t.IDInventario = IDInventario, t.Codice = Codice, t.Descrizione = Descrizione, t.Nota = Nota
   WHERE t.IDListaInv = IDListaInv AND t.TimeStampCol = OriginalTimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Inventario_Liste: record changed or deleted by another user';
  END IF;
  SELECT t.TimeStampCol INTO TimeStampCol FROM Inventario_Liste t WHERE t.IDListaInv = IDListaInv;
END//

-- Deletes the list; its articles go with it (ON DELETE CASCADE).
CREATE PROCEDURE uspDelListaInventario(IN IDListaInv BIGINT, IN TimeStampCol BINARY(8))
BEGIN
  DELETE t FROM Inventario_Liste t WHERE t.IDListaInv = IDListaInv AND t.TimeStampCol = TimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Inventario_Liste: record changed or deleted by another user';
  END IF;
END//

-- NumRiga 0 or less (the caller's default is -1) gets the next row number of the list.
CREATE PROCEDURE uspInsArtListaInventario(IN IDListaInv BIGINT, IN IDArt INT, IN NumRiga INT, IN CodCassa VARCHAR(30),
  IN CodLetturaTerm VARCHAR(50), IN QtaConf DECIMAL(19,4), IN IDUnitaMisuraConf INT, IN Descrizione VARCHAR(100),
  IN AliquotaIVA DECIMAL(19,4), IN Quantita DECIMAL(19,4), IN PrezzoAcq DECIMAL(19,4), IN PrezzoVendIvato DECIMAL(19,4),
  IN Nota VARCHAR(1000), INOUT TimeStampCol BINARY(8), INOUT IDArtListaInv BIGINT)
BEGIN
  IF IFNULL(NumRiga, 0) <= 0 THEN
    SELECT IFNULL(MAX(t.NumRiga), 0) + 1 INTO NumRiga FROM Inventario_Lista_Articoli t WHERE t.IDListaInv = IDListaInv;
  END IF;
  INSERT INTO Inventario_Lista_Articoli (IDListaInv, IDArt, NumRiga, CodCassa, CodLetturaTerm, QtaConf, IDUnitaMisuraConf,
         Descrizione, AliquotaIVA, Quantita, PrezzoAcq, PrezzoVendIvato, Nota)
  VALUES (IDListaInv, IDArt, NumRiga, CodCassa, CodLetturaTerm, QtaConf, IDUnitaMisuraConf,
         Descrizione, AliquotaIVA, Quantita, PrezzoAcq, PrezzoVendIvato, Nota);
  SET IDArtListaInv = LAST_INSERT_ID();
  SELECT t.TimeStampCol INTO TimeStampCol FROM Inventario_Lista_Articoli t WHERE t.IDArtListaInv = IDArtListaInv;
END//

-- NumRiga 0 or less keeps the stored row number.
CREATE PROCEDURE uspUpdArtListaInventario(IN IDArtListaInv BIGINT, IN IDListaInv BIGINT, IN IDArt INT, IN NumRiga INT,
  IN CodCassa VARCHAR(30), IN CodLetturaTerm VARCHAR(50), IN QtaConf DECIMAL(19,4), IN IDUnitaMisuraConf INT,
  IN Descrizione VARCHAR(100), IN AliquotaIVA DECIMAL(19,4), IN Quantita DECIMAL(19,4), IN PrezzoAcq DECIMAL(19,4),
  IN PrezzoVendIvato DECIMAL(19,4), IN Nota VARCHAR(1000), IN OriginalTimeStampCol BINARY(8), INOUT TimeStampCol BINARY(8))
BEGIN
  UPDATE Inventario_Lista_Articoli t SET t.IDListaInv = IDListaInv, t.IDArt = IDArt,
         t.NumRiga = IF(IFNULL(NumRiga, 0) <= 0, t.NumRiga, NumRiga), t.CodCassa = CodCassa,
         t.CodLetturaTerm = CodLetturaTerm, t.QtaConf = QtaConf, t.IDUnitaMisuraConf = IDUnitaMisuraConf,
         t.Descrizione = Descrizione, t.AliquotaIVA = AliquotaIVA, t.Quantita = Quantita, t.PrezzoAcq = PrezzoAcq,
         t.PrezzoVendIvato = PrezzoVendIvato, t.Nota = Nota
   WHERE t.IDArtListaInv = IDArtListaInv AND t.TimeStampCol = OriginalTimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Inventario_Lista_Articoli: record changed or deleted by another user';
  END IF;
  SELECT t.TimeStampCol INTO TimeStampCol FROM Inventario_Lista_Articoli t WHERE t.IDArtListaInv = IDArtListaInv;
END//

CREATE PROCEDURE uspDelArtListaInventario(IN IDArtListaInv BIGINT, IN TimeStampCol BINARY(8))
BEGIN
  DELETE t FROM Inventario_Lista_Articoli t WHERE t.IDArtListaInv = IDArtListaInv AND t.TimeStampCol = TimeStampCol;
  IF ROW_COUNT() = 0 THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Inventario_Lista_Articoli: record changed or deleted by another user';
  END IF;
END//

DELIMITER ;

-- NumArt and ValoreTotale never NULL (the reader casts them directly).
CREATE VIEW viewInventario AS
SELECT i.*,
       CASE i.CodTipo WHEN 1 THEN 'Rotazione' WHEN 2 THEN 'Totale' ELSE '' END AS DescrTipo,
       CASE i.CodStato WHEN 1 THEN 'Attualizzato' WHEN 999 THEN 'Da verificare' ELSE '' END AS DescrStato,
       pv.Codice AS CodPV, pv.Descrizione AS DescrPV,
       ufnCountNumArtInventario(i.IDInventario) AS NumArt,
       ufnComputeValoreTotaleInventario(i.IDInventario) AS ValoreTotale
  FROM Inventario i
  LEFT JOIN PuntiVendita pv ON pv.IDPV = i.IDPV;

-- ImportoRiga stays out: ArticoliListaInventario.ItemList adds it. The master data hold no cash department
-- or classification of an article, so those columns are empty (CodRepartoCassa -1).
CREATE VIEW viewInventario_Lista_Articoli AS
SELECT r.*, l.IDInventario,
       a.CodArt,
       IFNULL(a.CodStato, -1) AS CodStatoArt,
       CASE a.CodStato WHEN 0 THEN 'Attivo' END AS DescrStatoArt,
       um.Sigla AS SiglaUnitaMisuraConf,
       -1 AS CodRepartoCassa,
       CAST(NULL AS CHAR(100)) AS DescrRepartoCassa,
       CAST(NULL AS CHAR(20)) AS CodCategoria,
       CAST(NULL AS CHAR(100)) AS DescrCategoria,
       CAST(NULL AS CHAR(20)) AS CodClasse,
       CAST(NULL AS CHAR(100)) AS DescrClasse,
       CAST(NULL AS CHAR(20)) AS CodSottoClasse,
       CAST(NULL AS CHAR(100)) AS DescrSottoClasse
  FROM Inventario_Lista_Articoli r
  JOIN Inventario_Liste l ON l.IDListaInv = r.IDListaInv
  LEFT JOIN Articoli a ON a.IDArt = r.IDArt
  LEFT JOIN UnitaMisura um ON um.IDUnitaMisura = r.IDUnitaMisuraConf;
