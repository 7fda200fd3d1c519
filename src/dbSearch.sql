-- The search database (dbSearch.mdb), for the SQLite engine behind the OLE DB stand-in.
-- Text compares ignore case, as in Jet.
CREATE TABLE tblItems (txtItems TEXT COLLATE NOCASE);
CREATE TABLE tblAddress (txtSheet TEXT COLLATE NOCASE, txtRange TEXT COLLATE NOCASE);
CREATE TABLE tblData (txtItem TEXT COLLATE NOCASE, txtAddress TEXT COLLATE NOCASE,
    lngColorIndex INTEGER, lngColorOriginal INTEGER, lngColorNew INTEGER);

-- Cells whose value equals an item, ignoring case.
CREATE VIEW qryFound AS
    SELECT tblData.txtItem, tblData.txtAddress, tblData.lngColorOriginal, tblData.lngColorIndex
    FROM tblData INNER JOIN tblItems ON tblData.txtItem = tblItems.txtItems;

-- Cells whose value equals an item, with case.
CREATE VIEW qryFound_CS AS
    SELECT tblItems.txtItems, tblData.txtAddress, tblData.lngColorOriginal, tblData.lngColorIndex
    FROM tblData INNER JOIN tblItems ON tblData.txtItem = tblItems.txtItems COLLATE BINARY;

-- Cells whose value contains an item, ignoring case.
CREATE VIEW qryFound_Fuzzy AS
    SELECT tblItems.txtItems, tblData.txtAddress, tblData.lngColorOriginal, tblData.lngColorIndex
    FROM tblData INNER JOIN tblItems ON instr(lower(tblData.txtItem), lower(tblItems.txtItems)) > 0;

-- As qryFound_Fuzzy, with STRNG: the part of the value where the item was found, so that
-- StrComp(txtItems, STRNG, 0) = 0 keeps the matches with the same case.
CREATE VIEW qryFound_Fuzzy_CS AS
    SELECT tblItems.txtItems, tblData.txtAddress, tblData.lngColorOriginal, tblData.lngColorIndex,
        substr(tblData.txtItem, instr(lower(tblData.txtItem), lower(tblItems.txtItems)), length(tblItems.txtItems)) AS STRNG
    FROM tblData INNER JOIN tblItems ON instr(lower(tblData.txtItem), lower(tblItems.txtItems)) > 0;
