-- MGT Italia's warehouse database for the SQL Server stand-in: sqlite3 DIR/MGT.db < MGT.sql
CREATE TABLE ['All_locations_report'] ([Customer Product] nvarchar(50), [Customer Description] nvarchar(255), Supplier nvarchar(100), [Product info] nvarchar(50), [Quantity (pieces)] float);
-- The quantities last aligned, an article a row.
CREATE TABLE TMP_CPT_SYN (MAART nvarchar(50) PRIMARY KEY, MAGIA float, DTSYN datetime);
CREATE TABLE GOODS_ITEM (ID INTEGER PRIMARY KEY, [Art Info Supplier] nvarchar(50), [Art Name Title] nvarchar(100), Barcode nvarchar(50), Price float, SellPrice float, bSync bit DEFAULT 0);
