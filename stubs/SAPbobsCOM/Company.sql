-- One company of the SAP Business One stand-in (stubs/SAPbobsCOM): a schema named as the
-- company's CompanyDB, unquoted, with the tables, user tables and user fields the program uses.
-- psql -v company=SELLEBEX -f Company.sql   (drops and creates the company anew)
DROP SCHEMA IF EXISTS :company CASCADE;
CREATE SCHEMA :company;
SET search_path TO :company;

CREATE TABLE "OVTG" ("Code" text PRIMARY KEY, "Name" text, "Rate" numeric(19,6) NOT NULL DEFAULT 0);
CREATE TABLE "OCRD" ("CardCode" text PRIMARY KEY, "CardName" text, "CardType" char(1) NOT NULL DEFAULT 'C');
CREATE TABLE "OITM" ("ItemCode" text PRIMARY KEY, "ItemName" text, "VatGourpSa" text, "VatGroupPu" text,
    "frozenFor" char(1) NOT NULL DEFAULT 'N');
CREATE TABLE "OPRC" ("PrcCode" text PRIMARY KEY, "PrcName" text, "U_AGCODE" text, "U_DIMENSION_LINK" text);
CREATE TABLE "@AE_ITEMCODEMAPPING" ("Code" text PRIMARY KEY, "Name" text, "U_ServiceType" text, "U_REVCOSTCODE" text);
CREATE TABLE "@AE_MERCHANT_ID" ("Code" text PRIMARY KEY, "Name" text, "U_SAPBPCODE" text);

CREATE TABLE "OINV" (
    "DocEntry" integer PRIMARY KEY, "DocNum" integer NOT NULL, "CardCode" text NOT NULL, "NumAtCard" text,
    "DocDate" date NOT NULL, "BPLId" integer, "Comments" text, "JournalMemo" text,
    "U_SERVICETYPE" text, "U_AI_InvRefNo" text, "U_MERCHANT_ID" text, "U_AE_PAYMENTTYPE" text,
    "U_SUMMONSID" text, "U_SUMMONTYPE" text, "U_OFFENCEDATE" text, "U_OFFENDERNAME" text,
    "U_OFFENDERIC" text, "U_VEHICLENO" text, "U_LAWCODE2" text, "U_LAWCODE3" text, "U_JPJREVCODE" text,
    "U_REPLACETYPE" text, "U_USERID" text, "U_IDNO" text, "U_COMPNO" text, "U_ACCOUNTNO" text,
    "U_BILLDATE" text, "U_CARREGNO" text, "U_PREPAIDACCTNO" text, "U_LICENSECLASS" text,
    "U_REVENUECODE" text, "U_VEHOWNERNAME" text, "U_EMPICNO" text, "U_EMPNAME" text, "U_PASSPORTNO" text,
    "U_APPLICANTNAME" text, "U_SECTOR" text, "U_PRINTSTATUS" text, "U_AGCODE" text, "U_PAYMODE" text,
    "U_ICNO" text, "U_ZAKATID" text, "U_REQID" text, "U_CREDITCARDNO" text, "U_CONTACTNO" text,
    "U_ZAKATAGENCYID" text, "U_BOOKINGID" text, "U_COVERNOTENO" text, "U_EMAIL" text,
    "U_VEHINSURANCE" text, "U_FWORKERINSURANCE" text, "U_NEW_PASSPORT_NO" text, "U_SECTIONCODE" text,
    "U_FWID" text, "U_TRANS_ID" text);
CREATE TABLE "INV1" (
    "DocEntry" integer NOT NULL, "LineNum" integer NOT NULL, "ItemCode" text NOT NULL,
    "Quantity" numeric(19,6) NOT NULL, "Price" numeric(19,6) NOT NULL, "VatGroup" text, "AcctCode" text,
    "OcrCode" text, "OcrCode2" text, "OcrCode3" text, "OcrCode4" text, "OcrCode5" text,
    "BaseType" integer, "BaseEntry" integer, "BaseLine" integer, PRIMARY KEY ("DocEntry", "LineNum"));

-- A/R credit notes, A/P invoices and A/P credit notes have the same columns.
CREATE TABLE "ORIN" (LIKE "OINV" INCLUDING ALL);
CREATE TABLE "RIN1" (LIKE "INV1" INCLUDING ALL);
CREATE TABLE "OPCH" (LIKE "OINV" INCLUDING ALL);
CREATE TABLE "PCH1" (LIKE "INV1" INCLUDING ALL);
CREATE TABLE "ORPC" (LIKE "OINV" INCLUDING ALL);
CREATE TABLE "RPC1" (LIKE "INV1" INCLUDING ALL);

DO $$
DECLARE t text;
BEGIN
    FOREACH t IN ARRAY ARRAY['OINV', 'ORIN', 'OPCH', 'ORPC'] LOOP
        EXECUTE format('ALTER TABLE %I ADD FOREIGN KEY ("CardCode") REFERENCES "OCRD"', t);
    END LOOP;
    FOREACH t IN ARRAY ARRAY['INV1', 'RIN1', 'PCH1', 'RPC1'] LOOP
        EXECUTE format('ALTER TABLE %I ADD FOREIGN KEY ("ItemCode") REFERENCES "OITM"', t);
        EXECUTE format('ALTER TABLE %I ADD FOREIGN KEY ("VatGroup") REFERENCES "OVTG"', t);
    END LOOP;
END $$;
