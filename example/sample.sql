-- Sample data for the example: store 101 with its options and terminal 7, a customer, and bill
-- A1001 of 1 December 2026 with three lines and one payment of each mode that prints differently.
INSERT INTO client VALUES ('Sample Retail Pvt Ltd');

INSERT INTO stores VALUES (101, 'SAMPLE FASHIONS', 'Sample Fashions Mall Road', '12 Mall Road', 'Near City Park',
    'Sector 4', 'Pune', '411001', '020-2555 0101', 'mallroad@sample.example', '27100000001', 'CST-55501');
INSERT INTO terminals VALUES (7, 101);
INSERT INTO storeoptions VALUES (101, 'BillHeaderMessage1', 'TAX INVOICE'), (101, 'ForwardFeed', '3');

INSERT INTO customers VALUES ('C001', 'Asha Kulkarni');

INSERT INTO bills VALUES (101, '2026-12-01', 'A', 1001, '18:42', 'C001', 'Ravi', 4, 150.00, 3196.00, 0.00);
INSERT INTO billlines VALUES
    (101, '2026-12-01', 'A', 1001, 1, 'SH-0042', 'Cotton Shirt', 799.00, 2, 1598.00, 100.00, 0.00, 100.00, 5.00, 71.33, 1498.00),
    (101, '2026-12-01', 'A', 1001, 2, 'JN-1107', 'Denim Jeans', 1299.00, 1, 1299.00, 0.00, 50.00, 50.00, 5.00, 59.48, 1249.00),
    (101, '2026-12-01', 'A', 1001, 3, 'BT-0310', 'Leather Belt', 449.00, 1, 449.00, 0.00, 0.00, 0.00, 12.50, 49.89, 449.00);
INSERT INTO billpayments VALUES
    (101, '2026-12-01', 'A', 1001, 1, 'Cash', 1000.00, NULL, NULL, NULL, NULL, NULL, NULL),
    (101, '2026-12-01', 'A', 1001, 2, 'CreditCard', 1000.00, 'XXXX-1234', 'VISA', NULL, NULL, NULL, NULL),
    (101, '2026-12-01', 'A', 1001, 3, 'Cheque', 500.00, NULL, NULL, NULL, NULL, 'State Bank', '123456'),
    (101, '2026-12-01', 'A', 1001, 4, 'CCN', 396.00, NULL, NULL, 'CN-0042', '2026-11-20', NULL, NULL),
    (101, '2026-12-01', 'A', 1001, 5, 'Coupon', 300.00, 'CPN-77', 'Gift', NULL, NULL, NULL, NULL);
