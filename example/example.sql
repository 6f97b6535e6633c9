-- A small example: master data of company SELLEBEX in the DI API stand-in and three staged rows.
-- psql -h localhost -U sellebex -d sellebex -f example/example.sql   (replaces earlier example data)
TRUNCATE public.payment_staging;
SET search_path TO sellebex;
TRUNCATE "OINV", "INV1", "ORIN", "RIN1", "OPCH", "PCH1", "ORPC", "RPC1", "@AE_ITEMCODEMAPPING", "@AE_MERCHANT_ID", "OPRC", "OITM", "OVTG", "OCRD";

-- Tax codes, items with their sales and purchase tax groups, and the item mapping.
INSERT INTO "OVTG" VALUES ('SR6', 'Service tax 6%', 6), ('ZR', 'Zero rated', 0), ('TX0', 'Purchase, no tax', 0);
INSERT INTO "OITM" ("ItemCode", "ItemName", "VatGourpSa", "VatGroupPu") VALUES
    ('ESVC', 'E-service fee', 'SR6', 'TX0'), ('AGFEE', 'Agency collection', 'ZR', 'TX0'), ('LEVY', 'Foreign worker levy', 'ZR', 'TX0');
INSERT INTO "@AE_ITEMCODEMAPPING" VALUES
    ('ESVC', 'E-service', '', 'ESERVICE_AMOUNT'), ('AGFEE', 'Agency amount', '', 'AGENCY_AMOUNT'), ('LEVY', 'Levy', 'FOREIGN WORKER', 'LEVIFEE_AMOUNT');

-- Cost centres: the agency code AG01 names dimension 5, whose links lead up to dimension 1.
INSERT INTO "OPRC" VALUES ('BOOKING', 'Booking', NULL, NULL), ('HQ', 'Head office', NULL, NULL),
    ('OPS', 'Operations', NULL, 'HQ'), ('PAY', 'Payments', NULL, 'OPS'), ('KL', 'Kuala Lumpur', NULL, 'PAY'),
    ('KL01', 'Counter KL01', 'AG01', 'KL');

-- Customers, and the merchant id prefix MBB mapped to customer C-MBB.
INSERT INTO "OCRD" VALUES ('C-MBB', 'Merchant bank', 'C'), ('C-FPX', 'Online banking', 'C');
INSERT INTO "@AE_MERCHANT_ID" VALUES ('MBB', 'Merchant bank', 'C-MBB'), ('FPX', 'Online banking', 'C-FPX');

-- Staged rows: a police summons payment, an IMMI foreign worker levy and a road tax payment.
INSERT INTO public.payment_staging (id, company, agency, servicetype, transdate, eservice_amount, amount,
    levifee_amount, merchantid, summonsid, passportno, agcode) VALUES
    ('1', 'SELLEBEX', 'PDRM', 'PDRM', '2026-12-01', '1.00', '150.00', NULL, 'MBB0001', 'SMN-88', NULL, 'AG01'),
    ('2', 'SELLEBEX', 'IMMI', 'FOREIGN WORKER', '2026-12-01', '2.00', NULL, '1850.00', 'FPX0002', NULL, 'A1234567', 'AG01'),
    ('3', 'SELLEBEX', 'JKR', 'ROADTAX', '2026-12-02', '1.00', '90.00', NULL, 'FPX0003', NULL, NULL, NULL);
