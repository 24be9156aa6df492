-- Stand-in for the host's SQL Server database: the plainest tables and procedures that GarroTix reads through the
-- stand-in classes, with seed rows for the README's example and the tests. stubs/db.sh loads it.
CREATE DOMAIN NoNullText AS text NOT NULL DEFAULT '';
CREATE DOMAIN Amount AS numeric(12, 2) NOT NULL DEFAULT 0;

CREATE TABLE Setup (ClientName text, Decimals int);
CREATE TABLE StoreOption (StoreCode int, ParamKey text, OptionValue text NOT NULL, PRIMARY KEY (StoreCode, ParamKey));
CREATE TABLE City (CityCode int PRIMARY KEY, CityName text);
CREATE TABLE Store (StoreCode int PRIMARY KEY, Address1 NoNullText, Address2 NoNullText, Address3 NoNullText,
    City int NOT NULL DEFAULT 0, Pincode NoNullText, LandLine NoNullText, StoreBrandName NoNullText,
    DLNumber NoNullText, TINNumber NoNullText, CSTNumber NoNullText);
CREATE TABLE Supplier (SupplierCode text PRIMARY KEY, SupplierName NoNullText, SPAddress1 NoNullText,
    SPAddress2 NoNullText, SPAddress3 NoNullText, SPLandLine NoNullText, SPMobile NoNullText,
    TDCSTNumber NoNullText, TDTINNumber NoNullText, TDDLNumber NoNullText);
-- TransID: 3 for a GRN, 4 for a purchase return, 37 for a pending (temporary) GRN.
CREATE TABLE GRNHeader (StoreCode int, GRNDate date, GRNSeries text, GRNNumber int, TransID int NOT NULL,
    TransactionValidity int NOT NULL DEFAULT 0, SupplierCode text NOT NULL, NetAmount Amount, OtherDebits Amount,
    InvoiceAmount Amount, OtherCredits Amount, UserName NoNullText, DueDate date, GRNTime NoNullText,
    InvoiceDate date NOT NULL, InvoiceNumber NoNullText, DiscountPercentage Amount, DiscountAmount Amount,
    PONumber NoNullText, PODate date, TotalItems int NOT NULL, TotalQuantity Amount, GrossAmount Amount,
    PRIMARY KEY (StoreCode, GRNDate, GRNSeries, GRNNumber));
CREATE TABLE GRNDetail (StoreCode int, GRNDate date, GRNSeries text, GRNNumber int, LineNumber int,
    SubLocation NoNullText, ProductCode text NOT NULL, ProductName NoNullText, StockReceived Amount,
    PurchasePrice Amount, PTax Amount, MRP Amount, STax Amount, Amount Amount, TotalAmount Amount, TotalTax Amount,
    PRIMARY KEY (StoreCode, GRNDate, GRNSeries, GRNNumber, LineNumber));
CREATE TABLE PendingGRNHeader (LIKE GRNHeader INCLUDING ALL);
CREATE TABLE PendingGRNDetail (LIKE GRNDetail INCLUDING ALL);

-- The store's details as <StoreDetails><Store .../></StoreDetails>, or a message for an unknown code.
CREATE FUNCTION ssp_GetStoreDetails4PrintOut(Code text) RETURNS text LANGUAGE sql AS $$
SELECT COALESCE((SELECT xmlelement(name "StoreDetails", xmlelement(name "Store", xmlattributes(
        s.Address1 AS "Address1", s.Address2 AS "Address2", s.Address3 AS "Address3", s.City AS "City",
        COALESCE(c.CityName, '') AS "CityName", s.Pincode AS "Pincode", s.LandLine AS "LandLine",
        s.StoreBrandName AS "StoreBrandName", s.DLNumber AS "DLNumber", s.TINNumber AS "TINNumber",
        s.CSTNumber AS "CSTNumber")))::text
    FROM Store s LEFT JOIN City c ON c.CityCode = s.City WHERE s.StoreCode::text = Code), 'No store with code ' || Code)
$$;

-- The supplier's details as <SupplierDetails><Supplier .../></SupplierDetails>, or a message for an unknown code.
CREATE FUNCTION ssp_GetSupplierDetails4PrintOut(Code text) RETURNS text LANGUAGE sql AS $$
SELECT COALESCE((SELECT xmlelement(name "SupplierDetails", xmlelement(name "Supplier", xmlattributes(
        SupplierCode AS "SupplierCode", SupplierName AS "SupplierName", SPAddress1 AS "SPAddress1",
        SPAddress2 AS "SPAddress2", SPAddress3 AS "SPAddress3", SPLandLine AS "SPLandLine", SPMobile AS "SPMobile",
        TDCSTNumber AS "TDCSTNumber", TDTINNumber AS "TDTINNumber", TDDLNumber AS "TDDLNumber")))::text
    FROM Supplier WHERE SupplierCode = Code), 'No supplier with code ' || Code)
$$;

INSERT INTO Setup VALUES ('Harbour Stores Ltd', 2);
INSERT INTO City VALUES (1, 'MADURAI');
-- Store 1 has the print-header options and a brand name; store 2 has neither.
INSERT INTO StoreOption VALUES (1, 'InvoicePrintHeaderMessage1', 'Goods Received Note'), (1, 'PurchaseReturnPrintHeader', 'Debit Note');
INSERT INTO Store VALUES (1, '12 Market Road', 'Anna Nagar', '', 1, '625020', '0452-2530011', 'Harbour Mart', 'DL-4471', 'TIN-3307', '');
INSERT INTO Store (StoreCode, Address1) VALUES (2, '5 Lake View');
INSERT INTO Supplier VALUES ('S01', 'Deccan Foods', '44 Mill Street', 'Sidco Estate', 'Coimbatore', '0422-2290100', '', 'CST-881', 'TIN-5521', 'DL-9012'),
    ('S02', 'Kaveri Oils', '3 Bund Road', '', '', '', '9840012345', '', '', '');

INSERT INTO GRNHeader (StoreCode, GRNDate, GRNSeries, GRNNumber, TransID, TransactionValidity, SupplierCode, NetAmount,
    OtherDebits, InvoiceAmount, OtherCredits, UserName, DueDate, GRNTime, InvoiceDate, InvoiceNumber, PONumber, PODate,
    TotalItems, TotalQuantity, GrossAmount) VALUES
    (1, '2026-08-01', 'GR', 1, 3, 0, 'S01', 1234.56, 10, 1234.50, 10, 'ravi', '2026-08-31', '10:45', '2026-07-30', 'INV-7781', 'PO-118', '2026-07-25', 3, 16, 1149.10),
    (1, '2026-08-01', 'GR', 2, 3, 1, 'S01', 112, 0, 112, 0, 'ravi', NULL, '11:05', '2026-07-31', 'INV-7790', '', NULL, 1, 1, 100),
    (1, '2026-08-01', 'PR', 1, 4, 0, 'S02', 112, 0, 112, 0, 'ravi', NULL, '12:30', '2026-07-31', 'INV-7791', '', NULL, 1, 1, 100),
    (2, '2026-08-01', 'GR', 1, 3, 0, 'S01', 112, 0, 112, 0, 'meena', NULL, '09:15', '2026-07-31', 'INV-7792', '', NULL, 1, 1, 100),
    (2, '2026-08-01', 'PR', 2, 4, 0, 'S02', 112, 0, 112, 0, 'meena', NULL, '09:40', '2026-07-31', 'INV-7793', '', NULL, 1, 1, 100),
    -- A GRN whose supplier the supplier table does not hold.
    (2, '2026-08-01', 'GR', 9, 3, 0, 'S99', 112, 0, 112, 0, 'meena', NULL, '09:50', '2026-07-31', 'INV-7794', '', NULL, 1, 1, 100);
-- The pending (temporary) GRNs TG 1 of stores 1 and 2 are copies of these headers.
INSERT INTO PendingGRNHeader SELECT * FROM GRNHeader WHERE (StoreCode, GRNSeries, GRNNumber) IN ((1, 'GR', 2), (2, 'GR', 1));
UPDATE PendingGRNHeader SET GRNSeries = 'TG', GRNNumber = 1, TransID = 37, TransactionValidity = 0, GRNTime = '15:20';

INSERT INTO GRNDetail VALUES
    (1, '2026-08-01', 'GR', 1, 1, 'A1', 'P100', 'Basmati Rice 5kg', 10, 50, 5, 60, 52.50, 500, 525, 25),
    (1, '2026-08-01', 'GR', 1, 2, 'A2', 'P200', 'Sunflower Oil 1L', 4, 100, 12, 130, 112, 400, 448, 48),
    (1, '2026-08-01', 'GR', 1, 3, 'B1', 'P300', 'Toor Dal 1kg', 2, 124.55, 5, 140, 130.78, 249.10, 261.56, 12.46);
-- Every other transaction has one line.
INSERT INTO GRNDetail SELECT StoreCode, GRNDate, GRNSeries, GRNNumber, 1, 'A2', 'P200', 'Sunflower Oil 1L', 1, 100, 12, 130, 112, 100, 112, 12
    FROM GRNHeader WHERE GRNNumber > 1 OR StoreCode > 1 OR GRNSeries <> 'GR';
INSERT INTO PendingGRNDetail SELECT StoreCode, GRNDate, GRNSeries, GRNNumber, 1, 'C1', 'P400', 'Green Tea 250g', 1, 100, 12, 120, 112, 100, 112, 12
    FROM PendingGRNHeader;
