''' <summary>Each test stages its rows, runs the program once or twice and reads the staging table and the companies.</summary>
Public Class PostingTests

    ''' <summary>
    ''' Renders every line of the document whose DocNum is the parameter as one space-joined string,
    ''' joining header {0} to line table {1} on DocEntry and keeping line order. concat_ws skips
    ''' NULL columns, so a line with no cost centres and no base document ends at its tax group, as
    ''' in "AGFEE 10 ZR". The float8 cast makes a price of 150.00 read as 150.
    ''' </summary>
    Private Const Lines As String = "SELECT concat_ws(' ', B.""ItemCode"", B.""Price""::float8, B.""VatGroup"", B.""OcrCode"", B.""OcrCode2"", B.""OcrCode3"", B.""OcrCode4"", B.""OcrCode5"", B.""BaseType"", B.""BaseEntry"", B.""BaseLine"") FROM sellebex.""{0}"" A JOIN sellebex.""{1}"" B USING (""DocEntry"") WHERE A.""DocNum"" = ? ORDER BY B.""LineNum"""

    <Fact>
    Public Sub BatchRunPostsEachCompanyIntoItsOwnAndPassesOverAnUnknownCompany()
        Reset()
        ' NOSUCHCO matches neither company schema.
        Stage("1", "NOSUCHCO", "JKR", "ROADTAX", "amount", "70", "merchantid", "MBB1")
        Stage("2", "SELLEBEX", "JKR", "ROADTAX", "amount", "80", "merchantid", "MBB2")
        Stage("3", "EGSB", "JKR", "ROADTAX", "amount", "90", "merchantid", "MBB3")

        RunProgram()

        ' The unknown company's row keeps a NULL status rather than FAIL, so the run passes over
        ' it without marking it.
        Assert.Equal(DBNull.Value, Staged("1")("status"))
        Assert.Equal("SUCCESS", Staged("2")("status"))
        Assert.Equal("SUCCESS", Staged("3")("status"))
        Assert.Equal({"MBB2"}, Texts("SELECT ""NumAtCard"" FROM sellebex.""OINV"""))
        Assert.Equal({"MBB3"}, Texts("SELECT ""NumAtCard"" FROM egsb.""OINV"""))
        Assert.Equal({"MBB3"}, Texts("SELECT ""NumAtCard"" FROM egsb.""OPCH"""))
    End Sub

    <Fact>
    Public Sub AgencyRowGetsTheARAndAPInvoicePairAndARowWithoutAgencyAmountNoAPInvoice()
        Reset()
        ' Only row 1 has an agency amount and agency code AG01. AG01 leads to cost centre D5, and
        ' its links D4, D3, d2 and D1 fill the five dimension columns from the top down. The
        ' lower-case d2 is expected exactly as seeded.
        Stage("1", "SELLEBEX", "PDRM", "PDRM", "eservice_amount", "1.00", "amount", "150.00", "merchantid", "MBB0001", "summonsid", "S1", "agcode", "AG01", "transdate", "2026-12-01")
        Stage("2", "SELLEBEX", "PDRM", "PDRM", "eservice_amount", "1.00", "merchantid", "MBB0002", "summonsid", "S2")

        RunProgram()

        Dim oRow As DataRow = Staged("1")
        ' Both document counters start at 1 because Reset truncated every document table.
        Assert.Equal({"SUCCESS", "1", "1"}, {oRow("status"), oRow("A/R Invoice No"), oRow("A/P Invoice No")})
        Assert.Equal({"C-MBB 2026-12-01"}, Texts("SELECT ""CardCode"" || ' ' || ""DocDate"" FROM sellebex.""OINV"" WHERE ""DocNum"" = 1"))
        Assert.Equal({"ESVC 1 SR6 D1 d2 D3 D4 D5", "AGFEE 150 ZR D1 d2 D3 D4 D5"}, Texts(String.Format(Lines, "OINV", "INV1"), 1))
        ' The seeded partners are only C-MBB and ACC9, so this checks that the run added a PDRM
        ' partner with card type S for the A/P invoice.
        Assert.Equal({"PDRM S"}, Texts("SELECT ""CardCode"" || ' ' || ""CardType"" FROM sellebex.""OCRD"" WHERE ""CardCode"" = 'PDRM'"))
        Assert.Equal({"PDRM MBB0001 MBB0001"}, Texts("SELECT concat_ws(' ', ""CardCode"", ""NumAtCard"", ""U_MERCHANT_ID"") FROM sellebex.""OPCH"" WHERE ""DocNum"" = 1"))
        ' The A/P invoice holds only the agency line, at the item's purchase tax group TX0 instead
        ' of its sales group ZR. It has no e-service line.
        Assert.Equal({"AGFEE 150 TX0 D1 d2 D3 D4 D5"}, Texts(String.Format(Lines, "OPCH", "PCH1"), 1))

        oRow = Staged("2")
        ' Row 2's A/P number is NULL, and ToString turns it into the empty string compared here.
        Assert.Equal({"SUCCESS", "2", ""}, {oRow("status"), oRow("A/R Invoice No"), oRow("A/P Invoice No").ToString()})
        Assert.Single(Texts("SELECT 1 FROM sellebex.""OPCH"""))
    End Sub

    <Fact>
    Public Sub FailingAPInvoiceLeavesNoARInvoiceAndTheRowFail()
        Reset()
        ' BADTAX makes the agency line use BADPU, whose purchase tax group NOTAX has no OVTG row,
        ' so the A/P invoice fails.
        Stage("1", "SELLEBEX", "JKR", "BADTAX", "eservice_amount", "1", "amount", "50", "merchantid", "MBB1")

        RunProgram()

        Assert.Equal("FAIL", Staged("1")("status"))
        Assert.Contains("in funct. CreateAPInvoice", Staged("1")("Error Message"))
        ' Both tables are empty, so the A/R invoice made before the failing A/P invoice does not
        ' remain either.
        Assert.Empty(Texts("SELECT 1 FROM sellebex.""OINV"" UNION ALL SELECT 1 FROM sellebex.""OPCH"""))
    End Sub

    <Fact>
    Public Sub ValidationFailsDuplicateSummonsAndForeignWorkerWithoutPassport()
        Reset()
        ' Seeds an existing invoice with merchant id MBB0001 and summons S1. Row 1 stages the same
        ' values in lower case, and the expected message shows them upper-cased, so the duplicate
        ' check does not depend on case.
        Execute("INSERT INTO sellebex.""OINV"" (""DocEntry"", ""DocNum"", ""CardCode"", ""NumAtCard"", ""DocDate"", ""U_SUMMONSID"") VALUES (1, 1, 'C-MBB', 'MBB0001', NOW(), 'S1')")
        Stage("1", "SELLEBEX", "PDRM", "PDRM", "amount", "150", "merchantid", "mbb0001", "summonsid", "s1")
        Stage("2", "SELLEBEX", "IMMI", "FOREIGN WORKER", "levifee_amount", "1850", "merchantid", "MBB0002")

        RunProgram()

        Assert.Equal({"FAIL", "MERCHANTID ::MBB0001 and SUMMONSID ::S1 already exist in SAP. Function Validation"}, {Staged("1")("status"), Staged("1")("Error Message")})
        Assert.Equal({"FAIL", "Passport No. column value should not be null"}, {Staged("2")("status"), Staged("2")("Error Message")})
        ' The one A/R invoice is the seeded one, so neither failing row posted anything.
        Assert.Single(Texts("SELECT 1 FROM sellebex.""OINV"""))
        Assert.Empty(Texts("SELECT 1 FROM sellebex.""OPCH"""))
    End Sub

    <Fact>
    Public Sub ImmiRowGetsARAndAPInvoiceThenAfterPrintingASecondAPInvoiceAndItsCreditNote()
        Reset()
        ' Has a levy amount but no agency amount, so the A/P invoice's single line is the levy
        ' item.
        Stage("1", "SELLEBEX", "IMMI", "FOREIGN WORKER", "eservice_amount", "2", "levifee_amount", "1850", "merchantid", "MBB7", "passportno", "A123", "agcode", "AG01")

        RunProgram()

        Dim oRow As DataRow = Staged("1")
        Assert.Equal({"SUCCESS", "1", "1", ""}, {oRow("status"), oRow("A/R Invoice No"), oRow("A/P Invoice No"), oRow("A/P Invoice No2").ToString()})
        Assert.Equal({"LEVY 1850 TX0 D1 d2 D3 D4 D5"}, Texts(String.Format(Lines, "OPCH", "PCH1"), 1))

        ' Marking the row printed and clearing its status makes the second run take it up again,
        ' this time for the second A/P invoice and the credit note.
        Execute("UPDATE public.payment_staging SET printstatus = 'SUCCESS', status = NULL WHERE id = '1'")
        RunProgram()

        oRow = Staged("1")
        Assert.Equal({"SUCCESS", "2", "1"}, {oRow("status"), oRow("A/P Invoice No2"), oRow("Credit Note No")})
        Assert.Equal({"IMMI A123 SUCCESS"}, Texts("SELECT concat_ws(' ', ""CardCode"", ""U_PASSPORTNO"", ""U_PRINTSTATUS"") FROM sellebex.""OPCH"" WHERE ""DocNum"" = 2"))
        Assert.Equal({"LEVY 1850 TX0 D1 d2 D3 D4 D5 18 2 0"}, Texts(String.Format(Lines, "ORPC", "RPC1"), 1))
        ' Still one A/R invoice, so the second run did not post the row's A/R side again.
        Assert.Single(Texts("SELECT 1 FROM sellebex.""OINV"""))
    End Sub

    <Fact>
    Public Sub JpjRoadTaxRowGetsAnARCreditNoteOnItsARInvoice()
        Reset()
        Stage("1", "SELLEBEX", "JPJ", "RTXTM", "eservice_amount", "1", "amount", "60", "merchantid", "MBB8")
        ' Row 2 names A/R invoice 99, which never exists, so it has nothing to credit.
        Stage("2", "SELLEBEX", "JPJ", "RTXTM", "amount", "60", "merchantid", "MBB9", "A/R Invoice No", "99")
        RunProgram()
        ' Only row 1's status is cleared before the second run, which gives it the credit note.
        Execute("UPDATE public.payment_staging SET status = NULL WHERE id = '1'")

        RunProgram()

        Assert.Equal({"SUCCESS", "1", "1"}, {Staged("1")("status"), Staged("1")("A/R Invoice No"), Staged("1")("A/RCN No")})
        Assert.Equal({"C-MBB MBB8"}, Texts("SELECT ""CardCode"" || ' ' || ""NumAtCard"" FROM sellebex.""ORIN"""))
        Assert.Equal({"ESVC 1 SR6 13 1 0", "AGFEE 60 ZR 13 1 1"}, Texts(String.Format(Lines, "ORIN", "RIN1"), 1))
        Assert.Equal({"FAIL", "A/R Credit note not created. Check A/R Invoice No 99"}, {Staged("2")("status"), Staged("2")("Error Message")})
    End Sub

    <Fact>
    Public Sub ARInvoiceRules()
        Reset()
        Stage("1", "SELLEBEX", "JKR", "ROADTAX", "amount", "10", "merchantid", "MBB123")
        Stage("2", "SELLEBEX", "JKR", "ROADTAX", "amount", "10", "merchantid", "PP999", "accountno", "ACC9")
        Stage("3", "SELLEBEX", "JKR", "ROADTAX", "amount", "10", "merchantid", "ZZZ1")
        Stage("4", "SELLEBEX", "JKR", "ROADTAX", "amount", "10", "merchantid", "MBB4", "gst_amount", "0.12")
        Stage("5", "SELLEBEX", "JKR", "ROADTAX", "amount", "10", "merchantid", "MBB5", "paymenttype", "PENALTY")
        Stage("6", "SELLEBEX", "JKR", "BOOKING", "amount", "10", "merchantid", "MBB6")

        RunProgram()

        Dim sCardCode As String = "SELECT ""CardCode"" FROM sellebex.""OINV"" WHERE ""NumAtCard"" = ?"
        ' Card code: the merchant id's letter prefix mapped, a PP prefix's account number, an unknown code.
        Assert.Equal({"C-MBB"}, Texts(sCardCode, "MBB123"))
        Assert.Equal({"ACC9"}, Texts(sCardCode, "PP999"))
        ' The letter prefix ZZZ of ZZZ1 has no merchant mapping, and the message names the prefix
        ' rather than the full id.
        Assert.Equal({"FAIL", "Cardcode ::ZZZ provided does not exist in SAP. Function CreateARInvoice"}, {Staged("3")("status"), Staged("3")("Error Message")})
        ' GST 0.12 at the e-service rate 6 gives an e-service line of 2.00.
        Assert.Equal({"ESVC 2 SR6", "AGFEE 10 ZR"}, Texts("SELECT concat_ws(' ', ""ItemCode"", ""Price""::float8, ""VatGroup"") FROM sellebex.""INV1"" WHERE ""DocEntry"" = (SELECT ""DocEntry"" FROM sellebex.""OINV"" WHERE ""NumAtCard"" = ?) ORDER BY ""LineNum""", "MBB4"))
        ' A PENALTY payment type puts this fixed account on the invoice line.
        Assert.Equal({"41010221"}, Texts("SELECT ""AcctCode"" FROM sellebex.""INV1"" WHERE ""DocEntry"" = (SELECT ""DocEntry"" FROM sellebex.""OINV"" WHERE ""NumAtCard"" = ?)", "MBB5"))
        ' The BOOKING service type requires a dimension 5 cost centre, which only an agency code
        ' supplies.
        Assert.Equal({"FAIL", "Cost center for dimension 5 is mandatory for booking type"}, {Staged("6")("status"), Staged("6")("Error Message")})
        ' Only rows 1, 2, 4 and 5 produce invoices, in staging order; the failing rows 3 and 6
        ' leave none.
        Assert.Equal({"MBB123", "PP999", "MBB4", "MBB5"}, Texts("SELECT ""NumAtCard"" FROM sellebex.""OINV"" ORDER BY ""DocEntry"""))
    End Sub

End Class
