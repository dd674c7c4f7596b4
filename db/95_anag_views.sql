-- Master-data views over the purchase documents (loaded after db/10_acq.sql).

-- Date of the last purchase of each article at any point of sale: article rows of the documents that
-- bring goods in (DDT, accompanying invoice).
CREATE VIEW viewArticoli_UltimoAcq AS
SELECT r.IDArt, MAX(t.Data) AS DataUltimoAcqAssoluta
FROM DocAcqRighe r
JOIN DocAcqTestata t ON t.IDDocAcqTestata = r.IDDocAcqTestata
WHERE t.CodTipo IN (2, 3) AND r.CodTipo = 1
GROUP BY r.IDArt;
