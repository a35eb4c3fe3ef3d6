CREATE TABLE products (barcode TEXT PRIMARY KEY, name TEXT NOT NULL, price TEXT NOT NULL);
INSERT INTO products VALUES ('5901234123457', 'Milk 2% 1L', '3.49');
INSERT INTO products VALUES ('5900000000017', 'Organic whole wheat bread 500g', '7.99');
INSERT INTO products VALUES ('12''34', 'Test item', '1.00');
