-- The purchase print's tables and the procedures that it calls, as PostgreSQL functions.
-- Run on every start: it creates what is missing and replaces the functions.
CREATE TABLE IF NOT EXISTS Setup (ClientName varchar(100) NOT NULL);

CREATE TABLE IF NOT EXISTS Store (
    StoreCode int PRIMARY KEY, StoreBrandName varchar(100), Address1 varchar(100), Address2 varchar(100),
    Address3 varchar(100), CityName varchar(50), Pincode varchar(10), LandLine varchar(30), Email varchar(100),
    TINNumber varchar(30), CSTNumber varchar(30), WareHouseCode int, Precision int NOT NULL DEFAULT 2);

CREATE TABLE IF NOT EXISTS Options (
    StoreCode int, ParamKey varchar(50), ParamValue varchar(200), PRIMARY KEY (StoreCode, ParamKey));

CREATE TABLE IF NOT EXISTS Supplier (
    SupplierCode varchar(20) PRIMARY KEY, SupplierName varchar(100), Address1 varchar(100), Address2 varchar(100),
    Address3 varchar(100), CityName varchar(50), PinCode varchar(10), Mobile varchar(30), TINNumber varchar(30));

CREATE TABLE IF NOT EXISTS Tax (TaxCode int PRIMARY KEY, TaxName varchar(50));

-- TransID: 3 GRN, 4 purchase return, 19 supplier DC, 67 supplier DC return; 37 temporary GRN.
CREATE TABLE IF NOT EXISTS GRNHeader (
    GRNDate date, StoreCode int, GRNSeries varchar(10), GRNNumber int, TransID int NOT NULL,
    SupplierCode varchar(20) REFERENCES Supplier, TransactionValidity int NOT NULL DEFAULT 0, UserName varchar(50),
    Remarks varchar(200), LRNumber varchar(30), LRDate date, PONumber varchar(30), PODate date,
    TotalQuantity numeric(12,3), GrossAmount numeric(12,2), NetAmount numeric(12,2), NetTax numeric(12,2),
    CSTAmount numeric(12,2) DEFAULT 0, OtherCredits numeric(12,2) DEFAULT 0, OtherDebits numeric(12,2) DEFAULT 0,
    ROD numeric(12,2) DEFAULT 0, PRIMARY KEY (GRNDate, StoreCode, GRNSeries, GRNNumber));
CREATE TABLE IF NOT EXISTS PendingGRNHeader (LIKE GRNHeader INCLUDING ALL);

CREATE TABLE IF NOT EXISTS GRNDetail (
    GRNDate date, StoreCode int, GRNSeries varchar(10), GRNNumber int, LineNumber int,
    AlternateProductCodes varchar(50), SizeName varchar(20), Quantity numeric(12,3), MRP numeric(12,2),
    PurchasePrice numeric(12,2), PurchaseTaxCode int REFERENCES Tax, TotalTax numeric(12,2),
    PRIMARY KEY (GRNDate, StoreCode, GRNSeries, GRNNumber, LineNumber));
CREATE TABLE IF NOT EXISTS PendingGRNDetail (LIKE GRNDetail INCLUDING ALL);

-- The rows that InvoicePrintHelper turns into XML: each column's name becomes an attribute.
DO $$ BEGIN
    CREATE TYPE InvoiceCopyHeader AS ("SupplierCode" text, "GRNDate" text, "TransID" text, "TransactionValidity" text,
        "UserName" text, "Remarks" text, "LRNumber" text, "LRDate" text, "PODate" text, "PONumber" text,
        "TotalQuantity" text, "GrossAmount" text, "NetAmount" text, "NetTax" text, "CSTAmount" text,
        "OtherCredits" text, "OtherDebits" text, "ROD" text);
    CREATE TYPE InvoiceCopyDetail AS ("PurchaseTaxCode" text, "PTax" text, "Amount" text, "TotalTax" text);
EXCEPTION WHEN duplicate_object THEN NULL;
END $$;

CREATE OR REPLACE FUNCTION ssp_InvoiceCopyHeader4Print("gDate" timestamp, "SCode" int, "gSeries" text, "gNumber" int)
RETURNS SETOF InvoiceCopyHeader LANGUAGE sql AS $$
    SELECT SupplierCode, to_char(GRNDate, 'DD/MM/YYYY'), TransID::text, TransactionValidity::text, UserName, Remarks,
        LRNumber, to_char(LRDate, 'DD/MM/YYYY'), to_char(PODate, 'DD/MM/YYYY'), PONumber, TotalQuantity::text,
        GrossAmount::text, NetAmount::text, NetTax::text, CSTAmount::text, OtherCredits::text, OtherDebits::text, ROD::text
    FROM GRNHeader WHERE GRNDate = "gDate" AND StoreCode = "SCode" AND GRNSeries = "gSeries" AND GRNNumber = "gNumber" $$;

CREATE OR REPLACE FUNCTION ssp_InvoiceCopyTempHeader4Print("gDate" timestamp, "SCode" int, "gSeries" text, "gNumber" int)
RETURNS SETOF InvoiceCopyHeader LANGUAGE sql AS $$
    SELECT SupplierCode, to_char(GRNDate, 'DD/MM/YYYY'), TransID::text, TransactionValidity::text, UserName, Remarks,
        LRNumber, to_char(LRDate, 'DD/MM/YYYY'), to_char(PODate, 'DD/MM/YYYY'), PONumber, TotalQuantity::text,
        GrossAmount::text, NetAmount::text, NetTax::text, CSTAmount::text, OtherCredits::text, OtherDebits::text, ROD::text
    FROM PendingGRNHeader WHERE GRNDate = "gDate" AND StoreCode = "SCode" AND GRNSeries = "gSeries" AND GRNNumber = "gNumber" $$;

CREATE OR REPLACE FUNCTION ssp_InvoiceCopyDetail4Print("gDate" timestamp, "SCode" int, "gSeries" text, "gNumber" int)
RETURNS SETOF InvoiceCopyDetail LANGUAGE sql AS $$
    SELECT d.PurchaseTaxCode::text, t.TaxName, round(d.Quantity * d.PurchasePrice, 2)::text, d.TotalTax::text
    FROM GRNDetail d JOIN Tax t ON t.TaxCode = d.PurchaseTaxCode
    WHERE GRNDate = "gDate" AND StoreCode = "SCode" AND GRNSeries = "gSeries" AND GRNNumber = "gNumber" ORDER BY LineNumber $$;

CREATE OR REPLACE FUNCTION ssp_InvoiceCopyTempDetail4Print("gDate" timestamp, "SCode" int, "gSeries" text, "gNumber" int)
RETURNS SETOF InvoiceCopyDetail LANGUAGE sql AS $$
    SELECT d.PurchaseTaxCode::text, t.TaxName, round(d.Quantity * d.PurchasePrice, 2)::text, d.TotalTax::text
    FROM PendingGRNDetail d JOIN Tax t ON t.TaxCode = d.PurchaseTaxCode
    WHERE GRNDate = "gDate" AND StoreCode = "SCode" AND GRNSeries = "gSeries" AND GRNNumber = "gNumber" ORDER BY LineNumber $$;

-- The lines of the printed table; Ixtelin reads Quantity, MRP, AlternateProductCodes, PurchasePrice and SizeName.
CREATE OR REPLACE FUNCTION ssp_InvoiceCopyDetailXML("gDate" timestamp, "SCode" int, "gSeries" text, "gNumber" int, "Mode" text DEFAULT '1')
RETURNS SETOF GRNDetail LANGUAGE sql AS $$
    SELECT * FROM GRNDetail
    WHERE GRNDate = "gDate" AND StoreCode = "SCode" AND GRNSeries = "gSeries" AND GRNNumber = "gNumber" ORDER BY LineNumber $$;

CREATE OR REPLACE FUNCTION ssp_InvoiceCopyTempDetailXML("gDate" timestamp, "SCode" int, "gSeries" text, "gNumber" int, "Mode" text DEFAULT '1')
RETURNS SETOF PendingGRNDetail LANGUAGE sql AS $$
    SELECT * FROM PendingGRNDetail
    WHERE GRNDate = "gDate" AND StoreCode = "SCode" AND GRNSeries = "gSeries" AND GRNNumber = "gNumber" ORDER BY LineNumber $$;

-- A store, or a warehouse (a store row too), as <StoreDetails><Store .../></StoreDetails>; NULL when there is none.
CREATE OR REPLACE FUNCTION ssp_GetStoreDetails4PrintOut(code int) RETURNS text LANGUAGE sql AS $$
    SELECT xmlelement(name "StoreDetails", xmlelement(name "Store", xmlattributes(
        coalesce(StoreBrandName, '') AS "StoreBrandName", coalesce(Address1, '') AS "Address1",
        coalesce(Address2, '') AS "Address2", coalesce(Address3, '') AS "Address3", coalesce(CityName, '') AS "CityName",
        coalesce(Pincode, '') AS "Pincode", coalesce(LandLine, '') AS "LandLine", coalesce(Email, '') AS "Email",
        coalesce(TINNumber, '') AS "TINNumber", coalesce(CSTNumber, '') AS "CSTNumber",
        coalesce(WareHouseCode::text, '') AS "WareHouseCode")))::text
    FROM Store WHERE StoreCode = code $$;

CREATE OR REPLACE FUNCTION ssp_GetSupplierDetails4PrintOut(code text) RETURNS text LANGUAGE sql AS $$
    SELECT xmlelement(name "SupplierDetails", xmlelement(name "Supplier", xmlattributes(
        coalesce(SupplierName, '') AS "SupplierName", coalesce(Address1, '') AS "SPAddress1",
        coalesce(Address2, '') AS "SPAddress2", coalesce(Address3, '') AS "SPAddress3",
        coalesce(CityName, '') AS "SPCityName", coalesce(PinCode, '') AS "SPPinCode",
        coalesce(Mobile, '') AS "SPMobile", coalesce(TINNumber, '') AS "TDTINNumber")))::text
    FROM Supplier WHERE SupplierCode = code $$;
