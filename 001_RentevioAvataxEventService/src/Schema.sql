-- The product's own schema in the company database: the document event queue that the company's transaction
-- notification fills, the AvaTax settings, the states that AvaTax calculates for, and the product's user fields.
CREATE TABLE "AVATAX_EVENT_QUEUE" (
    "ID" serial PRIMARY KEY,
    "object_type" varchar(20) NOT NULL,
    "transaction_type" char(1) NOT NULL,
    "list_of_key_cols_tab_del" varchar(255) NOT NULL,
    "list_of_cols_val_tab_del" varchar(255) NOT NULL,
    "app_name" varchar(255) NOT NULL DEFAULT '',
    "retries" int NOT NULL DEFAULT 0
);

CREATE TABLE "@AVATAX_SETTINGS" (
    "Code" varchar(50) PRIMARY KEY,
    "U_byoption" varchar(1) DEFAULT '', "U_URL" varchar(254) DEFAULT '', "U_Account" varchar(50) DEFAULT '',
    "U_License" varchar(50) DEFAULT '', "U_Username" varchar(50) DEFAULT '', "U_Password" varchar(50) DEFAULT '',
    "U_comcode" varchar(50) DEFAULT '', "U_useaddex" varchar(1) DEFAULT '', "U_linetax" varchar(1) DEFAULT 'N',
    "U_fTxCod" varchar(8) DEFAULT '', "U_lineitem" varchar(50) DEFAULT '', "U_sdfreig" varchar(1) DEFAULT 'N',
    "U_freight" varchar(20) DEFAULT '', "U_log" varchar(1) DEFAULT 'N', "U_DfltSvcCod" varchar(25) DEFAULT '',
    "U_taxdis" varchar(1) DEFAULT 'N', "U_usesodat" varchar(1) DEFAULT 'N', "U_exOptn" varchar(1) DEFAULT '',
    "U_iplist" varchar(10) DEFAULT '', "U_ipmode" varchar(1) DEFAULT '', "U_skipSrvDoc" varchar(1) DEFAULT 'N',
    "U_comCodUdf" varchar(1) DEFAULT 'N', "U_usedsbp" varchar(1) DEFAULT 'N', "U_dshipbpudf" varchar(50) DEFAULT '',
    "U_addrFrUdf" varchar(1) DEFAULT 'N', "U_addrFrUdfL" varchar(1) DEFAULT 'N', "U_addrUdfLine" varchar(50) DEFAULT '',
    "U_addrUdfCity" varchar(50) DEFAULT '', "U_addrUdfState" varchar(50) DEFAULT '', "U_addrUdfCtry" varchar(50) DEFAULT '',
    "U_addrUdfZip" varchar(50) DEFAULT '', "U_frbybr" varchar(1) DEFAULT 'N', "U_exdocudf" varchar(1) DEFAULT 'N',
    "U_custcode" varchar(50) DEFAULT '', "U_itmcodfld" varchar(50) DEFAULT 'ItemCode', "U_TaxAcct" varchar(15) DEFAULT ''
);

CREATE TABLE "@AVATAX_STATES" ("Code" varchar(50) PRIMARY KEY, "U_CtryC" varchar(3) NOT NULL, "U_StatC" varchar(3) NOT NULL);

ALTER TABLE "OBPL" ADD "U_ExpnsName" varchar(20) DEFAULT '';
ALTER TABLE "OINV" ADD "U_TaxCty" numeric(19,6) DEFAULT 0, ADD "U_TaxCtr" numeric(19,6) DEFAULT 0, ADD "U_TaxCou" numeric(19,6) DEFAULT 0,
    ADD "U_TaxSpc" numeric(19,6) DEFAULT 0, ADD "U_TaxSta" numeric(19,6) DEFAULT 0;
ALTER TABLE "ORDR" ADD "U_TaxCty" numeric(19,6) DEFAULT 0, ADD "U_TaxCtr" numeric(19,6) DEFAULT 0, ADD "U_TaxCou" numeric(19,6) DEFAULT 0,
    ADD "U_TaxSpc" numeric(19,6) DEFAULT 0, ADD "U_TaxSta" numeric(19,6) DEFAULT 0;
