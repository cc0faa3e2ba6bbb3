-- Tables of the regional language editors (EPTRegLib FrmEditor, FrmCustomerMaster, FrmUniCodeEditer),
-- in the product's database (RLE_ServerDatabaseName).
CREATE TABLE ItemMaster (
    ItemCode BIGINT NOT NULL PRIMARY KEY,
    ItemName NVARCHAR(100) NOT NULL,
    RegionalName NVARCHAR(200) NULL,
    RegionalFontName NVARCHAR(50) NULL
);

CREATE TABLE CustomerMaster (
    CustomerCode BIGINT NOT NULL PRIMARY KEY,
    CustomerName NVARCHAR(100) NOT NULL,
    RegionalName NVARCHAR(200) NULL,
    RegionalFontName NVARCHAR(50) NULL
);

CREATE TABLE BuyerMaster (
    ProfileId BIGINT NOT NULL PRIMARY KEY,
    BuyerName NVARCHAR(100) NOT NULL
);

-- The texts a profile prints, with their regional-language (unicode) form.
CREATE TABLE ProfileRegionalText (
    ProfileId BIGINT NOT NULL,
    SeqNo INT NOT NULL,
    OriginalText NVARCHAR(200) NOT NULL,
    RegionalText NVARCHAR(400) NULL,
    PRIMARY KEY (ProfileId, SeqNo)
);
