-- Stand-in for SAP Business One's own company tables (the host program's database), only the columns that the
-- product's queries and the SAPbobsCOM stand-in read. PostgreSQL; names keep SAP's case, so they are quoted.
CREATE TABLE "OADM" ("SysCurrncy" varchar(3), "MainCurncy" varchar(3), "MltpBrnchs" char(1) DEFAULT 'N');
CREATE TABLE "OCRD" ("CardCode" varchar(15) PRIMARY KEY, "CardName" varchar(100), "ShipToDef" varchar(50));
CREATE TABLE "CRD1" ("CardCode" varchar(15), "Address" varchar(50), "AdresType" char(1), "Street" varchar(100),
    "City" varchar(100), "State" varchar(3), "Country" varchar(3), "ZipCode" varchar(20), PRIMARY KEY ("CardCode", "Address", "AdresType"));
CREATE TABLE "OITM" ("ItemCode" varchar(50) PRIMARY KEY, "ItemName" varchar(100));
CREATE TABLE "OBPL" ("BPLId" int PRIMARY KEY);
CREATE TABLE "OEXD" ("ExpnsCode" int PRIMARY KEY, "ExpnsName" varchar(20));
CREATE TABLE "OINV" ("DocEntry" int PRIMARY KEY, "CardCode" varchar(15), "DocDate" date, "BPLId" int);
CREATE TABLE "INV1" ("DocEntry" int, "LineNum" int, "ItemCode" varchar(50), "Quantity" numeric(19,6), "Price" numeric(19,6),
    "LineTotal" numeric(19,6), "TaxCode" varchar(8), PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE "INV3" ("DocEntry" int, "LineNum" int, "ExpnsCode" int, "LineTotal" numeric(19,6), "TaxCode" varchar(8),
    PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE "ORDR" (LIKE "OINV" INCLUDING ALL);
CREATE TABLE "RDR1" (LIKE "INV1" INCLUDING ALL);
CREATE TABLE "RDR3" (LIKE "INV3" INCLUDING ALL);
