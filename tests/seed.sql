-- The test company's rows, laid anew before each test. NY and CA are enabled; TX is not.
TRUNCATE "OADM", "OCRD", "CRD1", "OITM", "OBPL", "OEXD", "OINV", "INV1", "INV3", "ORDR", "RDR1", "RDR3",
    "AVATAX_EVENT_QUEUE", "@AVATAX_SETTINGS", "@AVATAX_STATES" RESTART IDENTITY;
INSERT INTO "OADM" VALUES ('USD', 'EUR', 'Y');
INSERT INTO "@AVATAX_SETTINGS" ("Code", "U_useaddex", "U_fTxCod", "U_lineitem", "U_sdfreig", "U_freight", "U_log", "U_taxdis",
    "U_comcode", "U_Account", "U_License", "U_TaxAcct", "U_frbybr", "U_itmcodfld")
    VALUES ('1', '1', 'AVATAX', 'AVATAXITEM', 'y', 'Sales Tax', 'Y', 'Y', 'RENTEVIO', '1100', 'KEY', 'TAX01', 'Y', 'ItemName');
INSERT INTO "@AVATAX_STATES" VALUES ('1', 'US', 'NY'), ('2', 'US', 'CA');
INSERT INTO "OEXD" VALUES (1, 'Freight'), (2, 'Sales Tax'), (3, 'Branch Tax');
INSERT INTO "OBPL" VALUES (1, 'Branch Tax'), (2, '');
INSERT INTO "OCRD" VALUES ('C1', 'Customer NY', 'Main'), ('C2', 'Customer TX', 'Main'), ('C3', 'Customer without ship-to', NULL);
INSERT INTO "CRD1" VALUES ('C1', 'Main', 'S', '1 Broadway', 'New York', 'NY', 'US', '10004'),
    ('C1', 'Main', 'B', '9 Wall St', 'New York', 'NY', 'US', '10005'), ('C2', 'Main', 'S', '1 Congress Ave', 'Austin', 'TX', 'US', '78701');
INSERT INTO "OITM" VALUES ('A1', 'WIDGET'), ('AVATAXITEM', 'Sales tax');
-- Invoice 1: 100 + 50 and freight 20 on AVATAX, on branch 1. Invoices 2, 3 and 4: C3, C2, and no AVATAX code.
-- Invoice 5: AVATAX only on its expense. Order 1: 2 x 30 on AVATAX.
INSERT INTO "OINV" ("DocEntry", "CardCode", "DocDate", "BPLId") VALUES (1, 'C1', '2026-12-01', 1), (2, 'C3', '2026-12-01', NULL),
    (3, 'C2', '2026-12-01', NULL), (4, 'C1', '2026-12-01', NULL), (5, 'C1', '2026-12-01', NULL);
INSERT INTO "INV1" VALUES (1, 0, 'A1', 1, 100, 100, 'AVATAX'), (1, 1, 'A1', 1, 50, 50, 'AVATAX'), (2, 0, 'A1', 1, 100, 100, 'AVATAX'),
    (3, 0, 'A1', 1, 100, 100, 'AVATAX'), (4, 0, 'A1', 1, 100, 100, 'EX'), (5, 0, 'A1', 1, 100, 100, 'EX');
INSERT INTO "INV3" VALUES (1, 0, 1, 20, 'AVATAX'), (5, 0, 1, 20, 'AVATAX');
INSERT INTO "ORDR" ("DocEntry", "CardCode", "DocDate") VALUES (1, 'C1', '2026-12-02');
INSERT INTO "RDR1" VALUES (1, 0, 'A1', 2, 30, 60, 'AVATAX');
