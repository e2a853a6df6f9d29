-- Test data beside the sample: store 102 with no StoreBrandName; its bill B1 has no customer and
-- no discount, its bill B2 has a customer code with no customer.
INSERT INTO stores (storecode, address1, cityname) VALUES (102, 'Station Road', 'Nashik');
INSERT INTO bills VALUES
    (102, '2026-12-01', 'B', 1, '10:05', '0', NULL, 1, 0.00, 250.00, 0.00),
    (102, '2026-12-01', 'B', 2, '10:10', 'C999', NULL, 1, 0.00, 250.00, 0.00);
INSERT INTO billlines VALUES
    (102, '2026-12-01', 'B', 1, 1, 'MG-0001', 'Coffee Mug', 250.00, 1, 250.00, 0.00, 0.00, 0.00, 5.00, 11.90, 250.00),
    (102, '2026-12-01', 'B', 2, 1, 'MG-0001', 'Coffee Mug', 250.00, 1, 250.00, 0.00, 0.00, 0.00, 5.00, 11.90, 250.00);
INSERT INTO billpayments VALUES (102, '2026-12-01', 'B', 1, 1, 'Cash', 250.00, NULL, NULL, NULL, NULL, NULL, NULL);
