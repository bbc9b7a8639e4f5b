CREATE TABLE Customers (CustomerID INTEGER PRIMARY KEY, Name TEXT);
CREATE TABLE Orders (OrderID INTEGER PRIMARY KEY, CustomerID INTEGER, Product TEXT);
INSERT INTO Customers VALUES (1, 'Ada'), (2, 'Brian'), (3, 'Carla');
INSERT INTO Orders VALUES (10, 1, 'Keyboard'), (11, 1, 'Mouse'), (12, 2, 'Monitor'), (13, 3, 'Cable'), (14, 3, 'Dock');
