-- The tests' own rows: shops 1 and 2 for staff role 1, shop 3 for role 2 only; a deleted group, dept and product.
DELETE FROM ProductLevel; DELETE FROM StaffRoleAccess; DELETE FROM ProductGroup; DELETE FROM ProductGroupShop;
DELETE FROM ProductDept; DELETE FROM Products; DELETE FROM Sales;
INSERT INTO ProductLevel VALUES (1, 'Shop A'), (2, 'Shop B'), (3, 'Shop C');
INSERT INTO StaffRoleAccess VALUES (1, 1), (1, 2), (2, 3);
INSERT INTO ProductGroup VALUES (1, 'G1', 'Drinks', 0), (2, 'G2', 'Food', 0), (3, 'G3', 'Old Drinks', 1), (4, 'G4', 'Toys', 0);
INSERT INTO ProductGroupShop VALUES (1, 1), (1, 2), (2, 1), (3, 1), (4, 3);
INSERT INTO ProductDept VALUES (1, 1, 'D1', 'Coffee', 0), (2, 1, 'D2', 'Tea', 0), (3, 1, 'D3', 'Old Coffee', 1), (4, 2, 'D4', 'Bakery', 0);
INSERT INTO Products VALUES (1, 1, 'P1', 'Latte', 0), (2, 1, 'P2', 'Mocha', 0), (3, 1, 'P3', 'Old Latte', 1),
  (4, 2, 'P4', 'Green Tea', 0), (5, 4, 'P5', 'Bread', 0);
INSERT INTO Sales (ShopID, SaleDateTime, ProductID, Qty) VALUES
  (1, '2025-03-05 09:00', 1, 2), (1, '2025-03-05 18:30', 1, 1), (2, '2025-03-20 12:00', 1, 4),
  (3, '2025-03-05 10:00', 1, 100), (1, '2025-04-01 00:00', 1, 5), (1, '2024-03-05 10:00', 1, 50),
  (1, '2025-03-31 23:59', 2, 6), (1, '2025-03-10 10:00', 3, 9), (1, '2025-03-11 10:00', 4, 1.5), (1, '2025-03-12 10:00', 5, 8);
