CREATE TABLE IF NOT EXISTS ProductLevel (
    ProductLevelID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ProductLevelName VARCHAR(100) NOT NULL
);

CREATE TABLE IF NOT EXISTS SaleTarget (
    ProductLevelID INT NOT NULL,
    ValidDate DATE NOT NULL,
    Amount DECIMAL(18, 2) NOT NULL,
    PRIMARY KEY (ProductLevelID, ValidDate),
    FOREIGN KEY (ProductLevelID) REFERENCES ProductLevel (ProductLevelID)
);
