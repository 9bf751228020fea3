CREATE TABLE IF NOT EXISTS mediaplayer (mediaid INT PRIMARY KEY, mediafilename VARCHAR(255), filename VARCHAR(255),
  startdate DATETIME, enddate DATETIME, inputby INT, updateby INT, insertdate DATETIME, updatedate DATETIME);
CREATE TABLE IF NOT EXISTS mediashoplink (mediaid INT, shopid INT, PRIMARY KEY (mediaid, shopid));
CREATE TABLE IF NOT EXISTS productlevel (ProductLevelID INT PRIMARY KEY, ProductLevelCode VARCHAR(50),
  ProductLevelName VARCHAR(255), IsShop TINYINT NOT NULL DEFAULT 0, Deleted TINYINT NOT NULL DEFAULT 0);
