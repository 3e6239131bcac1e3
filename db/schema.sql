-- The report page's database (MariaDB). Creates what is missing and keeps what is there.
CREATE DATABASE IF NOT EXISTS posbackoffice CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'posuser'@'localhost' IDENTIFIED BY 'posuser';
GRANT SELECT, INSERT, UPDATE, DELETE ON posbackoffice.* TO 'posuser'@'localhost';
USE posbackoffice;

CREATE TABLE IF NOT EXISTS Languages (LangID INT PRIMARY KEY, LangName VARCHAR(50) NOT NULL, CultureString VARCHAR(20) NOT NULL);
INSERT IGNORE INTO Languages VALUES (1, 'English', 'en-US'), (2, 'English (UK)', 'en-GB');

-- Shops
CREATE TABLE IF NOT EXISTS ProductLevel (ProductLevelID INT PRIMARY KEY, ProductLevelName VARCHAR(100) NOT NULL);
-- The shops each staff role may see
CREATE TABLE IF NOT EXISTS StaffRoleAccess (StaffRoleID INT NOT NULL, ProductLevelID INT NOT NULL,
  PRIMARY KEY (StaffRoleID, ProductLevelID));

CREATE TABLE IF NOT EXISTS ProductGroup (ProductGroupID INT PRIMARY KEY, ProductGroupCode VARCHAR(20) NOT NULL,
  ProductGroupName VARCHAR(100) NOT NULL, Deleted TINYINT NOT NULL DEFAULT 0);
-- The groups each shop sells
CREATE TABLE IF NOT EXISTS ProductGroupShop (ProductGroupID INT NOT NULL, ProductLevelID INT NOT NULL,
  PRIMARY KEY (ProductGroupID, ProductLevelID));
CREATE TABLE IF NOT EXISTS ProductDept (ProductDeptID INT PRIMARY KEY, ProductGroupID INT NOT NULL,
  ProductDeptCode VARCHAR(20) NOT NULL, ProductDeptName VARCHAR(100) NOT NULL, Deleted TINYINT NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS Products (ProductID INT PRIMARY KEY, ProductDeptID INT NOT NULL, ProductCode VARCHAR(20) NOT NULL,
  ProductName VARCHAR(100) NOT NULL, Deleted TINYINT NOT NULL DEFAULT 0);

-- One line a sale: shop, date and time, product, quantity
CREATE TABLE IF NOT EXISTS Sales (SaleID INT AUTO_INCREMENT PRIMARY KEY, ShopID INT NOT NULL, SaleDateTime DATETIME NOT NULL,
  ProductID INT NOT NULL, Qty DECIMAL(12,2) NOT NULL);
