-- The staging table of the integration database (setting TableLoad), read by column position:
-- keep the order. Every column is text but SyncDate. Creates it when missing.
CREATE TABLE IF NOT EXISTS public.payment_staging (
    id text PRIMARY KEY, company text, agency text, servicetype text, receiptno text, transdate text,
    totalamount text, eservice_amount text, gst_amount text, voucher_amount text, summon_amount text,
    ppz_amount text, jpj_amount text, comptest_amount text, inq_amount text, amount text, delamount text,
    levifee_amount text, deliveryfee_amount text, processfee text, passfee text, visafee text,
    fomafee text, insfee text, merchantid text, paymenttype text, summonsid text, summontype text,
    offencedate text, offendername text, offenderic text, vehicleno text, lawcode2 text, lawcode3 text,
    jpjrevcode text, replacetype text, userid text, idno text, compno text, accountno text,
    billdate text, carregno text, prepaidacctno text, licenseclass text, revenuecode text,
    vehownername text, empicno text, empname text, passportno text, applicantname text, sector text,
    printstatus text, fis_amount text, photo_amount text, agcode text, paymode text, icno text,
    zakatid text, reqid text, creditcardno text, contactno text, zakatagencyid text, bookingid text,
    covernoteno text, email text, vehinsurance text, fworkerinsurance text, new_passport_no text,
    "A/R Invoice No" text, sectioncode text, fwid text, trans_id text, "A/P Invoice No" text,
    "A/P Invoice No2" text, "Credit Note No" text, "A/RCN No" text, status text, "Error Message" text,
    syncdate timestamp);
