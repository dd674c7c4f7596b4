-- The purchase headers' view, here because it reads DocRifatRighe (db/30_rifat.sql).
-- IDDocAcqTestataImport: the purchase document whose rows take rows of this one (-1: none);
-- IDDocRifatTestataImport: the reinvoice document whose rows take rows of this one
-- (IDDocRifatTestataRif = 999000000000000000 + ID), -1 if none;
-- IDsDocRif: the purchase documents this one's rows take rows from, '|'-separated.
CREATE VIEW viewDocAcqTestata AS
SELECT t.IDDocAcqTestata, t.IDPV, t.IDFornitore, t.IDFornitoreCeDi, t.IDSchemaPagForn, t.CodStato, t.CodTipo,
  t.Numero, t.Data, t.DataMov, t.SubTotCostoAggPerc, t.SubTotCostoAggVal, t.SubTotScontoPerc, t.SubTotScontoVal,
  t.SpeseTrasportoVal, t.SpeseTrasportoPerc, t.SpeseTrasportoIVA, t.Imponibile, t.Imposta, t.FLMultiForn,
  t.DataTrasmissione, t.Nota, t.FLIsDocRif, t.FLEsportato, t.TimeStampCol,
  IFNULL(pv.Codice, '') AS CodPV, IFNULL(pv.Descrizione, '') AS DescrPV,
  IFNULL(f.Codice, '') AS CodForn, IFNULL(f.RagioneSociale, '') AS DescrForn,
  IFNULL(fc.Codice, '') AS CodFornCeDi, IFNULL(fc.RagioneSociale, '') AS DescrFornCeDi,
  '' AS CodIDMercato,
  CASE t.CodTipo WHEN 1 THEN 'Ordine' WHEN 2 THEN 'DDT' WHEN 3 THEN 'Fattura accompagnatoria'
    WHEN 4 THEN 'Fattura differita' WHEN 5 THEN 'Reso merce' WHEN 6 THEN 'Scarti/rotture'
    WHEN 7 THEN 'Correzione giacenze' WHEN 8 THEN 'Nota di credito' ELSE '' END AS DescrTipo,
  CASE t.CodStato WHEN 1 THEN 'Verificato/trasmesso' WHEN 999 THEN 'Da verificare' ELSE '' END AS DescrStato,
  IFNULL((SELECT MIN(ri.IDDocAcqTestata) FROM DocAcqRighe ri WHERE ri.IDDocAcqTestataRif = t.IDDocAcqTestata), -1)
    AS IDDocAcqTestataImport,
  IFNULL((SELECT MIN(rf.IDDocRifatTestata) FROM DocRifatRighe rf
    WHERE rf.IDDocRifatTestataRif = 999000000000000000 + t.IDDocAcqTestata), -1) AS IDDocRifatTestataImport,
  IFNULL((SELECT GROUP_CONCAT(DISTINCT rr.IDDocAcqTestataRif ORDER BY rr.IDDocAcqTestataRif SEPARATOR '|')
    FROM DocAcqRighe rr WHERE rr.IDDocAcqTestata = t.IDDocAcqTestata AND rr.IDDocAcqTestataRif <> -1), '') AS IDsDocRif,
  0 AS CodPagato
FROM DocAcqTestata t
LEFT JOIN PuntiVendita pv ON pv.IDPV = t.IDPV
LEFT JOIN Fornitori f ON f.IDFornitore = t.IDFornitore
LEFT JOIN Fornitori fc ON fc.IDFornitore = t.IDFornitoreCeDi;
