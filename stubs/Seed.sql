-- Made-up data for the SQL Server stand-in.
CREATE TABLE Customers (CustomerID TEXT PRIMARY KEY, CompanyName TEXT);
CREATE TABLE Products (ProductID INTEGER PRIMARY KEY, ProductName TEXT, UnitPrice REAL, UnitsInStock INTEGER);
CREATE TABLE Orders (OrderID INTEGER PRIMARY KEY, CustomerID TEXT NOT NULL REFERENCES Customers, OrderDate TEXT);
CREATE TABLE [Order Details] (OrderID INTEGER REFERENCES Orders, ProductID INTEGER REFERENCES Products,
    UnitPrice REAL, Quantity INTEGER, Discount REAL, PRIMARY KEY (OrderID, ProductID));
INSERT INTO Customers VALUES ('ACME1', 'Acme Hardware'), ('BLUE2', 'Bluebird Stores');
INSERT INTO Products VALUES (1, 'Brass hinge', 2.5, 100), (2, 'Oak shelf', 40.25, 12);
