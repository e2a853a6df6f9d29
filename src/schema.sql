-- The shop database as the bill-print formats read it. PostgreSQL stands in for the shop's SQL
-- Server: each ssp_ procedure returns one XML value, as a FOR XML procedure would, and no row
-- where nothing matches. Npgsql passes named parameters quoted, so their names keep their case.

CREATE TABLE client (clientname text NOT NULL);

CREATE TABLE stores (
    storecode int PRIMARY KEY,
    storebrandname1 text, storebrandname text,
    address1 text, address2 text, address3 text, cityname text, pincode text,
    landline text, email text, tinnumber text, cstnumber text);

CREATE TABLE terminals (
    terminalnumber int PRIMARY KEY,
    storecode int NOT NULL REFERENCES stores);

-- Per-store options such as BillHeaderMessage1 and ForwardFeed.
CREATE TABLE storeoptions (
    storecode int REFERENCES stores, paramkey text, paramvalue text NOT NULL,
    PRIMARY KEY (storecode, paramkey));

CREATE TABLE customers (customercode text PRIMARY KEY, customername text NOT NULL);

-- customercode '' or '0': a bill with no customer.
CREATE TABLE bills (
    storecode int REFERENCES stores, billdate date, billseries text, billnumber int,
    billtime text, customercode text NOT NULL DEFAULT '', salesmanname text,
    totalquantity int, discountamount numeric(12,2), billamount numeric(12,2) NOT NULL,
    rod numeric(12,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (storecode, billdate, billseries, billnumber));

CREATE TABLE billlines (
    storecode int, billdate date, billseries text, billnumber int, sno int,
    alternateproductcodes text NOT NULL DEFAULT '', productname text NOT NULL,
    mrp numeric(12,2) NOT NULL, quantity int NOT NULL, grossamount numeric(12,2) NOT NULL,
    discount numeric(12,2) NOT NULL DEFAULT 0, pdiscountamt numeric(12,2) NOT NULL DEFAULT 0,
    overallproductdiscountamt numeric(12,2) NOT NULL DEFAULT 0,
    tax numeric(5,2) NOT NULL DEFAULT 0, taxamount numeric(12,2) NOT NULL DEFAULT 0,
    amount numeric(12,2) NOT NULL,
    PRIMARY KEY (storecode, billdate, billseries, billnumber, sno),
    FOREIGN KEY (storecode, billdate, billseries, billnumber) REFERENCES bills);

CREATE TABLE billpayments (
    storecode int, billdate date, billseries text, billnumber int, payno int,
    paymentmode text NOT NULL, amount numeric(12,2) NOT NULL,
    modereference text, modetype text, ccnnumber text, ccndate date, bankname text, chequenumber text,
    PRIMARY KEY (storecode, billdate, billseries, billnumber, payno),
    FOREIGN KEY (storecode, billdate, billseries, billnumber) REFERENCES bills);

-- The store with that code or, for a test print, the store of the terminal with that number.
CREATE FUNCTION ssp_GetStoreDetails4PrintOut(code text) RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "StoreDetails", xmlelement(name "Store", xmlattributes(
        storebrandname1 AS "StoreBrandName1", storebrandname AS "StoreBrandName",
        address1 AS "Address1", address2 AS "Address2", address3 AS "Address3",
        cityname AS "CityName", pincode AS "Pincode", landline AS "LandLine", email AS "Email",
        tinnumber AS "TINNumber", cstnumber AS "CSTNumber")))
    FROM stores
    WHERE storecode = COALESCE((SELECT storecode FROM stores WHERE storecode = code::int),
                               (SELECT storecode FROM terminals WHERE terminalnumber = code::int))
$$;

CREATE FUNCTION ssp_GetCustomerDetails4PrintOut(code text) RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "CustomerDetails", xmlelement(name "Customer", xmlattributes(
        customercode AS "CustomerCode", customername AS "CustomerName")))
    FROM customers WHERE customercode = code
$$;

CREATE FUNCTION ssp_BillCopyHeader4Print("BDate" timestamp, "BSeries" text, "BNumber" int, "SCode" int)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "BillInfo", xmlelement(name "BillHeader", xmlattributes(
        customercode AS "CustomerCode", billtime AS "BillTime", totalquantity AS "TotalQuantity",
        discountamount AS "DiscountAmount", billamount AS "BillAmount", rod AS "ROD",
        salesmanname AS "SalesmanName")))
    FROM bills
    WHERE storecode = "SCode" AND billdate = "BDate"::date AND billseries = "BSeries" AND billnumber = "BNumber"
$$;

CREATE FUNCTION ssp_BillCopyDetail4Print("BDate" timestamp, "BSeries" text, "BNumber" int, "SCode" int)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "BillInfo", xmlagg(xmlelement(name "Product", xmlattributes(
        sno AS "SNo", alternateproductcodes AS "AlternateProductCodes", productname AS "ProductName",
        mrp AS "MRP", quantity AS "Quantity", grossamount AS "GrossAmount", discount AS "Discount",
        pdiscountamt AS "PDiscountAmt", overallproductdiscountamt AS "OverAllProductDiscountAmt",
        tax AS "Tax", taxamount AS "TaxAmount", amount AS "Amount")) ORDER BY sno))
    FROM billlines
    WHERE storecode = "SCode" AND billdate = "BDate"::date AND billseries = "BSeries" AND billnumber = "BNumber"
    HAVING count(*) > 0
$$;

CREATE FUNCTION ssp_BillCopyPaymentDetails("BDate" timestamp, "BSeries" text, "BNumber" int, "SCode" int)
RETURNS TABLE ("PaymentMode" text, "Amount" numeric, "ModeReference" text, "ModeType" text,
               "CCNNumber" text, "CCNDate" date, "BankName" text, "ChequeNumber" text)
LANGUAGE sql AS $$
    SELECT paymentmode, amount, modereference, modetype, ccnnumber, ccndate, bankname, chequenumber
    FROM billpayments
    WHERE storecode = "SCode" AND billdate = "BDate"::date AND billseries = "BSeries" AND billnumber = "BNumber"
    ORDER BY payno
$$;
