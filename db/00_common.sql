-- Shared by every area: the rowversion emulation. Every table's TimeStampCol (BINARY(8)) is set on
-- insert and update by its triggers from one sequence, as SQL Server's rowversion would be.
CREATE SEQUENCE seqTimeStamp START WITH 1 INCREMENT BY 1;

DELIMITER //
CREATE FUNCTION ufnNewTimeStamp() RETURNS BINARY(8) NOT DETERMINISTIC
BEGIN
  RETURN UNHEX(LPAD(HEX(NEXTVAL(seqTimeStamp)), 16, '0'));
END//

-- Splits a comma list of IDs: ufnInCsv('1, 2,,3', 2) = 1. Blank entries are skipped.
CREATE FUNCTION ufnInCsv(Csv TEXT, Val BIGINT) RETURNS TINYINT(1) DETERMINISTIC
BEGIN
  RETURN FIND_IN_SET(CAST(Val AS CHAR), REPLACE(IFNULL(Csv, ''), ' ', '')) > 0;
END//
DELIMITER ;
