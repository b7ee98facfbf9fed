-- The Nwind tables the pages read, with their seed rows. start.sh makes webdb/Nwind.mdb (a SQLite
-- file, at the path the pages name) from this script when it is missing.
DROP TABLE IF EXISTS Customers;
DROP TABLE IF EXISTS Products;
DROP TABLE IF EXISTS Categories;

CREATE TABLE Customers (
    CustomerID INTEGER PRIMARY KEY AUTOINCREMENT,
    CompanyName VARCHAR(40),
    ContactName VARCHAR(30),
    Phone VARCHAR(24),
    ConcurrencyID INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE Categories (
    CategoryID INTEGER PRIMARY KEY AUTOINCREMENT,
    CategoryName VARCHAR(15)
);

CREATE TABLE Products (
    ProductID INTEGER PRIMARY KEY AUTOINCREMENT,
    ProductName VARCHAR(40),
    UnitPrice CURRENCY,
    CategoryID INTEGER REFERENCES Categories (CategoryID)
);

INSERT INTO Customers (CustomerID, CompanyName, ContactName, Phone, ConcurrencyID) VALUES
    (44, 'Alfreds Futterkiste', 'Maria Anders', '030-0074321', 0),
    (45, 'Ana Trujillo Emparedados', 'Ana Trujillo', '(5) 555-4729', 0),
    (46, 'Antonio Moreno Taqueria', 'Antonio Moreno', '(5) 555-3932', 0),
    (47, 'Around the Horn', 'Thomas Hardy', '(171) 555-7788', 2),
    (48, 'Berglunds snabbkop', 'Christina Berglund', '0921-12 34 65', 0),
    (49, 'Blauer See Delikatessen', 'Hanna Moos', '0621-08460', 5),
    (50, 'Blondel pere et fils', 'Frederique Citeaux', '88.60.15.31', 0);

INSERT INTO Categories (CategoryID, CategoryName) VALUES
    (1, 'Beverages'),
    (2, 'Condiments'),
    (3, 'Confections'),
    (4, 'Seafood');

INSERT INTO Products (ProductID, ProductName, UnitPrice, CategoryID) VALUES
    (119, 'Chai', 18, 1),
    (120, 'Chang', 19, 1),
    (121, 'Aniseed Syrup', 10, 2),
    (122, 'Ikura', 31, 4),
    (123, 'Pavlova', 17.45, 3),
    (124, 'Konbu', 6, 4);
