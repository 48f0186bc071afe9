-- Sample database for the SQL Server stand-in (Program.vb): SQLite DDL with SQL Server's type names.
-- Text columns compare without regard to case, as SQL Server's default collation does. Dates are 'yyyy-MM-dd HH:mm:ss'.
CREATE TABLE Categories (
  CategoryID INTEGER PRIMARY KEY,
  CategoryName nvarchar(15) NOT NULL COLLATE NOCASE,
  Description ntext COLLATE NOCASE);
INSERT INTO Categories VALUES (1, 'Beverages', 'Soft drinks, coffees, teas, beers, and ales');
INSERT INTO Categories VALUES (2, 'Condiments', 'Sweet and savory sauces, relishes, spreads, and seasonings');
INSERT INTO Categories VALUES (3, 'Confections', 'Desserts, candies, and sweet breads');
INSERT INTO Categories VALUES (4, 'Dairy Products', 'Cheeses');
INSERT INTO Categories VALUES (5, 'Seafood', 'Seaweed and fish');

CREATE TABLE Customers (
  CustomerID nchar(5) PRIMARY KEY NOT NULL COLLATE NOCASE,
  CompanyName nvarchar(40) NOT NULL COLLATE NOCASE,
  ContactName nvarchar(30) COLLATE NOCASE,
  City nvarchar(15) COLLATE NOCASE,
  Country nvarchar(15) COLLATE NOCASE,
  Phone varchar(24) COLLATE NOCASE);
INSERT INTO Customers VALUES ('ALFKI', 'Alfreds Futterkiste', 'Maria Anders', 'Berlin', 'Germany', '030-0074321');
INSERT INTO Customers VALUES ('ANATR', 'Ana Trujillo Emparedados', 'Ana Trujillo', 'Mexico D.F.', 'Mexico', '(5) 555-4729');
INSERT INTO Customers VALUES ('AROUT', 'Around the Horn', 'Thomas Hardy', 'London', 'UK', '(171) 555-7788');
INSERT INTO Customers VALUES ('BERGS', 'Berglunds snabbkop', 'Christina Berglund', 'Lulea', 'Sweden', '0921-12 34 65');
INSERT INTO Customers VALUES ('BLAUS', 'Blauer See Delikatessen', 'Hanna Moos', 'Mannheim', 'Germany', NULL);

CREATE TABLE EventLog (
  LoggedAt datetime NOT NULL,
  Source nvarchar(20) COLLATE NOCASE,
  Message ntext COLLATE NOCASE,
  Payload varbinary(50));
INSERT INTO EventLog VALUES ('1996-07-04 08:00:00', 'Orders', 'Order 10248 entered', X'0102030405');
INSERT INTO EventLog VALUES ('1996-07-05 09:30:00', 'Products', 'Price list updated', X'FF00');
INSERT INTO EventLog VALUES ('1996-07-08 17:45:10', 'Customers', 'New customer BLAUS', NULL);

CREATE TABLE Orders (
  OrderID INTEGER PRIMARY KEY,
  CustomerID nchar(5) REFERENCES Customers (CustomerID) COLLATE NOCASE,
  OrderDate datetime,
  ShipCity nvarchar(15) COLLATE NOCASE,
  Freight money,
  Discount decimal(4,2),
  Weight float,
  TrackingNo bigint,
  RowGuid uniqueidentifier COLLATE NOCASE);
INSERT INTO Orders VALUES (10248, 'ALFKI', '1996-07-04 00:00:00', 'Berlin', 32.38, 0.00, 12.3456789, 4000000000001, '6F9619FF-8B86-D011-B42D-00C04FC964FF');
INSERT INTO Orders VALUES (10249, 'ANATR', '1996-07-05 00:00:00', 'Mexico D.F.', 11.61, 0.05, 3.25, 4000000000002, 'A1B2C3D4-0000-4000-8000-000000000001');
INSERT INTO Orders VALUES (10250, 'AROUT', '1996-07-08 14:30:00', 'London', 65.83, 0.15, 20.0, 4000000000003, 'A1B2C3D4-0000-4000-8000-000000000002');
INSERT INTO Orders VALUES (10251, 'BERGS', '1996-07-08 00:00:00', 'Lulea', 41.34, 0.05, 7.75, NULL, 'A1B2C3D4-0000-4000-8000-000000000003');
INSERT INTO Orders VALUES (10252, 'ALFKI', '1996-07-09 00:00:00', 'Berlin', 51.30, 0.00, NULL, 4000000000005, NULL);

CREATE TABLE Products (
  ProductID INTEGER PRIMARY KEY,
  ProductName nvarchar(40) NOT NULL COLLATE NOCASE,
  CategoryID int REFERENCES Categories (CategoryID),
  QuantityPerUnit nvarchar(20) COLLATE NOCASE,
  UnitPrice money,
  UnitsInStock smallint,
  ReorderLevel tinyint,
  Discontinued bit NOT NULL DEFAULT 0);
INSERT INTO Products VALUES (1, 'Chai', 1, '10 boxes x 20 bags', 18.00, 39, 10, 0);
INSERT INTO Products VALUES (2, 'Chang', 1, '24 - 12 oz bottles', 19.00, 17, 25, 0);
INSERT INTO Products VALUES (3, 'Aniseed Syrup', 2, '12 - 550 ml bottles', 10.00, 13, 25, 0);
INSERT INTO Products VALUES (4, 'Chef Anton''s Gumbo Mix', 2, '36 boxes', 21.35, 0, 0, 1);
INSERT INTO Products VALUES (5, 'Teatime Chocolate Biscuits', 3, '10 boxes x 12 pieces', 9.20, 25, 5, 0);
INSERT INTO Products VALUES (6, 'Queso Cabrales', 4, '1 kg pkg.', 21.00, 22, 30, 0);
INSERT INTO Products VALUES (7, 'Ikura', 5, '12 - 200 ml jars', 31.00, 31, 0, 0);
INSERT INTO Products VALUES (8, 'Gorgonzola Telino', 4, '12 - 100 g pkgs', 12.50, 0, 20, 1);

-- No rows yet: the first record is added through the page.
CREATE TABLE Shippers (
  Active bit NOT NULL DEFAULT 1,
  ShipperID INTEGER PRIMARY KEY,
  CompanyName nvarchar(40) NOT NULL COLLATE NOCASE);
