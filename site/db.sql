-- The example schema and data of the site (MariaDB).
CREATE DATABASE IF NOT EXISTS backend;
USE backend;

DROP TABLE IF EXISTS Products;
CREATE TABLE Products (
  ProductID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ProductName VARCHAR(80) NOT NULL,
  Category VARCHAR(40) NULL,
  UnitPrice DECIMAL(10,2) NULL,
  InStock TINYINT(1) NOT NULL DEFAULT 1,
  ContactEmail VARCHAR(120) NULL,
  AddedOn DATETIME NULL
);
INSERT INTO Products (ProductName, Category, UnitPrice, InStock, ContactEmail, AddedOn) VALUES
 ('Green tea', 'Drinks', 4.50, 1, 'tea@example.com', '2026-01-05 10:00:00'),
 ('Black coffee', 'Drinks', 6.25, 1, 'coffee@example.com', '2026-02-11 09:30:00'),
 ('Rye bread', 'Bakery', 3.10, 0, NULL, '2026-03-20 08:15:00'),
 ('Butter', 'Dairy', 2.75, 1, 'dairy@example.com', '2026-04-02 12:00:00'),
 ('Cheddar', 'Dairy', 7.90, 1, 'dairy@example.com', '2026-05-17 16:45:00');

-- SQL adapters and connections: a stored procedure that StoredProcedure runs over the
-- MySQL connection; it returns the products of one category and their number.
DROP PROCEDURE IF EXISTS pProductsByCategory;
DELIMITER //
CREATE PROCEDURE pProductsByCategory(IN p_category VARCHAR(40), OUT p_count INT)
BEGIN
  SELECT ProductID, ProductName, UnitPrice FROM Products WHERE Category = p_category ORDER BY ProductID;
  SELECT COUNT(*) INTO p_count FROM Products WHERE Category = p_category;
END //
DELIMITER ;

-- Configuration, messages and security: the user and role tables of the database sign-in
-- (AuthenticationType ProprietorySecurity, RoleManagement ProprietoryRoles).
DROP TABLE IF EXISTS UserRoles;
DROP TABLE IF EXISTS Users;
CREATE TABLE Users (
  UserID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  UserName VARCHAR(40) NOT NULL UNIQUE,
  UserPassword VARCHAR(40) NOT NULL,
  Email VARCHAR(120) NULL
);
CREATE TABLE UserRoles (
  UserID INT NOT NULL,
  RoleName VARCHAR(40) NOT NULL,
  PRIMARY KEY (UserID, RoleName),
  FOREIGN KEY (UserID) REFERENCES Users (UserID)
);
INSERT INTO Users (UserName, UserPassword, Email) VALUES
 ('admin', 'admin-pass', 'admin@example.com'),
 ('clerk', 'clerk-pass', 'clerk@example.com');
INSERT INTO UserRoles (UserID, RoleName) VALUES
 (1, 'Managers'), (1, 'Sales'),
 (2, 'Sales');

-- Data core: reviews of products by users, for foreign keys, joins, drill-down and the
-- signed-in user's rows (the key to Products is declared in the table definitions only, so that
-- the Products table above can still be dropped and reloaded).
DROP TABLE IF EXISTS ProductReviews;
CREATE TABLE ProductReviews (
  ReviewID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ProductID INT NOT NULL,
  UserID INT NOT NULL,
  Rating INT NOT NULL,
  Comment VARCHAR(200) NULL
);
INSERT INTO ProductReviews (ProductID, UserID, Rating, Comment) VALUES
 (1, 1, 5, 'Fresh and grassy'),
 (1, 2, 3, 'Too mild'),
 (4, 2, 4, 'Good salted butter'),
 (5, 1, 5, 'Sharp and aged');
