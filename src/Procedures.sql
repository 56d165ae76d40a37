CREATE PROCEDURE GetCustomers_sp AS
SELECT CustomerID, CompanyName FROM Customers;
GO
CREATE PROCEDURE GetProducts_sp AS
SELECT ProductID, ProductName, UnitPrice, UnitsInStock FROM Products;
GO
CREATE PROCEDURE InsertOrder_sp @iOrderID bigint OUTPUT, @cCustomerID nchar(5) AS
INSERT INTO Orders (CustomerID, OrderDate) VALUES (@cCustomerID, CURRENT_TIMESTAMP);
SELECT @iOrderID = SCOPE_IDENTITY();
GO
CREATE PROCEDURE AddNewDetail_sp @iOrderID int, @iProductID int, @mnUnitPrice money, @iQuantity smallint, @fDiscount real AS
INSERT INTO [Order Details] (OrderID, ProductID, UnitPrice, Quantity, Discount)
VALUES (@iOrderID, @iProductID, @mnUnitPrice, @iQuantity, @fDiscount);
GO
