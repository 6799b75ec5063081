-- The plainest working Northwind database for the SQL Server stand-in (stubs/SqlServer).
-- Batches are separated by GO lines; procedures are CREATE PROCEDURE Name @Param type, ... AS <body>.
CREATE TABLE Categories (CategoryID INT PRIMARY KEY, CategoryName NVARCHAR(15) NOT NULL, Description NVARCHAR(200))
GO
INSERT INTO Categories VALUES
 (1, 'Beverages', 'Soft drinks, coffees, teas, beers, and ales'),
 (2, 'Condiments', 'Sweet and savory sauces, relishes, spreads, and seasonings'),
 (3, 'Confections', 'Desserts, candies, and sweet breads')
GO
CREATE TABLE Products (ProductID INT PRIMARY KEY, ProductName NVARCHAR(40) NOT NULL, SupplierID INT,
 CategoryID INT REFERENCES Categories, QuantityPerUnit NVARCHAR(20), UnitPrice MONEY, UnitsInStock INT,
 UnitsOnOrder INT, ReorderLevel INT, Discontinued BIT NOT NULL)
GO
INSERT INTO Products VALUES
 (1, 'Chai', 1, 1, '10 boxes x 20 bags', 18, 39, 0, 10, 0),
 (2, 'Chang', 1, 1, '24 - 12 oz bottles', 19, 17, 40, 25, 0),
 (3, 'Aniseed Syrup', 1, 2, '12 - 550 ml bottles', 10, 13, 70, 25, 0),
 (4, 'Chef Anton''s Cajun Seasoning', 2, 2, '48 - 6 oz jars', 22, 53, 0, 0, 0),
 (5, 'Chef Anton''s Gumbo Mix', 2, 2, '36 boxes', 21.35, 0, 0, 0, 1),
 (16, 'Pavlova', 7, 3, '32 - 500 g boxes', 17.45, 29, 0, 10, 0),
 (19, 'Teatime Chocolate Biscuits', 8, 3, '10 boxes x 12 pieces', 9.2, 25, 0, 5, 0),
 (24, 'Guarana Fantastica', 10, 1, '12 - 355 ml cans', 4.5, 20, 0, 0, 1)
GO
CREATE VIEW [Products by Category] AS
SELECT Categories.CategoryName, Products.ProductName, Products.QuantityPerUnit, Products.UnitsInStock, Products.Discontinued
FROM Categories INNER JOIN Products ON Categories.CategoryID = Products.CategoryID
WHERE Products.Discontinued <> 1
ORDER BY Categories.CategoryName, Products.ProductName
GO
CREATE TABLE Customers (CustomerID NCHAR(5) PRIMARY KEY, CompanyName NVARCHAR(40) NOT NULL, City NVARCHAR(15), Country NVARCHAR(15))
GO
INSERT INTO Customers VALUES
 ('ALFKI', 'Alfreds Futterkiste', 'Berlin', 'Germany'),
 ('ANATR', 'Ana Trujillo Emparedados y helados', 'Mexico D.F.', 'Mexico'),
 ('ANTON', 'Antonio Moreno Taqueria', 'Mexico D.F.', 'Mexico'),
 ('BERGS', 'Berglunds snabbkop', 'Lulea', 'Sweden')
GO
CREATE TABLE Orders (OrderID INT PRIMARY KEY, CustomerID NCHAR(5) REFERENCES Customers, OrderDate DATETIME, ShippedDate DATETIME)
GO
INSERT INTO Orders VALUES
 (10643, 'ALFKI', '1997-08-25 00:00:00', '1997-09-02 00:00:00'),
 (10692, 'ALFKI', '1997-10-03 00:00:00', '1997-10-13 00:00:00'),
 (10702, 'ALFKI', '1997-10-13 00:00:00', NULL),
 (10308, 'ANATR', '1996-09-18 00:00:00', '1996-09-24 00:00:00'),
 (10365, 'ANTON', '1996-11-27 00:00:00', NULL),
 (10278, 'BERGS', '1996-08-12 00:00:00', NULL)
GO
CREATE TABLE [Order Details] (OrderID INT REFERENCES Orders, ProductID INT REFERENCES Products, UnitPrice MONEY NOT NULL,
 Quantity INT NOT NULL, PRIMARY KEY (OrderID, ProductID))
GO
INSERT INTO [Order Details] VALUES
 (10643, 1, 18, 15), (10643, 3, 10, 21), (10643, 19, 9.2, 2),
 (10692, 16, 17.45, 20),
 (10702, 3, 10, 6), (10702, 24, 4.5, 15),
 (10308, 2, 15.2, 1), (10308, 4, 17.6, 5),
 (10365, 5, 16.8, 24),
 (10278, 1, 14.4, 16), (10278, 16, 13.9, 15)
GO
CREATE TABLE Employees (EmployeeID INTEGER PRIMARY KEY, LastName NVARCHAR(20) NOT NULL, FirstName NVARCHAR(10) NOT NULL,
 Title NVARCHAR(30), TitleOfCourtesy NVARCHAR(25), BirthDate DATETIME, HireDate DATETIME, Address NVARCHAR(60),
 City NVARCHAR(15), Region NVARCHAR(15), PostalCode NVARCHAR(10), Country NVARCHAR(15), HomePhone NVARCHAR(24),
 Extension NVARCHAR(4), ReportsTo INT, PhotoPath NVARCHAR(255), Salary MONEY)
GO
INSERT INTO Employees VALUES
 (1, 'Davolio', 'Nancy', 'Sales Representative', 'Ms.', '1948-12-08 00:00:00', '1992-05-01 00:00:00', '507 - 20th Ave. E.', 'Seattle', 'WA', '98122', 'USA', '(206) 555-9857', '5467', 2, 'nancy.bmp', 2000),
 (2, 'Fuller', 'Andrew', 'Vice President, Sales', 'Dr.', '1952-02-19 00:00:00', '1992-08-14 00:00:00', '908 W. Capital Way', 'Tacoma', 'WA', '98401', 'USA', '(206) 555-9482', '3457', NULL, 'andrew.bmp', 4000),
 (3, 'Leverling', 'Janet', 'Sales Representative', 'Ms.', '1963-08-30 00:00:00', '1992-04-01 00:00:00', '722 Moss Bay Blvd.', 'Kirkland', 'WA', '98033', 'USA', '(206) 555-3412', '3355', 2, 'janet.bmp', 2500)
GO
-- The time of the last change to Employees; it moves on by at least 10 ms each time, so that two
-- changes never share one value at the 1/300 s precision of a datetime.
CREATE TABLE EmployeesLastChange (LastChanged DATETIME NOT NULL)
GO
INSERT INTO EmployeesLastChange VALUES (strftime('%Y-%m-%d %H:%M:%f', 'now'))
GO
CREATE TRIGGER EmployeesInserted AFTER INSERT ON Employees BEGIN
 UPDATE EmployeesLastChange SET LastChanged = strftime('%Y-%m-%d %H:%M:%f', max(julianday('now'), julianday(LastChanged) + 0.01 / 86400));
END
GO
CREATE TRIGGER EmployeesUpdated AFTER UPDATE ON Employees BEGIN
 UPDATE EmployeesLastChange SET LastChanged = strftime('%Y-%m-%d %H:%M:%f', max(julianday('now'), julianday(LastChanged) + 0.01 / 86400));
END
GO
CREATE PROCEDURE SetOrderShipped @OrderID int AS
UPDATE Orders SET ShippedDate = datetime('now') WHERE OrderID = @OrderID
GO
CREATE PROCEDURE GetEmployees AS
SELECT * FROM Employees ORDER BY EmployeeID
GO
CREATE PROCEDURE TimeStampLastEmployeeChange AS
SELECT LastChanged FROM EmployeesLastChange
GO
CREATE PROCEDURE UpdateEmployee @EmployeeID int, @LastName nvarchar(20), @FirstName nvarchar(10), @Title nvarchar(30),
 @TitleOfCortesy nvarchar(25), @BirthDate datetime, @HireDate datetime, @Address nvarchar(60), @City nvarchar(15),
 @Region nvarchar(15), @PostalCode nvarchar(10), @Country nvarchar(15), @HomePhone nvarchar(24), @Extension nvarchar(4),
 @ReportsTo int, @PhotoPath nvarchar(255), @Salary money AS
UPDATE Employees SET LastName = @LastName, FirstName = @FirstName, Title = @Title, TitleOfCourtesy = @TitleOfCortesy,
 BirthDate = @BirthDate, HireDate = @HireDate, Address = @Address, City = @City, Region = @Region,
 PostalCode = @PostalCode, Country = @Country, HomePhone = @HomePhone, Extension = @Extension,
 ReportsTo = @ReportsTo, PhotoPath = @PhotoPath, Salary = @Salary
WHERE EmployeeID = @EmployeeID
GO
CREATE PROCEDURE InsertEmployee @LastName nvarchar(20), @FirstName nvarchar(10), @Title nvarchar(30),
 @TitleOfCortesy nvarchar(25), @BirthDate datetime, @HireDate datetime, @Address nvarchar(60), @City nvarchar(15),
 @Region nvarchar(15), @PostalCode nvarchar(10), @Country nvarchar(15), @HomePhone nvarchar(24), @Extension nvarchar(4),
 @ReportsTo int, @PhotoPath nvarchar(255), @Salary money AS
INSERT INTO Employees (LastName, FirstName, Title, TitleOfCourtesy, BirthDate, HireDate, Address, City, Region,
 PostalCode, Country, HomePhone, Extension, ReportsTo, PhotoPath, Salary)
VALUES (@LastName, @FirstName, @Title, @TitleOfCortesy, @BirthDate, @HireDate, @Address, @City, @Region,
 @PostalCode, @Country, @HomePhone, @Extension, @ReportsTo, @PhotoPath, @Salary)
GO
CREATE PROCEDURE ChangeEmployeesSalary @Increase money AS
UPDATE Employees SET Salary = Salary + @Increase
GO
