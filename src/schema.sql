-- The three tables that the job writes, with just the columns its SQL names.
CREATE TABLE IF NOT EXISTS Jobs (
    GUID VARCHAR(36) NOT NULL PRIMARY KEY,
    Status VARCHAR(20),
    StatusPercent FLOAT,
    CurrentPage INT,
    LastAccessed DATETIME
);

CREATE TABLE IF NOT EXISTS CatalogPages (
    ID INT AUTO_INCREMENT PRIMARY KEY,
    Catalog_OID INT,
    PageNo INT
);

CREATE TABLE IF NOT EXISTS CatalogHotSpots (
    Page_ID INT,
    Coordinates VARCHAR(100),
    LinkTo VARCHAR(255),
    LinkToType INT,
    Custom_1 VARCHAR(2000)
);
