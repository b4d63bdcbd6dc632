-- A small report-data source database for the example and the tests: customers and their orders.
CREATE TABLE Customers (
  CustomerID INT NOT NULL PRIMARY KEY,
  CompanyName VARCHAR(60) NOT NULL,
  Country VARCHAR(30) NOT NULL,
  CreditLimit DECIMAL(10,2) NOT NULL
);
CREATE TABLE Orders (
  OrderID INT NOT NULL PRIMARY KEY,
  CustomerID INT NOT NULL,
  OrderDate DATE NOT NULL,
  Amount DECIMAL(10,2) NOT NULL
);
INSERT INTO Customers (CustomerID, CompanyName, Country, CreditLimit) VALUES
  (1, 'Alpine Tools', 'Austria', 5000.00),
  (2, 'Baltic Freight', 'Latvia', 12000.00),
  (3, 'Cedar Books', 'Canada', 800.00),
  (4, 'Delta Farms', 'Canada', 2500.00);
INSERT INTO Orders (OrderID, CustomerID, OrderDate, Amount) VALUES
  (10, 1, '2024-01-15', 120.50),
  (11, 1, '2024-02-03', 80.00),
  (12, 2, '2024-02-10', 1500.00),
  (13, 3, '2024-03-01', 45.25),
  (14, 4, '2024-03-05', 300.00),
  (15, 4, '2024-04-20', 610.75);
