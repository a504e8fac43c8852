-- The part of Northwind that CRWebSamples reads, with a little sample data.
CREATE TABLE Customers (CustomerID nchar(5) PRIMARY KEY, CompanyName nvarchar(40) NOT NULL);
CREATE TABLE Orders (OrderID int PRIMARY KEY, CustomerID nchar(5) REFERENCES Customers);
CREATE TABLE Products (ProductID int PRIMARY KEY, ProductName nvarchar(40) NOT NULL);
CREATE TABLE [Order Details] (OrderID int REFERENCES Orders, ProductID int REFERENCES Products, UnitPrice money NOT NULL, Quantity smallint NOT NULL, PRIMARY KEY (OrderID, ProductID));
GO
INSERT INTO Customers VALUES ('ALFKI', 'Alfreds Futterkiste'), ('ANATR', 'Ana Trujillo Emparedados'), ('BERGS', 'Berglunds snabbkop'), ('PARIS', 'Paris specialites');
INSERT INTO Orders VALUES (10643, 'ALFKI'), (10692, 'ALFKI'), (10308, 'ANATR'), (10625, 'ANATR'), (10278, 'BERGS');
INSERT INTO Products VALUES (1, 'Chai'), (2, 'Chang'), (28, 'Rossle Sauerkraut'), (39, 'Chartreuse verte'), (46, 'Spegesild'), (63, 'Vegie-spread'), (69, 'Gudbrandsdalsost'), (70, 'Outback Lager');
INSERT INTO [Order Details] VALUES (10643, 28, 45.60, 15), (10643, 39, 18, 21), (10643, 46, 12, 2), (10692, 63, 43.90, 20),
    (10308, 69, 28.80, 1), (10308, 70, 12, 5), (10625, 1, 18, 3), (10278, 2, 19, 16), (10278, 63, 43.90, 8);
GO
CREATE PROCEDURE GetInvoiceForCustomer_sp @CustomerID nchar(5), @OrderID int AS
SELECT c.CustomerID, c.CompanyName, o.OrderID, p.ProductName, d.Quantity, d.UnitPrice
FROM Customers c JOIN Orders o ON o.CustomerID = c.CustomerID
JOIN [Order Details] d ON d.OrderID = o.OrderID JOIN Products p ON p.ProductID = d.ProductID
WHERE c.CustomerID = @CustomerID AND o.OrderID = @OrderID
GO
