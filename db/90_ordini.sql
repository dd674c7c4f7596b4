-- Supplier orders (LogicaGestDoc): the suppliers' price lists with their article, and the lists in
-- force for an order's articles.

-- Each price list of a supplier's article, with the supplier, the article and the supplier's code.
CREATE VIEW viewFornitore_Articoli_PrezziListino AS
SELECT l.IDArtFornPrezzoListino, l.IDArtForn, fa.IDFornitore, fa.IDArt, fa.CodArtForn, fa.PezziCartone, fa.FLAttivo,
  l.IDClusterPrezzi, l.DataInizioValidita, l.CodTipo, l.Prezzo, l.CostoAggVal, l.CostoAggPerc, l.ScontoVal,
  l.ScontoPerc, l.PrezzoNetto
FROM ArtFornPrezziListino l
JOIN Fornitore_Articoli fa ON fa.IDArtForn = l.IDArtForn;

DELIMITER //

-- The price lists in force on Data in the cluster, one per active supplier's article of the
-- suppliers in the comma list IDFornitori that the point of sale may reorder: the latest list
-- started on or before Data (the later ID on the same day). Rows by article, then net price.
CREATE PROCEDURE uspGetArtPrezziListinoOrdineMF(IN IDart INT, IN IDFornitori TEXT, IN IDPV INT,
  IN IDClusterPrezzi INT, IN Data DATE)
BEGIN
  SELECT v.IDArt, v.IDFornitore, v.IDArtForn, v.CodArtForn, v.PezziCartone, v.IDArtFornPrezzoListino,
    v.IDClusterPrezzi, v.DataInizioValidita, v.CodTipo, v.Prezzo, v.PrezzoNetto, v.CostoAggVal, v.CostoAggPerc,
    v.ScontoVal, v.ScontoPerc
  FROM viewFornitore_Articoli_PrezziListino v
  JOIN ArticoliFornPV pv ON pv.IDArtForn = v.IDArtForn AND pv.IDPV = IDPV AND pv.FLRiordinabile = 1
  WHERE v.IDArt = IDart AND v.FLAttivo = 1 AND ufnInCsv(IDFornitori, v.IDFornitore)
    AND v.IDClusterPrezzi = IDClusterPrezzi AND v.DataInizioValidita <= Data
    AND NOT EXISTS (SELECT 1 FROM ArtFornPrezziListino l
      WHERE l.IDArtForn = v.IDArtForn AND l.IDClusterPrezzi = v.IDClusterPrezzi AND l.DataInizioValidita <= Data
        AND (l.DataInizioValidita > v.DataInizioValidita
          OR (l.DataInizioValidita = v.DataInizioValidita AND l.IDArtFornPrezzoListino > v.IDArtFornPrezzoListino)))
  ORDER BY v.PrezzoNetto, v.IDFornitore;
END//

-- The same for every article of an order's rows, at the order's point of sale, its cluster and the
-- order's date.
CREATE PROCEDURE uspGetPrezziListinoOrdineMF(IN IDDocAcqTestata BIGINT, IN IDFornitori TEXT)
BEGIN
  SELECT v.IDArt, v.IDFornitore, v.IDArtForn, v.CodArtForn, v.PezziCartone, v.IDArtFornPrezzoListino,
    v.IDClusterPrezzi, v.DataInizioValidita, v.CodTipo, v.Prezzo, v.PrezzoNetto, v.CostoAggVal, v.CostoAggPerc,
    v.ScontoVal, v.ScontoPerc
  FROM DocAcqTestata t
  JOIN PuntiVendita p ON p.IDPV = t.IDPV
  JOIN viewFornitore_Articoli_PrezziListino v ON v.IDClusterPrezzi = p.IDClusterPrezzi AND v.DataInizioValidita <= t.Data
  JOIN ArticoliFornPV pv ON pv.IDArtForn = v.IDArtForn AND pv.IDPV = t.IDPV AND pv.FLRiordinabile = 1
  WHERE t.IDDocAcqTestata = IDDocAcqTestata AND v.FLAttivo = 1 AND ufnInCsv(IDFornitori, v.IDFornitore)
    AND v.IDArt IN (SELECT r.IDArt FROM DocAcqRighe r WHERE r.IDDocAcqTestata = t.IDDocAcqTestata)
    AND NOT EXISTS (SELECT 1 FROM ArtFornPrezziListino l
      WHERE l.IDArtForn = v.IDArtForn AND l.IDClusterPrezzi = v.IDClusterPrezzi AND l.DataInizioValidita <= t.Data
        AND (l.DataInizioValidita > v.DataInizioValidita
          OR (l.DataInizioValidita = v.DataInizioValidita AND l.IDArtFornPrezzoListino > v.IDArtFornPrezzoListino)))
  ORDER BY v.IDArt, v.PrezzoNetto, v.IDFornitore;
END//

DELIMITER ;
