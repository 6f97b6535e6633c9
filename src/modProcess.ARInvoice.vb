Partial Module modProcess

    ''' <summary>
    ''' Builds one A/R invoice from row iLine of oDv and writes the outcome back to the source row
    ''' in p_oCompDef.sTableLoad. It returns RTN_SUCCESS or RTN_ERROR, and on error sErrDesc holds
    ''' the message and the row is marked FAIL. An exception leaves the function only when that FAIL
    ''' update fails too. A row that yields no invoice line returns RTN_SUCCESS with no document
    ''' added and no status written.
    ''' </summary>
    Public Function CreateARInvoice(ByVal oDv As DataView, ByVal iLine As Integer, ByRef sErrDesc As String) As Long

        ' sFuncName is passed to every log call and is appended to several error messages, so both
        ' the log lines and the error text stored on the source row name this function.
        Dim sFuncName As String = "CreateARInvoice"
        ' lRetCode receives the result of oARInvoice.Add. Zero means the document was added. Any
        ' other value sends the company's last error description down the FAIL path.
        Dim lRetCode As Long
        ' sPaymentType holds column 25 trimmed. Each line compares it through UCase, so "penalty",
        ' "Penalty" and "PENALTY" all switch on the account override for that line.
        Dim sPaymentType As String = String.Empty
        ' sMerchantId holds column 24 trimmed. It drives card code resolution and is also written
        ' unchanged into NumAtCard and the journal memo, so an empty merchant id leaves both
        ' without it.
        Dim sMerchantId As String = String.Empty
        ' sCardCode starts empty because the prefix loop tests for emptiness to choose between
        ' assigning and appending, and the validation step reads an empty result as a missing card
        ' code.
        Dim sCardCode As String = String.Empty
        ' sCompCode holds column 1 trimmed and is never upper-cased. It is read only by the
        ' PENALTY override on each line, where it is compared case-sensitively with the two listed
        ' company codes.
        Dim sCompCode As String
        ' sItemCode is shared by every line block. Each block reassigns it from the mapping table
        ' before using it, or throws first, so an item code from an earlier line never reaches a
        ' later one.
        Dim sItemCode As String = String.Empty
        ' sId holds column 0 of the row and serves as the WHERE key of both the SUCCESS update and
        ' the FAIL update.
        Dim sId As String = String.Empty
        ' As a local Integer, iCount starts at 0 on each call. The single increment before the
        ' line blocks therefore brings it to exactly 1 when the first block runs.
        Dim iCount As Integer
        ' bIsDocCreate starts False on each call. Only a block that fills a line sets it, and it
        ' alone decides whether Add is attempted and whether any status is written on the success
        ' path.
        Dim bIsDocCreate As Boolean
        ' iDocEntry receives the key of the newly added invoice and is used only to look up its
        ' DocNum.
        Dim iDocEntry As Integer
        ' iDocNum starts at 0, and 0 is the value stamped on the source row when the DocNum lookup
        ' returns no record.
        Dim iDocNum As Integer
        ' oARInvoice starts as Nothing so the Finally block can tell whether the business object
        ' was ever created before it releases it.
        Dim oARInvoice As SAPbobsCOM.Documents = Nothing
        ' oRs serves two separate queries, the tax code check before the lines are built and the
        ' DocNum lookup after Add. It is released after each use.
        Dim oRs As SAPbobsCOM.Recordset = Nothing
        Dim sSql As String = String.Empty
        ' dTemp first holds the tax rate in percent as returned by the rate query, then is divided
        ' by 100 in place. A rate of 6 becomes 0.06.
        Dim dTemp As Double
        ' dLineAmount is assigned only in the JPJSUMMONS and JPN branches of the column 15 block.
        ' As a local Double it starts at 0 on each call, and the JPJSUMMONS zero check depends on
        ' that.
        Dim dLineAmount As Double
        Dim sServiceType As String = String.Empty
        ' dEservice_Taxval keeps the parsed column 7 value and stays 0 when column 7 is empty or
        ' not numeric. dInput_Taxval first holds column 8 and is later overwritten with column 15.
        Dim dEservice_Taxval, dInput_Taxval As Double
        ' dEservice_Amt first holds the e-service base derived from the GST amount. Inside the
        ' column 15 block it is overwritten with the parsed value of column 6.
        Dim dEservice_Amt As Double
        ' sItemRem has two roles in turn within each block: first the mapping key searched in
        ' dtItemCode, then the tax group read from dtVatGroup for the item just found.
        Dim sItemRem As String = String.Empty
        ' sEServiceTaxCode is assigned in both branches of the OVTG check, so every later read
        ' sees either the stored code or an empty string.
        Dim sEServiceTaxCode As String
        ' sAgency holds column 2 trimmed. The JPJ tests upper-case it first, but the IMMI test
        ' compares it exactly as written.
        Dim sAgency As String = String.Empty

        Try
            ' Debug messages are written only in debug mode. The WriteToLogFile calls on the error
            ' paths run in any mode, so failures are logged even when debugging is off.
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Starting function", sFuncName)

            ' Column 0 is the row ID that both status updates use in their WHERE clause. It is
            ' read before the steps that can throw, so the catch block can still mark the row.
            sId = oDv.Item(iLine).Item(0).ToString().Trim()

            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing data based on id no " & sId, sFuncName)

            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Creating AR Invoice document", sFuncName)
            ' Each invoice attempt prints one console line here. A successful add prints a second
            ' line carrying the DocNum, and a failed Add prints the error text.
            Console.WriteLine("Creating AR Invoice document")

            ' The configured e-service tax code is checked against OVTG once per row. When it is
            ' not found, sEServiceTaxCode stays empty and e-service lines get no VatGroup of their
            ' own.
            oRs = p_oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The query returns a row only when OVTG holds a code equal to the configured value.
            ' The e-service tax code used on the lines is therefore either that value as stored or
            ' nothing.
            sSql = "SELECT ""Code"" FROM ""OVTG"" WHERE ""Code"" = '" & p_oCompDef.sEserviceTax & "'"
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Executing SQL " & sSql, sFuncName)
            ' If this query raises an exception, the row is marked FAIL before any invoice object
            ' has been created.
            oRs.DoQuery(sSql)
            If oRs.RecordCount > 0 Then
                ' The Code field of the first record is taken. Because the query filters on
                ' equality, every returned row carries the same code.
                sEServiceTaxCode = oRs.Fields.Item("Code").Value
            Else
                sEServiceTaxCode = ""
            End If
            ' oRs is released here and fetched again after the invoice is added, so the two
            ' queries never share a recordset.
            If System.Runtime.InteropServices.Marshal.IsComObject(oRs) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)

            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Initializing AR Invoice object", sFuncName)

            ' The new Documents object keeps the header and its lines in memory until Add. Every
            ' header and line property set below changes only this object.
            oARInvoice = p_oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInvoices)

            ' Column positions in oDv are fixed: 1 company code, 2 agency, 3 service type,
            ' 24 merchant id, 25 payment type. Amounts are in columns 6 to 23, 52 and 53, and the
            ' user fields start at column 26. A change in column order shifts every mapping below.
            sAgency = oDv.Item(iLine).Item(2).ToString().Trim()
            ' DBNull.ToString returns an empty string, so a null column reads exactly like an
            ' empty one here and in every column read below.
            sServiceType = oDv.Item(iLine).Item(3).ToString().Trim()
            sMerchantId = oDv.Item(iLine).Item(24).ToString().Trim()
            sPaymentType = oDv.Item(iLine).Item(25).ToString().Trim
            ' Unlike the service type and the agency, the company code is not upper-cased, so its
            ' later comparisons depend on the exact letter case in column 1.
            sCompCode = oDv.Item(iLine).Item(1).ToString.Trim
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Service Type is " & sServiceType, sFuncName)

            ' Service type BOOKING is not in the list that gets only the booking cost centre. Its
            ' lines therefore take dimension 5 from sCostCenter5, and the row is marked FAIL up
            ' front when that is empty.
            If sServiceType.ToUpper = "BOOKING" Then
                ' The logged value is the one this check relies on. This function reads
                ' sCostCenter through sCostCenter5 but never assigns them, so their values are
                ' whatever is set before the call.
                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Cost center dim5 is " & sCostCenter5, sFuncName)
                If sCostCenter5 = String.Empty Then
                    sErrDesc = "Cost center for dimension 5 is mandatory for booking type"
                    ' The thrown message reaches the FAIL update through ex.Message in the catch
                    ' block, so the stored error text is this exact sentence.
                    Throw New ArgumentException(sErrDesc)
                End If
            End If


            ' Card code resolution starts here. An empty merchant id takes the account number in
            ' column 39 directly.
            If sMerchantId = "" Then
                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Merchant id is null so getting account no as cardcode", sFuncName)
                ' Column 39 is also copied to U_ACCOUNTNO further down. For rows with no merchant
                ' id, the account number therefore serves both as the customer and as that user
                ' field.
                sCardCode = oDv.Item(iLine).Item(39).ToString().Trim()
            Else
                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Merchant id is " & sMerchantId, sFuncName)
                ' Collects the leading letters of the merchant id and stops at the first
                ' non-letter. For example, "ABC123X" gives "ABC" and "12AB" gives an empty prefix.
                For Each c As Char In sMerchantId
                    ' Char.IsLetter accepts any Unicode letter, not only A to Z. "AB-12" gives
                    ' "AB", and a merchant id made only of letters, such as "XYZ", becomes the
                    ' whole prefix.
                    If Not Char.IsLetter(c) Then Exit For
                    If sCardCode = "" Then
                        ' The first character is assigned rather than appended. The result equals
                        ' appending to an empty string: the Char becomes a one-character String.
                        sCardCode = c
                    Else
                        sCardCode += c
                    End If
                Next
                If sCardCode <> "" Then
                    ' A prefix starting with "PP" is not looked up in the merchant table. The
                    ' account number in column 39 becomes the card code instead.
                    If Left(sCardCode, 2) = "PP" Then
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Merchant id starts with PP", sFuncName)
                        ' If column 39 is also empty, the card code ends up empty, and the row
                        ' fails with the "Cardcode is Mandatory" message.
                        sCardCode = oDv.Item(iLine).Item(39).ToString().Trim()
                    Else
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Code in Merchant id is " & sCardCode, sFuncName)
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Checking merchant id in merchant table", sFuncName)
                        ' The prefix is mapped through the merchant table to its U_SAPBPCODE. When
                        ' no row matches, the prefix itself stays as the card code and must then
                        ' exist in dtBP. A matching row with an empty U_SAPBPCODE leaves the card
                        ' code empty, and the row is marked FAIL below as having no card code.
                        dtMerchantId.DefaultView.RowFilter = "Code = '" & sCardCode & "'"
                        ' When several merchant rows share the same code, the first row in the
                        ' view's order supplies the business partner code.
                        If dtMerchantId.DefaultView.Count <> 0 Then
                            ' The mapped code is trimmed, so spaces around it in the merchant
                            ' table do not stop the later dtBP match.
                            sCardCode = dtMerchantId.DefaultView(0).Item("U_SAPBPCODE").ToString.Trim
                        End If
                    End If
                Else
                    ' A merchant id that does not start with a letter also falls back to the
                    ' account number in column 39.
                    sCardCode = oDv.Item(iLine).Item(39).ToString().Trim()
                End If
            End If

            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("CardCode is " & sCardCode, sFuncName)
            ' Every resolution path ends here. The code must be non-empty and present in dtBP,
            ' otherwise the row is marked FAIL before any invoice line is built.
            If sCardCode <> "" Then
                'check whether cardcode exists
                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Checking cardcode " & sCardCode & " in BP Master", sFuncName)
                ' Setting RowFilter on DefaultView changes the shared view of the module-level
                ' table, and the filter stays set after this function returns. Code elsewhere that
                ' reads dtBP.DefaultView sees only this card code. The same holds for
                ' dtMerchantId, dtItemCode and dtVatGroup.
                dtBP.DefaultView.RowFilter = "CardCode = '" & sCardCode & "'"
                ' Only the existence of a matching business partner is checked. No other field of
                ' the dtBP row is read.
                If dtBP.DefaultView.Count = 0 Then
                    sErrDesc = "Cardcode ::" & sCardCode & " provided does not exist in SAP. Function " & sFuncName
                    ' The message is logged here and logged again by the catch block, which
                    ' receives the same text through ex.Message.
                    WriteToLogFile(sErrDesc, sFuncName)
                    Throw New ArgumentException(sErrDesc)
                End If
            Else
                ' This is reached when every resolution path gave an empty code. Examples are an
                ' empty merchant id with an empty column 39, or a PP prefix with an empty column
                ' 39.
                sErrDesc = "Cardcode is Mandatory. Function " & sFuncName
                WriteToLogFile(sErrDesc, sFuncName)
                Throw New ArgumentException(sErrDesc)
            End If


            ' CardCode is set only after the dtBP check has passed, so an unknown code never
            ' reaches the document.
            oARInvoice.CardCode = sCardCode

            ' NumAtCard carries the raw merchant id, even when the card code came from column 39.
            oARInvoice.NumAtCard = sMerchantId

            ' The emptiness test runs after trimming, so a column 5 that holds only spaces counts
            ' as empty, and DocDate is not touched.
            If oDv.Item(iLine).Item(5).ToString().Trim() <> String.Empty Then
                ' The text is converted to a date implicitly with the current culture, and a value
                ' that does not parse marks the row FAIL. When the column is empty, DocDate is
                ' left unset.
                oARInvoice.DocDate = oDv.Item(iLine).Item(5).ToString().Trim()
            End If
            ' Every invoice is assigned to branch 1. sCompCode affects only the PENALTY account
            ' override on each line.
            oARInvoice.BPL_IDAssignedToInvoice = "1"

            ' The service type is stored trimmed but in its original letter case, while every
            ' branch test below compares it upper-cased.
            oARInvoice.UserFields.Fields.Item("U_SERVICETYPE").Value = sServiceType

            ' Unlike the user fields below, this field is written even when column 4 is empty.
            oARInvoice.UserFields.Fields.Item("U_AI_InvRefNo").Value = oDv.Item(iLine).Item(4).ToString().Trim()

            ' With id 123 the comment reads "From Integration database. Refer id no 123", which
            ' ties the posted invoice back to its source row.
            oARInvoice.Comments = "From Integration database. Refer id no " & sId
            ' When the merchant id is empty, the memo ends with a trailing space after the card
            ' code.
            oARInvoice.JournalMemo = "A/R Invoices - " & sCardCode & " " & sMerchantId

            ' Each user field below is written only when its column is non-empty after trimming,
            ' so an empty column leaves the field at its default. Columns 52 and 53 hold amounts
            ' and are handled with the invoice lines.
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Assigning UDF fields", sFuncName)

            ' Column 25 was already read into sPaymentType. The same value is stored here and,
            ' when it reads PENALTY in any letter case, overrides the account on every line.
            If oDv.Item(iLine).Item(25).ToString().Trim() <> String.Empty Then
                ' The header field receives the text in its original case. Only the line-level
                ' override compares the payment type, and it does so upper-cased.
                oARInvoice.UserFields.Fields.Item("U_AE_PAYMENTTYPE").Value = oDv.Item(iLine).Item(25).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(26).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_SUMMONSID").Value = oDv.Item(iLine).Item(26).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(27).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_SUMMONTYPE").Value = oDv.Item(iLine).Item(27).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(28).ToString().Trim() <> String.Empty Then
                ' Date-like columns such as this one and the bill date in column 40 are passed on
                ' as trimmed text. This function does not parse them.
                oARInvoice.UserFields.Fields.Item("U_OFFENCEDATE").Value = oDv.Item(iLine).Item(28).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(29).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_OFFENDERNAME").Value = oDv.Item(iLine).Item(29).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(30).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_OFFENDERIC").Value = oDv.Item(iLine).Item(30).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(31).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_VEHICLENO").Value = oDv.Item(iLine).Item(31).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(32).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_LAWCODE2").Value = oDv.Item(iLine).Item(32).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(33).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_LAWCODE3").Value = oDv.Item(iLine).Item(33).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(34).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_JPJREVCODE").Value = oDv.Item(iLine).Item(34).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(35).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_REPLACETYPE").Value = oDv.Item(iLine).Item(35).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(36).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_USERID").Value = oDv.Item(iLine).Item(36).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(37).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_IDNO").Value = oDv.Item(iLine).Item(37).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(38).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_COMPNO").Value = oDv.Item(iLine).Item(38).ToString().Trim()
            End If

            ' Column 39 is the same column used as the fallback card code, so one value can feed
            ' both the customer and this field.
            If oDv.Item(iLine).Item(39).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_ACCOUNTNO").Value = oDv.Item(iLine).Item(39).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(40).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_BILLDATE").Value = oDv.Item(iLine).Item(40).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(41).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_CARREGNO").Value = oDv.Item(iLine).Item(41).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(42).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_PREPAIDACCTNO").Value = oDv.Item(iLine).Item(42).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(43).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_LICENSECLASS").Value = oDv.Item(iLine).Item(43).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(44).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_REVENUECODE").Value = oDv.Item(iLine).Item(44).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(45).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_VEHOWNERNAME").Value = oDv.Item(iLine).Item(45).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(46).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_EMPICNO").Value = oDv.Item(iLine).Item(46).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(47).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_EMPNAME").Value = oDv.Item(iLine).Item(47).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(48).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_PASSPORTNO").Value = oDv.Item(iLine).Item(48).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(49).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_APPLICANTNAME").Value = oDv.Item(iLine).Item(49).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(50).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_SECTOR").Value = oDv.Item(iLine).Item(50).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(51).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_PRINTSTATUS").Value = oDv.Item(iLine).Item(51).ToString().Trim()
            End If

            ' This run of header fields skips columns 52 and 53 because those hold amounts, which
            ' become invoice lines.
            If oDv.Item(iLine).Item(54).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_AGCODE").Value = oDv.Item(iLine).Item(54).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(55).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_PAYMODE").Value = oDv.Item(iLine).Item(55).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(56).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_ICNO").Value = oDv.Item(iLine).Item(56).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(57).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_ZAKATID").Value = oDv.Item(iLine).Item(57).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(58).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_REQID").Value = oDv.Item(iLine).Item(58).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(59).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_CREDITCARDNO").Value = oDv.Item(iLine).Item(59).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(60).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_CONTACTNO").Value = oDv.Item(iLine).Item(60).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(61).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_ZAKATAGENCYID").Value = oDv.Item(iLine).Item(61).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(62).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_BOOKINGID").Value = oDv.Item(iLine).Item(62).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(63).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_COVERNOTENO").Value = oDv.Item(iLine).Item(63).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(64).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_EMAIL").Value = oDv.Item(iLine).Item(64).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(65).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_VEHINSURANCE").Value = oDv.Item(iLine).Item(65).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(66).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_FWORKERINSURANCE").Value = oDv.Item(iLine).Item(66).ToString().Trim()
            End If

            ' This function reads neither column 67 nor column 68, so the field run jumps from
            ' column 66 to column 69.
            If oDv.Item(iLine).Item(69).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_SECTIONCODE").Value = oDv.Item(iLine).Item(69).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(70).ToString().Trim() <> String.Empty Then
                oARInvoice.UserFields.Fields.Item("U_FWID").Value = oDv.Item(iLine).Item(70).ToString().Trim()
            End If

            If oDv.Item(iLine).Item(71).ToString().Trim() <> String.Empty Then
                ' U_TRANS_ID is the last header field set. Everything after this builds lines.
                oARInvoice.UserFields.Fields.Item("U_TRANS_ID").Value = oDv.Item(iLine).Item(71).ToString().Trim()
            End If

            ' iCount becomes 1 before the first line is built. A new Documents object already
            ' holds one empty line, so the first block that fires fills that line, and Lines.Add
            ' is called only once iCount is above 1. Every block increments iCount after filling
            ' its line. If a block skipped that step, the next block would overwrite its line
            ' instead of adding one.
            iCount = iCount + 1
            ' Lines are built in a fixed order: column 7, then the GST-derived line from column 8,
            ' then columns 9 to 23, where column 15 can add an extra e-service line, then columns
            ' 52 and 53. Column 6 is read only as a fallback price inside the column 15 block. A
            ' line's position on the invoice follows this order, and blocks that add nothing leave
            ' no gap.
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Adding Line items", sFuncName)

            'Line for eservice_amount
            If oDv.Item(iLine).Item(7).ToString() <> String.Empty Then
                Try
                    ' Column 7 holding "1.50" parses to 1.5. The parsed value drives the GST and
                    ' JPJSUMMONS decisions, while the price of this block's line is taken from the
                    ' column text again.
                    dEservice_Taxval = oDv.Item(iLine).Item(7).ToString().Trim()
                Catch ex As Exception
                    ' A failed parse leaves 0. That makes the row eligible for the GST-derived
                    ' line and for the extra JPJSUMMONS e-service line, just as an empty column 7
                    ' would.
                    dEservice_Taxval = 0.0
                End Try
            End If
            If oDv.Item(iLine).Item(7).ToString() <> String.Empty Then
                ' The trimmed text is compared with 0 as a Double. Or evaluates both sides, so
                ' text that is not numeric, or is blank after trimming, throws and marks the row
                ' FAIL even for PDRMER. For PDRMER a zero amount still posts a line priced at 0,
                ' while for other service types a zero amount adds no line. The same test guards
                ' every amount block below.
                If oDv.Item(iLine).Item(7).ToString().Trim() <> 0 Or sServiceType.ToUpper = "PDRMER" Then
                    ' The flag is set before the item lookups. If one of those lookups throws, its
                    ' value no longer matters, because the catch path never reaches Add.
                    bIsDocCreate = True
                    ' On the first filled line iCount is 1, so the line the object already holds
                    ' is used. From the second filled line on, a new line is appended first and
                    ' then filled.
                    If iCount > 1 Then
                        oARInvoice.Lines.Add()
                    End If

                    ' The mapping key is "<fee>-<service type>" in upper case, so service type
                    ' "cdl" looks up "ESERVICE_AMOUNT-CDL". When that key has no row, the generic
                    ' ESERVICE_AMOUNT row is used. The row is marked FAIL only when both are
                    ' missing.
                    sItemRem = "eservice_amount" & "-" & sServiceType
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing Datas for Eservice amount", sFuncName)

                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting Item for " & sItemRem, sFuncName)
                    ' The whole key is upper-cased before filtering, service type part included.
                    ' Service type "Cdl" therefore searches for the same key as "CDL".
                    dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & sItemRem.ToUpper & "'"
                    If dtItemCode.DefaultView.Count = 0 Then
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("No itemcode in item mapping table for " & sItemRem, sFuncName)
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Getting item code for eservice_amount", sFuncName)
                        ' Clearing the filter first does not change the outcome, because the next
                        ' assignment replaces the filter entirely.
                        dtItemCode.DefaultView.RowFilter = Nothing
                        dtItemCode.DefaultView.RowFilter = "RevCostCode = 'ESERVICE_AMOUNT'"
                        If dtItemCode.DefaultView.Count = 0 Then
                            sErrDesc = "ItemCode ::''eservice_amount'' provided does not exist in SAP(Mapping Table)."
                            WriteToLogFile(sErrDesc, sFuncName)
                            ' This is raised only when neither the service-type key nor
                            ' ESERVICE_AMOUNT has a mapping row. The row is then marked FAIL with
                            ' this text.
                            Throw New ArgumentException(sErrDesc)
                        Else
                            ' The item code is taken from column 0 of the mapping table.
                            sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                        End If
                    Else
                        ' The first mapping row that matches supplies the item, so duplicate keys
                        ' resolve to whichever row the view lists first.
                        sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                    End If

                    oARInvoice.Lines.ItemCode = sItemCode
                    ' With a quantity of 1, the unit price is the whole amount of the line, so the
                    ' column value posts one to one.
                    oARInvoice.Lines.Quantity = 1
                    ' UnitPrice receives the column text, converted implicitly to a number with
                    ' the current culture.
                    oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(7).ToString().Trim()

                    ' The PENALTY override applies only to company codes SELLEBEX and EGSB. For any
                    ' other company code no AccountCode is set on the line.
                    If UCase(sPaymentType) = "PENALTY" Then
                        ' The company code comparison is exact, so a code that differs only in
                        ' letter case gets no account override.
                        If sCompCode = "SELLEBEX" Then
                            oARInvoice.Lines.AccountCode = "41010221"
                        ElseIf sCompCode = "EGSB" Then
                            oARInvoice.Lines.AccountCode = "41010318"
                        End If
                    End If
                    ' E-service lines take the configured tax code instead of a group from
                    ' dtVatGroup, and their item is not checked against dtVatGroup. When the
                    ' configured code was not found, no VatGroup is set.
                    If sEServiceTaxCode <> "" Then
                        ' The configured code applies even when the item has no dtVatGroup row,
                        ' because this block never consults dtVatGroup.
                        oARInvoice.Lines.VatGroup = sEServiceTaxCode
                    End If
                    ' Service types CDL, LDL, RTX, ETMS, STMS and JPJSUMMONS get only dimension 1,
                    ' taken from p_oCompDef.sBookingCostCenter. All other service types get
                    ' dimensions 1 to 5 from sCostCenter through sCostCenter5. An empty value
                    ' leaves its dimension unset.
                    If sServiceType.ToUpper() = "CDL" Or sServiceType.ToUpper() = "LDL" Or sServiceType.ToUpper() = "RTX" Or sServiceType.ToUpper() = "ETMS" Or sServiceType.ToUpper() = "STMS" Or sServiceType.ToUpper() = "JPJSUMMONS" Then
                        ' For the booking-only service types, dimensions 2 to 5 stay unset even
                        ' when sCostCenter2 to sCostCenter5 hold values.
                        If p_oCompDef.sBookingCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                        End If
                    Else
                        ' For all other service types each dimension is filled on its own test.
                        ' Dimension 3 can therefore be set while dimension 2 stays empty.
                        If sCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = sCostCenter
                        End If

                        If sCostCenter2 <> String.Empty Then
                            oARInvoice.Lines.CostingCode2 = sCostCenter2
                        End If

                        If sCostCenter3 <> String.Empty Then
                            oARInvoice.Lines.CostingCode3 = sCostCenter3
                        End If

                        If sCostCenter4 <> String.Empty Then
                            oARInvoice.Lines.CostingCode4 = sCostCenter4
                        End If

                        If sCostCenter5 <> String.Empty Then
                            oARInvoice.Lines.CostingCode5 = sCostCenter5
                        End If
                    End If
                    ' This increment makes the next block that fires append a new line instead of
                    ' overwriting this one.
                    iCount = iCount + 1
                End If
            End If

            ' Column 8 is parsed without the numeric comparison used by the other amount columns.
            ' Text that is not numeric counts as 0 and adds no line instead of marking the row
            ' FAIL.
            If oDv.Item(iLine).Item(8).ToString() <> String.Empty Then

                Try
                    ' The value is converted with the current culture. Column 8 "0.12" gives 0.12,
                    ' and text that is not numeric gives 0 without failing the row.
                    dInput_Taxval = oDv.Item(iLine).Item(8).ToString().Trim()
                Catch ex As Exception
                    dInput_Taxval = 0.0
                End Try

                ' For JPJ rows of service type BOOKING, the GST column is ignored entirely.
                If sAgency.ToUpper = "JPJ" And sServiceType.ToUpper = "BOOKING" Then
                Else
                    'Line for GST Amount
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Code for GST amount column", sFuncName)
                    ' A GST-derived line is added only when the row carries GST but column 7 gave
                    ' no e-service amount. Column 7 and column 8 therefore never both produce an
                    ' e-service line through this path.
                    If dInput_Taxval > 0 And dEservice_Taxval = 0 Then
                        ' This reads the rate of the same configured tax code that was checked at
                        ' the start. It runs only for rows that reach the GST path.
                        sSql = "SELECT ""Rate"" FROM ""OVTG"" WHERE ""Code"" = '" & p_oCompDef.sEserviceTax & "'"
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Executing SQL " & sSql, sFuncName)
                        ' dTemp takes whatever GetDoubleValue returns for this query, and only a
                        ' positive result leads to a line.
                        dTemp = GetDoubleValue(sSql)
                        If dTemp > 0 Then
                            ' A rate of 6 becomes 0.06 here, which is the divisor used on the next
                            ' step.
                            dTemp = dTemp / 100
                            ' The e-service base is recovered from the tax as base = tax / (rate /
                            ' 100), rounded to 2 places. Tax 0.12 at rate 6 gives 0.12 / 0.06 =
                            ' 2.00. Tax 0.10 at rate 6 gives 1.666..., posted as 1.67. A rate that
                            ' is not positive adds no line.
                            dEservice_Amt = Math.Round(dInput_Taxval / dTemp, 2)
                            ' A base that rounds to 0.00 adds no line. For example, tax 0.0002 at
                            ' rate 6 gives 0.00333..., which rounds to 0.00.
                            If dEservice_Amt > 0 Then
                                bIsDocCreate = True
                                If iCount > 1 Then
                                    ' The same line rule as in the column 7 block applies: the
                                    ' derived line is either the first line or a newly appended
                                    ' one.
                                    oARInvoice.Lines.Add()
                                End If

                                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting Item for GST", sFuncName)
                                ' Uses the same item lookup as the column 7 line, so the derived
                                ' base posts as an e-service item with the configured tax code.
                                sItemRem = "eservice_amount" & "-" & sServiceType
                                ' The key is rebuilt here, so the lookup does not depend on
                                ' whatever sItemRem held before.
                                dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & sItemRem.ToUpper & "'"
                                If dtItemCode.DefaultView.Count = 0 Then
                                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("No itemcode in item mapping table for " & sItemRem, sFuncName)
                                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Getting item code for eservice_amount", sFuncName)
                                    dtItemCode.DefaultView.RowFilter = Nothing
                                    dtItemCode.DefaultView.RowFilter = "RevCostCode = 'ESERVICE_AMOUNT'"
                                    If dtItemCode.DefaultView.Count = 0 Then
                                        sErrDesc = "ItemCode ::''eservice_amount'' provided does not exist in SAP(Mapping Table)."
                                        WriteToLogFile(sErrDesc, sFuncName)
                                        Throw New ArgumentException(sErrDesc)
                                    Else
                                        sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                                    End If
                                Else
                                    sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                                End If

                                oARInvoice.Lines.ItemCode = sItemCode
                                oARInvoice.Lines.Quantity = 1
                                ' The price is the rounded base computed above, not text from any
                                ' column.
                                oARInvoice.Lines.UnitPrice = dEservice_Amt

                                If UCase(sPaymentType) = "PENALTY" Then
                                    If sCompCode = "SELLEBEX" Then
                                        oARInvoice.Lines.AccountCode = "41010221"
                                    ElseIf sCompCode = "EGSB" Then
                                        oARInvoice.Lines.AccountCode = "41010318"
                                    End If
                                End If
                                If sEServiceTaxCode <> "" Then
                                    ' As on the column 7 line, the configured code is the only tax
                                    ' group this line can receive.
                                    oARInvoice.Lines.VatGroup = sEServiceTaxCode
                                End If


                                ' The same booking-only list as in the column 7 block decides
                                ' between dimension 1 alone and dimensions 1 to 5.
                                If sServiceType.ToUpper() = "CDL" Or sServiceType.ToUpper() = "LDL" Or sServiceType.ToUpper() = "RTX" Or sServiceType.ToUpper() = "ETMS" Or sServiceType.ToUpper() = "STMS" Or sServiceType.ToUpper() = "JPJSUMMONS" Then
                                    If p_oCompDef.sBookingCostCenter <> String.Empty Then
                                        oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                                    End If
                                Else
                                    If sCostCenter <> String.Empty Then
                                        oARInvoice.Lines.CostingCode = sCostCenter
                                    End If

                                    If sCostCenter2 <> String.Empty Then
                                        oARInvoice.Lines.CostingCode2 = sCostCenter2
                                    End If

                                    If sCostCenter3 <> String.Empty Then
                                        oARInvoice.Lines.CostingCode3 = sCostCenter3
                                    End If

                                    If sCostCenter4 <> String.Empty Then
                                        oARInvoice.Lines.CostingCode4 = sCostCenter4
                                    End If

                                    If sCostCenter5 <> String.Empty Then
                                        oARInvoice.Lines.CostingCode5 = sCostCenter5
                                    End If
                                End If
                                ' This counts the derived line, so the voucher block and later
                                ' blocks append after it.
                                iCount = iCount + 1
                            End If
                        End If
                    End If
                End If

            End If

            'Line for voucher_amount
            If oDv.Item(iLine).Item(9).ToString() <> String.Empty Then
                ' Voucher amount from column 9 uses the fixed key VOUCHER_AMOUNT with no
                ' per-service-type variant. A missing mapping row marks the whole row FAIL.
                If oDv.Item(iLine).Item(9).ToString().Trim() <> 0 Or sServiceType.ToUpper() = "PDRMER" Then
                    ' Only zero is excluded. Column 9 "0.00" adds no line unless the service type
                    ' is PDRMER, while "-5" adds a line priced -5.
                    bIsDocCreate = True
                    If iCount > 1 Then
                        oARInvoice.Lines.Add()
                    End If
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing datas for voucher amount", sFuncName)
                    ' No service-type key is tried first, and the filter is not cleared
                    ' beforehand. The assignment replaces the filter anyway.
                    dtItemCode.DefaultView.RowFilter = "RevCostCode = 'VOUCHER_AMOUNT'"
                    If dtItemCode.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode ::''voucher_amount'' provided does not exist in SAP(Mapping Table)."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    Else
                        ' Column 0 of the mapping row is the item code, the same column every
                        ' block reads.
                        sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                    End If
                    ' The mapped item must also have a row in dtVatGroup, otherwise the row is
                    ' marked FAIL.
                    dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                    ' The check runs after the mapping lookup, so the FAIL message for a missing
                    ' item names the mapped item code rather than the mapping key.
                    If dtVatGroup.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    End If
                    ' sItemRem is reused from here on and holds the item's tax group from column 1
                    ' instead of a mapping key. An empty group leaves VatGroup unset.
                    sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting Item for Voucher amount", sFuncName)
                    oARInvoice.Lines.ItemCode = sItemCode
                    oARInvoice.Lines.Quantity = 1
                    ' Column 9 text is converted to a number on assignment, so the price equals
                    ' the value that passed the zero test.
                    oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(9).ToString().Trim()

                    If UCase(sPaymentType) = "PENALTY" Then
                        If sCompCode = "SELLEBEX" Then
                            oARInvoice.Lines.AccountCode = "41010221"
                        ElseIf sCompCode = "EGSB" Then
                            oARInvoice.Lines.AccountCode = "41010318"
                        End If
                    End If
                    If sItemRem <> "" Then
                        ' Lines of this kind take the tax group from the item's own dtVatGroup
                        ' row, unlike e-service lines, which take the configured code.
                        oARInvoice.Lines.VatGroup = sItemRem
                    End If
                    If sServiceType.ToUpper() = "CDL" Or sServiceType.ToUpper() = "LDL" Or sServiceType.ToUpper() = "RTX" Or sServiceType.ToUpper() = "ETMS" Or sServiceType.ToUpper() = "STMS" Or sServiceType.ToUpper() = "JPJSUMMONS" Then
                        If p_oCompDef.sBookingCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                        End If
                    Else
                        If sCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = sCostCenter
                        End If

                        If sCostCenter2 <> String.Empty Then
                            oARInvoice.Lines.CostingCode2 = sCostCenter2
                        End If

                        If sCostCenter3 <> String.Empty Then
                            oARInvoice.Lines.CostingCode3 = sCostCenter3
                        End If

                        If sCostCenter4 <> String.Empty Then
                            oARInvoice.Lines.CostingCode4 = sCostCenter4
                        End If

                        If sCostCenter5 <> String.Empty Then
                            oARInvoice.Lines.CostingCode5 = sCostCenter5
                        End If
                    End If
                    ' This counts the voucher line.
                    iCount = iCount + 1
                End If
            End If

            'Line for summon_amount
            If oDv.Item(iLine).Item(10).ToString() <> String.Empty Then
                ' Summons amount from column 10 uses the fixed key SUMMONS_AMOUNT. Cost centres
                ' follow the service-type rule used by the e-service line.
                If oDv.Item(iLine).Item(10).ToString().Trim() <> 0 Or sServiceType.ToUpper() = "PDRMER" Then
                    ' Column 10 follows the same zero rule: a nonzero value, positive or negative,
                    ' or any PDRMER row produces a line.
                    bIsDocCreate = True
                    If iCount > 1 Then
                        oARInvoice.Lines.Add()
                    End If
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing data for summons amount", sFuncName)
                    ' SUMMONS_AMOUNT applies to every service type. A missing mapping row fails
                    ' the row with the summons message.
                    dtItemCode.DefaultView.RowFilter = "RevCostCode = 'SUMMONS_AMOUNT'"
                    If dtItemCode.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode ::''summons_amount'' provided does not exist in SAP(Mapping Table)."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    Else
                        sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                    End If
                    dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                    If dtVatGroup.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    End If
                    ' The tax group read here replaces the mapping key in sItemRem, which this
                    ' block does not need again.
                    sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting item for summons amount", sFuncName)
                    oARInvoice.Lines.ItemCode = sItemCode
                    oARInvoice.Lines.Quantity = 1
                    ' The price is the text of column 10 converted to a number. "12.30" posts as
                    ' 12.3.
                    oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(10).ToString().Trim()
                    If UCase(sPaymentType) = "PENALTY" Then
                        If sCompCode = "SELLEBEX" Then
                            oARInvoice.Lines.AccountCode = "41010221"
                        ElseIf sCompCode = "EGSB" Then
                            oARInvoice.Lines.AccountCode = "41010318"
                        End If
                    End If
                    If sItemRem <> "" Then
                        oARInvoice.Lines.VatGroup = sItemRem
                    End If
                    ' The same booking-only list as the earlier blocks decides the dimensions of
                    ' the summons line.
                    If sServiceType.ToUpper() = "CDL" Or sServiceType.ToUpper() = "LDL" Or sServiceType.ToUpper() = "RTX" Or sServiceType.ToUpper() = "ETMS" Or sServiceType.ToUpper() = "STMS" Or sServiceType.ToUpper() = "JPJSUMMONS" Then
                        If p_oCompDef.sBookingCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                        End If
                    Else
                        If sCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = sCostCenter
                        End If

                        If sCostCenter2 <> String.Empty Then
                            oARInvoice.Lines.CostingCode2 = sCostCenter2
                        End If

                        If sCostCenter3 <> String.Empty Then
                            oARInvoice.Lines.CostingCode3 = sCostCenter3
                        End If

                        If sCostCenter4 <> String.Empty Then
                            oARInvoice.Lines.CostingCode4 = sCostCenter4
                        End If

                        If sCostCenter5 <> String.Empty Then
                            oARInvoice.Lines.CostingCode5 = sCostCenter5
                        End If
                    End If
                    ' This counts the summons line.
                    iCount = iCount + 1
                End If
            End If

            'Line for ppz_amount
            If oDv.Item(iLine).Item(11).ToString() <> String.Empty Then
                ' PPZ amount from column 11 uses the fixed key PPZ_AMOUNT with no per-service-type
                ' variant.
                If oDv.Item(iLine).Item(11).ToString().Trim() <> 0 Or sServiceType.ToUpper() = "PDRMER" Then
                    ' As with columns 9 and 10, only an exact zero is excluded, so a negative PPZ
                    ' amount posts a negative line.
                    bIsDocCreate = True
                    If iCount > 1 Then
                        oARInvoice.Lines.Add()
                    End If
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing data for PPZ amount", sFuncName)
                    ' PPZ_AMOUNT is searched directly, and its absence fails the row with the
                    ' ppz_amount message.
                    dtItemCode.DefaultView.RowFilter = "RevCostCode = 'PPZ_AMOUNT'"
                    If dtItemCode.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode ::''ppz_amount'' provided does not exist in SAP(Mapping Table)."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    Else
                        sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                    End If
                    dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                    If dtVatGroup.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    End If
                    ' An empty tax group in dtVatGroup column 1 leaves the VatGroup of this line
                    ' unset.
                    sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting Item for PPZ Amount", sFuncName)
                    oARInvoice.Lines.ItemCode = sItemCode
                    oARInvoice.Lines.Quantity = 1
                    ' The price is the text of column 11 converted to a number.
                    oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(11).ToString().Trim()
                    If UCase(sPaymentType) = "PENALTY" Then
                        If sCompCode = "SELLEBEX" Then
                            oARInvoice.Lines.AccountCode = "41010221"
                        ElseIf sCompCode = "EGSB" Then
                            oARInvoice.Lines.AccountCode = "41010318"
                        End If
                    End If
                    If sItemRem <> "" Then
                        oARInvoice.Lines.VatGroup = sItemRem
                    End If
                    If sServiceType.ToUpper() = "CDL" Or sServiceType.ToUpper() = "LDL" Or sServiceType.ToUpper() = "RTX" Or sServiceType.ToUpper() = "ETMS" Or sServiceType.ToUpper() = "STMS" Or sServiceType.ToUpper() = "JPJSUMMONS" Then
                        If p_oCompDef.sBookingCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                        End If
                    Else
                        If sCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = sCostCenter
                        End If

                        If sCostCenter2 <> String.Empty Then
                            oARInvoice.Lines.CostingCode2 = sCostCenter2
                        End If

                        If sCostCenter3 <> String.Empty Then
                            oARInvoice.Lines.CostingCode3 = sCostCenter3
                        End If

                        If sCostCenter4 <> String.Empty Then
                            oARInvoice.Lines.CostingCode4 = sCostCenter4
                        End If

                        If sCostCenter5 <> String.Empty Then
                            oARInvoice.Lines.CostingCode5 = sCostCenter5
                        End If
                    End If
                    ' This counts the PPZ line.
                    iCount = iCount + 1
                End If
            End If

            'Line for jpj_amount
            If oDv.Item(iLine).Item(12).ToString() <> String.Empty Then
                ' JPJ amount from column 12 uses the fixed key JPJ_AMOUNT with no per-service-type
                ' variant.
                If oDv.Item(iLine).Item(12).ToString().Trim() <> 0 Or sServiceType.ToUpper() = "PDRMER" Then
                    ' Column 12 follows the same zero rule as the other fixed-key amount columns.
                    bIsDocCreate = True
                    If iCount > 1 Then
                        oARInvoice.Lines.Add()
                    End If
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing data for JPJ Amount", sFuncName)
                    ' JPJ_AMOUNT applies whatever the agency, and its absence fails the row with
                    ' the jpj_amount message.
                    dtItemCode.DefaultView.RowFilter = "RevCostCode = 'JPJ_AMOUNT'"
                    If dtItemCode.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode ::''jpj_amount'' provided does not exist in SAP(Mapping Table)."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    Else
                        sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                    End If
                    dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                    If dtVatGroup.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    End If
                    ' The tax group of the mapped JPJ item, read from dtVatGroup column 1.
                    sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting Item for JPJ Amount", sFuncName)
                    oARInvoice.Lines.ItemCode = sItemCode
                    oARInvoice.Lines.Quantity = 1
                    ' The price is the text of column 12 converted to a number.
                    oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(12).ToString().Trim()
                    If UCase(sPaymentType) = "PENALTY" Then
                        If sCompCode = "SELLEBEX" Then
                            oARInvoice.Lines.AccountCode = "41010221"
                        ElseIf sCompCode = "EGSB" Then
                            oARInvoice.Lines.AccountCode = "41010318"
                        End If
                    End If
                    If sItemRem <> "" Then
                        oARInvoice.Lines.VatGroup = sItemRem
                    End If
                    If sServiceType.ToUpper() = "CDL" Or sServiceType.ToUpper() = "LDL" Or sServiceType.ToUpper() = "RTX" Or sServiceType.ToUpper() = "ETMS" Or sServiceType.ToUpper() = "STMS" Or sServiceType.ToUpper() = "JPJSUMMONS" Then
                        If p_oCompDef.sBookingCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                        End If
                    Else
                        If sCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = sCostCenter
                        End If

                        If sCostCenter2 <> String.Empty Then
                            oARInvoice.Lines.CostingCode2 = sCostCenter2
                        End If

                        If sCostCenter3 <> String.Empty Then
                            oARInvoice.Lines.CostingCode3 = sCostCenter3
                        End If

                        If sCostCenter4 <> String.Empty Then
                            oARInvoice.Lines.CostingCode4 = sCostCenter4
                        End If

                        If sCostCenter5 <> String.Empty Then
                            oARInvoice.Lines.CostingCode5 = sCostCenter5
                        End If
                    End If
                    ' This counts the JPJ line.
                    iCount = iCount + 1
                End If
            End If

            'Line for comptest_amount 
            If oDv.Item(iLine).Item(13).ToString() <> String.Empty Then
                ' Amount from column 13 first looks up "COMPTEST_AMOUNT-<service type>" and falls
                ' back to COMPTEST_AMOUNT.
                If oDv.Item(iLine).Item(13).ToString().Trim() <> 0 Or sServiceType.ToUpper() = "PDRMER" Then
                    ' Column 13 follows the same zero rule. PDRMER rows still post a zero-priced
                    ' line.
                    bIsDocCreate = True
                    If iCount > 1 Then
                        oARInvoice.Lines.Add()
                    End If
                    ' For service type "rtx", the key searched is "COMPTEST_AMOUNT-RTX" once
                    ' upper-cased.
                    sItemRem = "comptest_amount" & "-" & sServiceType
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing data for EHAK amount", sFuncName)
                    dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & sItemRem.ToUpper & "'"
                    If dtItemCode.DefaultView.Count = 0 Then
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("No itemcode for " & sItemRem, sFuncName)
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Getting item code for comptest_amount", sFuncName)
                        dtItemCode.DefaultView.RowFilter = Nothing
                        dtItemCode.DefaultView.RowFilter = "RevCostCode = 'COMPTEST_AMOUNT'"
                        If dtItemCode.DefaultView.Count = 0 Then
                            sErrDesc = "ItemCode ::''comptest_amount'' provided does not exist in SAP(Mapping Table)."
                            WriteToLogFile(sErrDesc, sFuncName)
                            Throw New ArgumentException(sErrDesc)
                        Else
                            sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                        End If
                    Else
                        sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                    End If
                    ' The item found through either the specific key or the fallback must also
                    ' exist in dtVatGroup.
                    dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                    If dtVatGroup.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    End If
                    sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting item for EHAK amount", sFuncName)
                    oARInvoice.Lines.ItemCode = sItemCode
                    oARInvoice.Lines.Quantity = 1
                    ' The price is the text of column 13 converted to a number.
                    oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(13).ToString().Trim()
                    If UCase(sPaymentType) = "PENALTY" Then
                        If sCompCode = "SELLEBEX" Then
                            oARInvoice.Lines.AccountCode = "41010221"
                        ElseIf sCompCode = "EGSB" Then
                            oARInvoice.Lines.AccountCode = "41010318"
                        End If
                    End If
                    If sItemRem <> "" Then
                        oARInvoice.Lines.VatGroup = sItemRem
                    End If

                    ' This line always takes dimensions 1 to 5 from sCostCenter through
                    ' sCostCenter5, even for service types that elsewhere get only the booking
                    ' cost centre.
                    If sCostCenter <> String.Empty Then
                        ' Even booking-only service types such as CDL receive sCostCenter here,
                        ' and sBookingCostCenter is never used on this line.
                        oARInvoice.Lines.CostingCode = sCostCenter
                    End If

                    If sCostCenter2 <> String.Empty Then
                        oARInvoice.Lines.CostingCode2 = sCostCenter2
                    End If

                    If sCostCenter3 <> String.Empty Then
                        oARInvoice.Lines.CostingCode3 = sCostCenter3
                    End If

                    If sCostCenter4 <> String.Empty Then
                        oARInvoice.Lines.CostingCode4 = sCostCenter4
                    End If

                    If sCostCenter5 <> String.Empty Then
                        oARInvoice.Lines.CostingCode5 = sCostCenter5
                    End If
                    ' This counts the column 13 line.
                    iCount = iCount + 1
                End If
            End If

            'Line for inq__amount mapping
            If oDv.Item(iLine).Item(14).ToString() <> String.Empty Then
                ' Amount from column 14 uses the fixed key INQ_AMT with no per-service-type
                ' variant.
                If oDv.Item(iLine).Item(14).ToString().Trim() <> 0 Or sServiceType.ToUpper() = "PDRMER" Then
                    ' Column 14 follows the same zero rule as the other amount columns.
                    bIsDocCreate = True
                    If iCount > 1 Then
                        oARInvoice.Lines.Add()
                    End If
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing Data for INQ Amount", sFuncName)
                    ' INQ_AMT applies to every service type, and its absence fails the row with
                    ' the inq_amt message.
                    dtItemCode.DefaultView.RowFilter = "RevCostCode = 'INQ_AMT'"
                    If dtItemCode.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode ::''inq_amt'' provided does not exist in SAP(Mapping Table)."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    Else
                        sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                    End If
                    dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                    If dtVatGroup.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    End If
                    sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting Item for INQ Amount", sFuncName)
                    oARInvoice.Lines.ItemCode = sItemCode
                    oARInvoice.Lines.Quantity = 1
                    ' The price is the text of column 14 converted to a number.
                    oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(14).ToString().Trim()
                    If UCase(sPaymentType) = "PENALTY" Then
                        If sCompCode = "SELLEBEX" Then
                            oARInvoice.Lines.AccountCode = "41010221"
                        ElseIf sCompCode = "EGSB" Then
                            oARInvoice.Lines.AccountCode = "41010318"
                        End If
                    End If
                    If sItemRem <> "" Then
                        oARInvoice.Lines.VatGroup = sItemRem
                    End If

                    If sServiceType.ToUpper() = "CDL" Or sServiceType.ToUpper() = "LDL" Or sServiceType.ToUpper() = "RTX" Or sServiceType.ToUpper() = "ETMS" Or sServiceType.ToUpper() = "STMS" Or sServiceType.ToUpper() = "JPJSUMMONS" Then
                        If p_oCompDef.sBookingCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                        End If
                    Else
                        If sCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = sCostCenter
                        End If

                        If sCostCenter2 <> String.Empty Then
                            oARInvoice.Lines.CostingCode2 = sCostCenter2
                        End If

                        If sCostCenter3 <> String.Empty Then
                            oARInvoice.Lines.CostingCode3 = sCostCenter3
                        End If

                        If sCostCenter4 <> String.Empty Then
                            oARInvoice.Lines.CostingCode4 = sCostCenter4
                        End If

                        If sCostCenter5 <> String.Empty Then
                            oARInvoice.Lines.CostingCode5 = sCostCenter5
                        End If
                    End If
                    ' This counts the column 14 line.
                    iCount = iCount + 1
                End If
            End If
            'Line for amount mapping column
            If oDv.Item(iLine).Item(15).ToString() <> String.Empty Then
                ' Handles the amount in column 15. JPJ rows with service type JPJSUMMONS, LDL or
                ' JPN each have their own branch, and every other row posts column 15 as given.
                ' Columns 6 and 15 are parsed first, and text in column 6 that is not numeric
                ' counts as 0.
                If oDv.Item(iLine).Item(15).ToString().Trim() <> 0 Or sServiceType.ToUpper() = "PDRMER" Then
                    ' The flag is set before the JPJSUMMONS zero check. That check throws,
                    ' however, so on that path the flag has no effect.
                    bIsDocCreate = True
                    Try
                        ' Column 6 is read only here, as the fallback price for JPJSUMMONS and JPN
                        ' rows. "25" parses to 25, while empty or non-numeric text gives 0.
                        dEservice_Amt = oDv.Item(iLine).Item(6).ToString().Trim()
                    Catch ex As Exception
                        dEservice_Amt = 0.0
                    End Try
                    Try
                        ' From here on dInput_Taxval no longer holds the column 8 GST value.
                        ' Column 15 "30" gives 30.
                        dInput_Taxval = oDv.Item(iLine).Item(15).ToString().Trim()
                    Catch ex As Exception
                        dInput_Taxval = 0.0
                    End Try
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing data for AMOUNT column", sFuncName)
                    ' All four branches first look up "AGENCY_AMOUNT-<service type>" and fall back
                    ' to the generic AGENCY_AMOUNT row. sItemRem must hold this key until the
                    ' lookup in each branch.
                    sItemRem = "agency_amount" & "-" & sServiceType
                    ' Both values are upper-cased before comparing, so agency "jpj" with service
                    ' type "jpjsummons" also takes this branch.
                    If sAgency.ToUpper = "JPJ" And sServiceType.ToUpper = "JPJSUMMONS" Then

                        ' Column 15 is used when positive, otherwise column 6 when positive. With
                        ' 15 = 30 and 6 = 25 the line gets 30, and with 15 = -5 and 6 = 25 it gets
                        ' 25.
                        If dInput_Taxval > 0 Then
                            ' Column 15 must be strictly positive to be used. A negative value
                            ' falls through to the column 6 test.
                            dLineAmount = dInput_Taxval
                        ElseIf dEservice_Amt > 0 Then
                            dLineAmount = dEservice_Amt
                        End If

                        ' When neither column is positive the row is marked FAIL, even for PDRMER.
                        ' A zero-priced agency line is never posted for JPJSUMMONS.
                        If dLineAmount = 0 Then
                            ' With column 15 at -5 and column 6 empty, column 6 parses to 0,
                            ' dLineAmount stays 0, and the row fails with this message.
                            sErrDesc = "Cannot create invoice.Doctotal is 0"
                            WriteToLogFile(sErrDesc, sFuncName)
                            Throw New ArgumentException(sErrDesc)
                        End If
                        ' The agency line follows the usual rule: it fills the first line when no
                        ' earlier block fired, otherwise it appends.
                        If iCount > 1 Then
                            oARInvoice.Lines.Add()
                        End If


                        ' sItemRem still holds the agency key built before the branch, because
                        ' nothing between the two steps changes it.
                        dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & sItemRem.ToUpper & "'"
                        If dtItemCode.DefaultView.Count = 0 Then
                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("No itemcode for " & sItemRem, sFuncName)
                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Getting item code for agency_amount", sFuncName)
                            dtItemCode.DefaultView.RowFilter = Nothing
                            dtItemCode.DefaultView.RowFilter = "RevCostCode = 'AGENCY_AMOUNT'"
                            If dtItemCode.DefaultView.Count = 0 Then
                                sErrDesc = "ItemCode ::''agency_amount'' provided does not exist in SAP(Mapping Table)."
                                WriteToLogFile(sErrDesc, sFuncName)
                                Throw New ArgumentException(sErrDesc)
                            Else
                                sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                            End If
                        Else
                            sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                        End If
                        dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                        If dtVatGroup.DefaultView.Count = 0 Then
                            sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                            WriteToLogFile(sErrDesc, sFuncName)
                            Throw New ArgumentException(sErrDesc)
                        End If
                        ' Overwriting sItemRem with the tax group is why the extra e-service step
                        ' below rebuilds its own key.
                        sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting Item for Amount Column, JPJ and JPJSUMMONS", sFuncName)
                        oARInvoice.Lines.ItemCode = sItemCode

                        oARInvoice.Lines.Quantity = 1
                        ' The price is the chosen positive amount, not the raw column 15 text.
                        ' With 15 = 30 and 6 = 25 the line posts 30.
                        oARInvoice.Lines.UnitPrice = dLineAmount

                        If UCase(sPaymentType) = "PENALTY" Then
                            If sCompCode = "SELLEBEX" Then
                                oARInvoice.Lines.AccountCode = "41010221"
                            ElseIf sCompCode = "EGSB" Then
                                oARInvoice.Lines.AccountCode = "41010318"
                            End If
                        End If
                        If sItemRem <> "" Then
                            oARInvoice.Lines.VatGroup = sItemRem
                        End If
                        ' Only dimension 1 is set here, from sBookingCostCenter, whatever
                        ' sCostCenter through sCostCenter5 hold.
                        If p_oCompDef.sBookingCostCenter <> String.Empty Then
                            ' Booking cost centre only. Dimensions 2 to 5 stay unset on this line
                            ' whatever sCostCenter2 to sCostCenter5 hold.
                            oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                        End If

                        ' This counts the agency line before the optional e-service line.
                        iCount = iCount + 1

                        ' When column 7 gave no e-service amount, a JPJSUMMONS row also gets an
                        ' e-service line here. If column 8 was positive, the GST path has already
                        ' added a derived e-service line, and the invoice then carries both.
                        If dEservice_Taxval = 0 Then
                            ' Example: agency JPJ, service type JPJSUMMONS, column 7 empty, column
                            ' 15 "30". The invoice gets the agency line at 30 and then this
                            ' e-service line at 2.
                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting Eservice Item for Amount Column, JPJ and JPJSUMMONS", sFuncName)
                            'Inserting item for eservice_amount when eservice_taxval is 0
                            If iCount > 1 Then
                                ' iCount was incremented past 1 just above, so this step appends a
                                ' new line and does not fill the first one.
                                oARInvoice.Lines.Add()
                            End If
                            ' The key is rebuilt with the service type, which in this branch is
                            ' JPJSUMMONS in some letter case.
                            sItemRem = "eservice_amount" & "-" & sServiceType

                            dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & sItemRem.ToUpper & "'"
                            If dtItemCode.DefaultView.Count = 0 Then
                                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("No itemcode in item mapping table for " & sItemRem, sFuncName)
                                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Getting item code for eservice_amount", sFuncName)
                                dtItemCode.DefaultView.RowFilter = Nothing
                                dtItemCode.DefaultView.RowFilter = "RevCostCode = 'ESERVICE_AMOUNT'"
                                If dtItemCode.DefaultView.Count = 0 Then
                                    sErrDesc = "ItemCode ::''eservice_amount'' provided does not exist in SAP(Mapping Table)."
                                    WriteToLogFile(sErrDesc, sFuncName)
                                    Throw New ArgumentException(sErrDesc)
                                Else
                                    sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                                End If
                            Else
                                sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                            End If

                            ' The item comes from the service-type e-service key or the generic
                            ' ESERVICE_AMOUNT row, as in the column 7 block.
                            oARInvoice.Lines.ItemCode = sItemCode
                            oARInvoice.Lines.Quantity = 1
                            ' The price of this e-service line is the fixed value 2 and does not
                            ' come from any column.
                            oARInvoice.Lines.UnitPrice = 2

                            If UCase(sPaymentType) = "PENALTY" Then
                                If sCompCode = "SELLEBEX" Then
                                    oARInvoice.Lines.AccountCode = "41010221"
                                ElseIf sCompCode = "EGSB" Then
                                    oARInvoice.Lines.AccountCode = "41010318"
                                End If
                            End If
                            If sEServiceTaxCode <> "" Then
                                ' The tax group is the configured e-service code, left unset when
                                ' the start-up check found nothing.
                                oARInvoice.Lines.VatGroup = sEServiceTaxCode
                            End If

                            If p_oCompDef.sBookingCostCenter <> String.Empty Then
                                ' Only dimension 1 is set, from the booking cost centre, matching
                                ' the agency line above it.
                                oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                            End If
                            ' Counts the fixed-price e-service line, so a later block adds a new
                            ' line instead of overwriting it.
                            iCount = iCount + 1

                        End If

                    ElseIf sAgency.ToUpper = "JPJ" And sServiceType.ToUpper = "LDL" Then
                        ' For LDL the price is column 15 as parsed. Only dimension 1 is set, from
                        ' sBookingCostCenter.
                        If iCount > 1 Then
                            ' The LDL branch applies no zero check of its own. Column 15 reached
                            ' this point nonzero, because LDL is not PDRMER.
                            oARInvoice.Lines.Add()
                        End If
                        ' The agency key built before the branches is still in sItemRem at this
                        ' point.
                        dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & sItemRem.ToUpper & "'"
                        If dtItemCode.DefaultView.Count = 0 Then
                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("No itemcode for " & sItemRem, sFuncName)
                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Getting item code for agency_amount", sFuncName)
                            dtItemCode.DefaultView.RowFilter = Nothing
                            dtItemCode.DefaultView.RowFilter = "RevCostCode = 'AGENCY_AMOUNT'"
                            If dtItemCode.DefaultView.Count = 0 Then
                                sErrDesc = "ItemCode ::''agency_amount'' provided does not exist in SAP(Mapping Table)."
                                WriteToLogFile(sErrDesc, sFuncName)
                                Throw New ArgumentException(sErrDesc)
                            Else
                                sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                            End If
                        Else
                            sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                        End If
                        dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                        If dtVatGroup.DefaultView.Count = 0 Then
                            sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                            WriteToLogFile(sErrDesc, sFuncName)
                            Throw New ArgumentException(sErrDesc)
                        End If
                        sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting Item for Amount Column, JPJ and LDL", sFuncName)
                        oARInvoice.Lines.ItemCode = sItemCode

                        ' Quantity 1, so the line amount equals the parsed column 15 value.
                        oARInvoice.Lines.Quantity = 1
                        ' dInput_Taxval was reassigned from column 15 above and no longer holds
                        ' the GST value from column 8.
                        oARInvoice.Lines.UnitPrice = dInput_Taxval

                        If UCase(sPaymentType) = "PENALTY" Then
                            If sCompCode = "SELLEBEX" Then
                                oARInvoice.Lines.AccountCode = "41010221"
                            ElseIf sCompCode = "EGSB" Then
                                oARInvoice.Lines.AccountCode = "41010318"
                            End If
                        End If
                        If sItemRem <> "" Then
                            oARInvoice.Lines.VatGroup = sItemRem
                        End If
                        If p_oCompDef.sBookingCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                        End If
                        ' This counts the LDL agency line. No extra e-service line is added in
                        ' this branch.
                        iCount = iCount + 1
                    ElseIf sAgency.ToUpper = "JPJ" And sServiceType.ToUpper = "JPN" Then
                        ' JPN uses the same choice between columns 15 and 6 as JPJSUMMONS, but it
                        ' has no zero check, so with neither positive the line posts at 0. Its
                        ' cost centres are always dimensions 1 to 5.
                        If dInput_Taxval > 0 Then
                            ' The same choice as JPJSUMMONS: with column 15 at -5 and column 6 at
                            ' 25, the price is 25.
                            dLineAmount = dInput_Taxval
                        ElseIf dEservice_Amt > 0 Then
                            dLineAmount = dEservice_Amt
                        End If
                        ' The JPN agency line follows the usual fill-or-append rule.
                        If iCount > 1 Then
                            oARInvoice.Lines.Add()
                        End If

                        ' The key searched first is "AGENCY_AMOUNT-JPN", then the generic
                        ' AGENCY_AMOUNT row.
                        dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & sItemRem.ToUpper & "'"
                        If dtItemCode.DefaultView.Count = 0 Then
                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("No itemcode in item mapping table for " & sItemRem, sFuncName)
                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Getting item code for eservice_amount", sFuncName)
                            dtItemCode.DefaultView.RowFilter = Nothing
                            dtItemCode.DefaultView.RowFilter = "RevCostCode = 'AGENCY_AMOUNT'"
                            If dtItemCode.DefaultView.Count = 0 Then
                                sErrDesc = "ItemCode ::''agency_amount'' provided does not exist in SAP(Mapping Table)."
                                WriteToLogFile(sErrDesc, sFuncName)
                                Throw New ArgumentException(sErrDesc)
                            Else
                                sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                            End If
                        Else
                            sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                        End If
                        dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                        If dtVatGroup.DefaultView.Count = 0 Then
                            sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                            WriteToLogFile(sErrDesc, sFuncName)
                            Throw New ArgumentException(sErrDesc)
                        End If
                        sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting Item for Amount Column, JPJ and JPN", sFuncName)
                        oARInvoice.Lines.ItemCode = sItemCode

                        oARInvoice.Lines.Quantity = 1
                        ' With column 15 at -5 and column 6 empty, dLineAmount is still 0 from its
                        ' declaration, so the line posts at 0.
                        oARInvoice.Lines.UnitPrice = dLineAmount

                        If UCase(sPaymentType) = "PENALTY" Then
                            If sCompCode = "SELLEBEX" Then
                                oARInvoice.Lines.AccountCode = "41010221"
                            ElseIf sCompCode = "EGSB" Then
                                oARInvoice.Lines.AccountCode = "41010318"
                            End If
                        End If
                        If sItemRem <> "" Then
                            oARInvoice.Lines.VatGroup = sItemRem
                        End If
                        ' JPN lines take dimensions 1 to 5 from sCostCenter through sCostCenter5,
                        ' and sBookingCostCenter is never used here.
                        If sCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = sCostCenter
                        End If

                        If sCostCenter2 <> String.Empty Then
                            oARInvoice.Lines.CostingCode2 = sCostCenter2
                        End If

                        If sCostCenter3 <> String.Empty Then
                            oARInvoice.Lines.CostingCode3 = sCostCenter3
                        End If

                        If sCostCenter4 <> String.Empty Then
                            oARInvoice.Lines.CostingCode4 = sCostCenter4
                        End If

                        If sCostCenter5 <> String.Empty Then
                            oARInvoice.Lines.CostingCode5 = sCostCenter5
                        End If
                        ' This counts the JPN agency line.
                        iCount = iCount + 1

                    Else
                        ' Every other combination posts column 15 as given, including JPJ rows
                        ' with a service type not handled above.
                        If iCount > 1 Then
                            ' Rows of any agency other than the three JPJ cases reach this branch.
                            oARInvoice.Lines.Add()
                        End If
                        ' For a non-JPJ row with service type CDL, the key searched first is
                        ' "AGENCY_AMOUNT-CDL".
                        dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & sItemRem.ToUpper & "'"
                        If dtItemCode.DefaultView.Count = 0 Then
                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("No itemcode in item mapping table for " & sItemRem, sFuncName)
                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Getting item code for eservice_amount", sFuncName)
                            dtItemCode.DefaultView.RowFilter = Nothing
                            dtItemCode.DefaultView.RowFilter = "RevCostCode = 'AGENCY_AMOUNT'"
                            If dtItemCode.DefaultView.Count = 0 Then
                                sErrDesc = "ItemCode ::''agency_amount'' provided does not exist in SAP(Mapping Table)."
                                WriteToLogFile(sErrDesc, sFuncName)
                                Throw New ArgumentException(sErrDesc)
                            Else
                                sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                            End If
                        Else
                            sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                        End If
                        dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                        If dtVatGroup.DefaultView.Count = 0 Then
                            sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                            WriteToLogFile(sErrDesc, sFuncName)
                            Throw New ArgumentException(sErrDesc)
                        End If
                        sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting Item for Amount Column Not JPJ", sFuncName)
                        oARInvoice.Lines.ItemCode = sItemCode

                        oARInvoice.Lines.Quantity = 1
                        ' Unlike the JPJ branches, the price is converted again from the column
                        ' text rather than taken from dInput_Taxval.
                        oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(15).ToString().Trim()

                        If UCase(sPaymentType) = "PENALTY" Then
                            If sCompCode = "SELLEBEX" Then
                                oARInvoice.Lines.AccountCode = "41010221"
                            ElseIf sCompCode = "EGSB" Then
                                oARInvoice.Lines.AccountCode = "41010318"
                            End If
                        End If
                        If sItemRem <> "" Then
                            oARInvoice.Lines.VatGroup = sItemRem
                        End If
                        ' LDL is in the list, but JPJ LDL rows were handled above, so only LDL
                        ' rows from other agencies reach this test.
                        If sServiceType.ToUpper() = "CDL" Or sServiceType.ToUpper() = "LDL" Or sServiceType.ToUpper() = "RTX" Or sServiceType.ToUpper() = "ETMS" Or sServiceType.ToUpper() = "STMS" Or sServiceType.ToUpper() = "JPJSUMMONS" Then
                            If p_oCompDef.sBookingCostCenter <> String.Empty Then
                                oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                            End If
                        Else
                            If sCostCenter <> String.Empty Then
                                oARInvoice.Lines.CostingCode = sCostCenter
                            End If

                            If sCostCenter2 <> String.Empty Then
                                oARInvoice.Lines.CostingCode2 = sCostCenter2
                            End If

                            If sCostCenter3 <> String.Empty Then
                                oARInvoice.Lines.CostingCode3 = sCostCenter3
                            End If

                            If sCostCenter4 <> String.Empty Then
                                oARInvoice.Lines.CostingCode4 = sCostCenter4
                            End If

                            If sCostCenter5 <> String.Empty Then
                                oARInvoice.Lines.CostingCode5 = sCostCenter5
                            End If
                        End If
                        ' This counts the line from the last branch of the column 15 block.
                        iCount = iCount + 1

                    End If

                End If
            End If

            'Line for delamount
            If oDv.Item(iLine).Item(16).ToString() <> String.Empty Then
                ' Amount from column 16 first looks up "DELAMOUNT-<service type>" and falls back
                ' to DELAMOUNT.
                If oDv.Item(iLine).Item(16).ToString().Trim() <> 0 Or sServiceType.ToUpper() = "PDRMER" Then
                    ' Column 16 follows the same zero rule as the other amount columns.
                    bIsDocCreate = True
                    If iCount > 1 Then
                        oARInvoice.Lines.Add()
                    End If
                    ' For service type "ldl", the key searched first is "DELAMOUNT-LDL" once
                    ' upper-cased.
                    sItemRem = "delamount" & "-" & sServiceType
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing data for DELAMOUNT ", sFuncName)
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting Item for " & sItemRem, sFuncName)
                    dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & sItemRem.ToUpper & "'"
                    If dtItemCode.DefaultView.Count = 0 Then
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("No itemcode in item mapping table for " & sItemRem, sFuncName)
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Getting item code for delamount", sFuncName)
                        dtItemCode.DefaultView.RowFilter = Nothing
                        dtItemCode.DefaultView.RowFilter = "RevCostCode = 'DELAMOUNT'"
                        If dtItemCode.DefaultView.Count = 0 Then
                            sErrDesc = "ItemCode ::''delamount'' provided does not exist in SAP(Mapping Table)."
                            WriteToLogFile(sErrDesc, sFuncName)
                            Throw New ArgumentException(sErrDesc)
                        Else
                            sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                        End If
                    Else
                        sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                    End If
                    ' The item found through either key must also have a dtVatGroup row.
                    dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                    If dtVatGroup.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    End If
                    sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting Item for DELAMOUNT", sFuncName)
                    oARInvoice.Lines.ItemCode = sItemCode

                    oARInvoice.Lines.Quantity = 1
                    ' The price is the text of column 16 converted to a number.
                    oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(16).ToString().Trim()
                    If UCase(sPaymentType) = "PENALTY" Then
                        If sCompCode = "SELLEBEX" Then
                            oARInvoice.Lines.AccountCode = "41010221"
                        ElseIf sCompCode = "EGSB" Then
                            oARInvoice.Lines.AccountCode = "41010318"
                        End If
                    End If
                    If sItemRem <> "" Then
                        oARInvoice.Lines.VatGroup = sItemRem
                    End If

                    If sServiceType.ToUpper() = "CDL" Or sServiceType.ToUpper() = "LDL" Or sServiceType.ToUpper() = "RTX" Or sServiceType.ToUpper() = "ETMS" Or sServiceType.ToUpper() = "STMS" Or sServiceType.ToUpper() = "JPJSUMMONS" Then
                        If p_oCompDef.sBookingCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                        End If
                    Else
                        If sCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = sCostCenter
                        End If

                        If sCostCenter2 <> String.Empty Then
                            oARInvoice.Lines.CostingCode2 = sCostCenter2
                        End If

                        If sCostCenter3 <> String.Empty Then
                            oARInvoice.Lines.CostingCode3 = sCostCenter3
                        End If

                        If sCostCenter4 <> String.Empty Then
                            oARInvoice.Lines.CostingCode4 = sCostCenter4
                        End If

                        If sCostCenter5 <> String.Empty Then
                            oARInvoice.Lines.CostingCode5 = sCostCenter5
                        End If
                    End If
                    ' This counts the column 16 line.
                    iCount = iCount + 1
                End If
            End If

            'Line for levifee_amount
            If oDv.Item(iLine).Item(17).ToString() <> String.Empty Then
                ' Column 17 follows the same zero rule as the other amount columns, and PDRMER
                ' rows post even at zero.
                If oDv.Item(iLine).Item(17).ToString().Trim() <> 0 Or sServiceType.ToUpper() = "PDRMER" Then
                    bIsDocCreate = True
                    ' The key is built before the IMMI branch, so both branches search for it in
                    ' the same way.
                    sItemRem = "levifee_amount" & "-" & sServiceType
                    ' IMMI is compared as written, without ToUpper, unlike the JPJ checks. Both
                    ' branches build the same line and differ only in their log text.
                    If sAgency = "IMMI" Then
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("PRocessing data for LEVIFEE Amount and IMMI Agency", sFuncName)
                        If iCount > 1 Then
                            ' In the IMMI branch the levy line follows the usual fill-or-append
                            ' rule.
                            oARInvoice.Lines.Add()
                        End If
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting Item for " & sItemRem, sFuncName)
                        ' For service type "fw", the key searched first is "LEVIFEE_AMOUNT-FW",
                        ' then LEVIFEE_AMOUNT.
                        dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & sItemRem.ToUpper & "'"
                        If dtItemCode.DefaultView.Count = 0 Then
                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("No itemcode in item mapping table for " & sItemRem, sFuncName)
                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Getting item code for levifee_amount", sFuncName)
                            dtItemCode.DefaultView.RowFilter = Nothing
                            dtItemCode.DefaultView.RowFilter = "RevCostCode = 'LEVIFEE_AMOUNT'"
                            If dtItemCode.DefaultView.Count = 0 Then
                                sErrDesc = "ItemCode ::''levifee_amount'' provided does not exist in SAP(Mapping Table)."
                                WriteToLogFile(sErrDesc, sFuncName)
                                Throw New ArgumentException(sErrDesc)
                            Else
                                sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                            End If
                        Else
                            sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                        End If
                        dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                        If dtVatGroup.DefaultView.Count = 0 Then
                            sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                            WriteToLogFile(sErrDesc, sFuncName)
                            Throw New ArgumentException(sErrDesc)
                        End If
                        sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting data for LEVIFEE Amount and IMMI", sFuncName)
                        oARInvoice.Lines.ItemCode = sItemCode

                        oARInvoice.Lines.Quantity = 1
                        ' The price is the text of column 17 converted to a number.
                        oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(17).ToString().Trim()

                        If UCase(sPaymentType) = "PENALTY" Then
                            If sCompCode = "SELLEBEX" Then
                                oARInvoice.Lines.AccountCode = "41010221"
                            ElseIf sCompCode = "EGSB" Then
                                oARInvoice.Lines.AccountCode = "41010318"
                            End If
                        End If
                        If sItemRem <> "" Then
                            oARInvoice.Lines.VatGroup = sItemRem
                        End If
                        ' The same booking-only list decides the dimensions of the IMMI levy line.
                        If sServiceType.ToUpper() = "CDL" Or sServiceType.ToUpper() = "LDL" Or sServiceType.ToUpper() = "RTX" Or sServiceType.ToUpper() = "ETMS" Or sServiceType.ToUpper() = "STMS" Or sServiceType.ToUpper() = "JPJSUMMONS" Then
                            If p_oCompDef.sBookingCostCenter <> String.Empty Then
                                oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                            End If
                        Else
                            If sCostCenter <> String.Empty Then
                                oARInvoice.Lines.CostingCode = sCostCenter
                            End If

                            If sCostCenter2 <> String.Empty Then
                                oARInvoice.Lines.CostingCode2 = sCostCenter2
                            End If

                            If sCostCenter3 <> String.Empty Then
                                oARInvoice.Lines.CostingCode3 = sCostCenter3
                            End If

                            If sCostCenter4 <> String.Empty Then
                                oARInvoice.Lines.CostingCode4 = sCostCenter4
                            End If

                            If sCostCenter5 <> String.Empty Then
                                oARInvoice.Lines.CostingCode5 = sCostCenter5
                            End If
                        End If
                        ' This counts the IMMI levy line.
                        iCount = iCount + 1
                    Else
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing data for LEVIFEE Amount", sFuncName)
                        If iCount > 1 Then
                            ' The non-IMMI branch builds the levy line the same way, including
                            ' agency "immi" in lower case.
                            oARInvoice.Lines.Add()
                        End If

                        ' The key was built before the branch and has not changed since.
                        dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & sItemRem.ToUpper & "'"
                        If dtItemCode.DefaultView.Count = 0 Then
                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("No itemcode in item mapping table for " & sItemRem, sFuncName)
                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Getting item code for levifee_amount", sFuncName)
                            dtItemCode.DefaultView.RowFilter = Nothing
                            dtItemCode.DefaultView.RowFilter = "RevCostCode = 'LEVIFEE_AMOUNT'"
                            If dtItemCode.DefaultView.Count = 0 Then
                                sErrDesc = "ItemCode ::''levifee_amount'' provided does not exist in SAP(Mapping Table)."
                                WriteToLogFile(sErrDesc, sFuncName)
                                Throw New ArgumentException(sErrDesc)
                            Else
                                sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                            End If
                        Else
                            sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                        End If
                        dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                        If dtVatGroup.DefaultView.Count = 0 Then
                            sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."

                            WriteToLogFile(sErrDesc, sFuncName)
                            Throw New ArgumentException(sErrDesc)
                        End If
                        sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting data for LEVIFEE Amount", sFuncName)
                        oARInvoice.Lines.ItemCode = sItemCode

                        oARInvoice.Lines.Quantity = 1
                        ' The price is the text of column 17 converted to a number, identical to
                        ' the IMMI branch.
                        oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(17).ToString().Trim()

                        If UCase(sPaymentType) = "PENALTY" Then
                            If sCompCode = "SELLEBEX" Then
                                oARInvoice.Lines.AccountCode = "41010221"
                            ElseIf sCompCode = "EGSB" Then
                                oARInvoice.Lines.AccountCode = "41010318"
                            End If
                        End If
                        If sItemRem <> "" Then
                            oARInvoice.Lines.VatGroup = sItemRem
                        End If
                        If sServiceType.ToUpper() = "CDL" Or sServiceType.ToUpper() = "LDL" Or sServiceType.ToUpper() = "RTX" Or sServiceType.ToUpper() = "ETMS" Or sServiceType.ToUpper() = "STMS" Or sServiceType.ToUpper() = "JPJSUMMONS" Then
                            If p_oCompDef.sBookingCostCenter <> String.Empty Then
                                oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                            End If
                        Else
                            If sCostCenter <> String.Empty Then
                                oARInvoice.Lines.CostingCode = sCostCenter
                            End If

                            If sCostCenter2 <> String.Empty Then
                                oARInvoice.Lines.CostingCode2 = sCostCenter2
                            End If

                            If sCostCenter3 <> String.Empty Then
                                oARInvoice.Lines.CostingCode3 = sCostCenter3
                            End If

                            If sCostCenter4 <> String.Empty Then
                                oARInvoice.Lines.CostingCode4 = sCostCenter4
                            End If

                            If sCostCenter5 <> String.Empty Then
                                oARInvoice.Lines.CostingCode5 = sCostCenter5
                            End If
                        End If
                        ' This counts the levy line of the non-IMMI branch.
                        iCount = iCount + 1
                    End If
                End If
            End If

            'Line for deliveryfee_amount
            If oDv.Item(iLine).Item(18).ToString() <> String.Empty Then
                ' Amount from column 18 uses the fixed key DELIVERYFEE with no per-service-type
                ' variant.
                If oDv.Item(iLine).Item(18).ToString().Trim() <> 0 Or sServiceType.ToUpper() = "PDRMER" Then
                    ' Column 18 follows the same zero rule as the other amount columns.
                    bIsDocCreate = True
                    If iCount > 1 Then
                        oARInvoice.Lines.Add()
                    End If
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing Data for DELIVERYFEE", sFuncName)
                    ' DELIVERYFEE applies to every service type, and its absence fails the row
                    ' with the deliveryfee message.
                    dtItemCode.DefaultView.RowFilter = "RevCostCode = 'DELIVERYFEE'"
                    If dtItemCode.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode ::''deliveryfee'' provided does not exist in SAP(Mapping Table)."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    Else
                        sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                    End If
                    dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                    If dtVatGroup.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    End If
                    sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting data for DELIVERYFEE", sFuncName)
                    oARInvoice.Lines.ItemCode = sItemCode

                    oARInvoice.Lines.Quantity = 1
                    ' The price is the text of column 18 converted to a number.
                    oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(18).ToString().Trim()
                    If UCase(sPaymentType) = "PENALTY" Then
                        If sCompCode = "SELLEBEX" Then
                            oARInvoice.Lines.AccountCode = "41010221"
                        ElseIf sCompCode = "EGSB" Then
                            oARInvoice.Lines.AccountCode = "41010318"
                        End If
                    End If
                    If sItemRem <> "" Then
                        oARInvoice.Lines.VatGroup = sItemRem
                    End If

                    If sServiceType.ToUpper() = "CDL" Or sServiceType.ToUpper() = "LDL" Or sServiceType.ToUpper() = "RTX" Or sServiceType.ToUpper() = "ETMS" Or sServiceType.ToUpper() = "STMS" Or sServiceType.ToUpper() = "JPJSUMMONS" Then
                        If p_oCompDef.sBookingCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                        End If
                    Else
                        If sCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = sCostCenter
                        End If

                        If sCostCenter2 <> String.Empty Then
                            oARInvoice.Lines.CostingCode2 = sCostCenter2
                        End If

                        If sCostCenter3 <> String.Empty Then
                            oARInvoice.Lines.CostingCode3 = sCostCenter3
                        End If

                        If sCostCenter4 <> String.Empty Then
                            oARInvoice.Lines.CostingCode4 = sCostCenter4
                        End If

                        If sCostCenter5 <> String.Empty Then
                            oARInvoice.Lines.CostingCode5 = sCostCenter5
                        End If
                    End If
                    ' This counts the column 18 line.
                    iCount = iCount + 1
                End If
            End If

            'Line for processfee
            If oDv.Item(iLine).Item(19).ToString() <> String.Empty Then
                ' Amount from column 19 first looks up "PROCESSFEE-<service type>" and falls back
                ' to PROCESSFEE.
                If oDv.Item(iLine).Item(19).ToString().Trim() <> 0 Or sServiceType.ToUpper() = "PDRMER" Then
                    ' Column 19 follows the same zero rule as the other amount columns.
                    bIsDocCreate = True
                    If iCount > 1 Then
                        oARInvoice.Lines.Add()
                    End If
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Pocessing data for PROCESSFEE", sFuncName)

                    ' For service type "cdl", the key searched first is "PROCESSFEE-CDL", then
                    ' PROCESSFEE.
                    sItemRem = "processfee" & "-" & sServiceType
                    dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & sItemRem.ToUpper & "'"
                    If dtItemCode.DefaultView.Count = 0 Then
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("No itemcode in item mapping table for " & sItemRem, sFuncName)
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Getting item code for levifee_amount", sFuncName)
                        dtItemCode.DefaultView.RowFilter = Nothing
                        dtItemCode.DefaultView.RowFilter = "RevCostCode = 'PROCESSFEE'"
                        If dtItemCode.DefaultView.Count = 0 Then
                            sErrDesc = "ItemCode ::''processfee'' provided does not exist in SAP(Mapping Table)."
                            WriteToLogFile(sErrDesc, sFuncName)
                            Throw New ArgumentException(sErrDesc)
                        Else
                            sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                        End If
                    Else
                        sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                    End If
                    dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                    If dtVatGroup.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    End If
                    sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting data for PROCESSFEE", sFuncName)
                    oARInvoice.Lines.ItemCode = sItemCode

                    oARInvoice.Lines.Quantity = 1
                    ' The price is the text of column 19 converted to a number.
                    oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(19).ToString().Trim()
                    If UCase(sPaymentType) = "PENALTY" Then
                        If sCompCode = "SELLEBEX" Then
                            oARInvoice.Lines.AccountCode = "41010221"
                        ElseIf sCompCode = "EGSB" Then
                            oARInvoice.Lines.AccountCode = "41010318"
                        End If
                    End If
                    If sItemRem <> "" Then
                        oARInvoice.Lines.VatGroup = sItemRem
                    End If
                    If sServiceType.ToUpper() = "CDL" Or sServiceType.ToUpper() = "LDL" Or sServiceType.ToUpper() = "RTX" Or sServiceType.ToUpper() = "ETMS" Or sServiceType.ToUpper() = "STMS" Or sServiceType.ToUpper() = "JPJSUMMONS" Then
                        If p_oCompDef.sBookingCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                        End If
                    Else
                        If sCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = sCostCenter
                        End If

                        If sCostCenter2 <> String.Empty Then
                            oARInvoice.Lines.CostingCode2 = sCostCenter2
                        End If

                        If sCostCenter3 <> String.Empty Then
                            oARInvoice.Lines.CostingCode3 = sCostCenter3
                        End If

                        If sCostCenter4 <> String.Empty Then
                            oARInvoice.Lines.CostingCode4 = sCostCenter4
                        End If

                        If sCostCenter5 <> String.Empty Then
                            oARInvoice.Lines.CostingCode5 = sCostCenter5
                        End If
                    End If
                    ' This counts the column 19 line.
                    iCount = iCount + 1
                End If
            End If

            'Line for passfee
            If oDv.Item(iLine).Item(20).ToString() <> String.Empty Then
                ' Amount from column 20 first looks up "PASSFEE-<service type>" and falls back to
                ' PASSFEE.
                If oDv.Item(iLine).Item(20).ToString().Trim() <> 0 Or sServiceType.ToUpper() = "PDRMER" Then
                    ' Column 20 follows the same zero rule as the other amount columns.
                    bIsDocCreate = True
                    If iCount > 1 Then
                        oARInvoice.Lines.Add()
                    End If
                    ' For service type "ldl", the key searched first is "PASSFEE-LDL", then
                    ' PASSFEE.
                    sItemRem = "passfee" & "-" & sServiceType
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing data for PASSFFEE", sFuncName)
                    dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & sItemRem.ToUpper & "'"
                    If dtItemCode.DefaultView.Count = 0 Then
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("No itemcode in item mapping table for " & sItemRem, sFuncName)
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Getting item code for passfee", sFuncName)
                        dtItemCode.DefaultView.RowFilter = Nothing
                        dtItemCode.DefaultView.RowFilter = "RevCostCode = 'PASSFEE'"
                        If dtItemCode.DefaultView.Count = 0 Then
                            sErrDesc = "ItemCode ::''passfee'' provided does not exist in SAP(Mapping Table)."
                            WriteToLogFile(sErrDesc, sFuncName)
                            Throw New ArgumentException(sErrDesc)
                        Else
                            sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                        End If
                    Else
                        sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                    End If
                    dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                    If dtVatGroup.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    End If
                    sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting data for PASSFEE", sFuncName)
                    oARInvoice.Lines.ItemCode = sItemCode
                    oARInvoice.Lines.Quantity = 1
                    ' The price is the text of column 20 converted to a number.
                    oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(20).ToString().Trim()
                    If UCase(sPaymentType) = "PENALTY" Then
                        If sCompCode = "SELLEBEX" Then
                            oARInvoice.Lines.AccountCode = "41010221"
                        ElseIf sCompCode = "EGSB" Then
                            oARInvoice.Lines.AccountCode = "41010318"
                        End If
                    End If
                    If sItemRem <> "" Then
                        oARInvoice.Lines.VatGroup = sItemRem
                    End If
                    If sServiceType.ToUpper() = "CDL" Or sServiceType.ToUpper() = "LDL" Or sServiceType.ToUpper() = "RTX" Or sServiceType.ToUpper() = "ETMS" Or sServiceType.ToUpper() = "STMS" Or sServiceType.ToUpper() = "JPJSUMMONS" Then
                        If p_oCompDef.sBookingCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                        End If
                    Else
                        If sCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = sCostCenter
                        End If

                        If sCostCenter2 <> String.Empty Then
                            oARInvoice.Lines.CostingCode2 = sCostCenter2
                        End If

                        If sCostCenter3 <> String.Empty Then
                            oARInvoice.Lines.CostingCode3 = sCostCenter3
                        End If

                        If sCostCenter4 <> String.Empty Then
                            oARInvoice.Lines.CostingCode4 = sCostCenter4
                        End If

                        If sCostCenter5 <> String.Empty Then
                            oARInvoice.Lines.CostingCode5 = sCostCenter5
                        End If
                    End If
                    ' This counts the column 20 line.
                    iCount = iCount + 1
                End If
            End If

            'Line for visafee
            If oDv.Item(iLine).Item(21).ToString() <> String.Empty Then
                ' Amount from column 21 first looks up "VISAFEE-<service type>" and falls back to
                ' VISAFEE.
                If oDv.Item(iLine).Item(21).ToString().Trim() <> 0 Or sServiceType.ToUpper() = "PDRMER" Then
                    ' Column 21 follows the same zero rule as the other amount columns.
                    bIsDocCreate = True
                    If iCount > 1 Then
                        oARInvoice.Lines.Add()
                    End If
                    ' The service-type key is tried first, and VISAFEE is the fallback whose
                    ' absence fails the row.
                    sItemRem = "visafee" & "-" & sServiceType
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing data for VISAFEE", sFuncName)
                    dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & sItemRem.ToUpper & "'"
                    If dtItemCode.DefaultView.Count = 0 Then
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("No itemcode in item mapping table for " & sItemRem, sFuncName)
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Getting item code for passfee", sFuncName)
                        dtItemCode.DefaultView.RowFilter = Nothing
                        dtItemCode.DefaultView.RowFilter = "RevCostCode = 'VISAFEE'"
                        If dtItemCode.DefaultView.Count = 0 Then
                            sErrDesc = "ItemCode ::''visafee'' provided does not exist in SAP(Mapping Table)."
                            WriteToLogFile(sErrDesc, sFuncName)
                            Throw New ArgumentException(sErrDesc)
                        Else
                            sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                        End If
                    Else
                        sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                    End If
                    dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                    If dtVatGroup.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    End If
                    sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting data for VISAFEE", sFuncName)
                    oARInvoice.Lines.ItemCode = sItemCode

                    oARInvoice.Lines.Quantity = 1
                    ' The price is the text of column 21 converted to a number.
                    oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(21).ToString().Trim()
                    If UCase(sPaymentType) = "PENALTY" Then
                        If sCompCode = "SELLEBEX" Then
                            oARInvoice.Lines.AccountCode = "41010221"
                        ElseIf sCompCode = "EGSB" Then
                            oARInvoice.Lines.AccountCode = "41010318"
                        End If
                    End If
                    If sItemRem <> "" Then
                        oARInvoice.Lines.VatGroup = sItemRem
                    End If
                    If sServiceType.ToUpper() = "CDL" Or sServiceType.ToUpper() = "LDL" Or sServiceType.ToUpper() = "RTX" Or sServiceType.ToUpper() = "ETMS" Or sServiceType.ToUpper() = "STMS" Or sServiceType.ToUpper() = "JPJSUMMONS" Then
                        If p_oCompDef.sBookingCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                        End If
                    Else
                        If sCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = sCostCenter
                        End If

                        If sCostCenter2 <> String.Empty Then
                            oARInvoice.Lines.CostingCode2 = sCostCenter2
                        End If

                        If sCostCenter3 <> String.Empty Then
                            oARInvoice.Lines.CostingCode3 = sCostCenter3
                        End If

                        If sCostCenter4 <> String.Empty Then
                            oARInvoice.Lines.CostingCode4 = sCostCenter4
                        End If

                        If sCostCenter5 <> String.Empty Then
                            oARInvoice.Lines.CostingCode5 = sCostCenter5
                        End If
                    End If
                    ' This counts the column 21 line.
                    iCount = iCount + 1
                End If
            End If

            'Line for fomafee
            If oDv.Item(iLine).Item(22).ToString() <> String.Empty Then
                ' Amount from column 22 uses the fixed key FOMAFEE with no per-service-type
                ' variant.
                If oDv.Item(iLine).Item(22).ToString().Trim() <> 0 Or sServiceType.ToUpper() = "PDRMER" Then
                    ' Column 22 follows the same zero rule as the other amount columns.
                    bIsDocCreate = True
                    If iCount > 1 Then
                        oARInvoice.Lines.Add()
                    End If
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing data for FOMAFEE", sFuncName)
                    ' FOMAFEE is searched directly for every service type, and its absence fails
                    ' the row with the fomafee message.
                    dtItemCode.DefaultView.RowFilter = "RevCostCode = 'FOMAFEE'"
                    If dtItemCode.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode ::''fomafee'' provided does not exist in SAP(Mapping Table)."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    Else
                        sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                    End If
                    dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                    If dtVatGroup.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    End If
                    sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting Item for FOMAFEE", sFuncName)
                    oARInvoice.Lines.ItemCode = sItemCode

                    oARInvoice.Lines.Quantity = 1
                    ' The price is the text of column 22 converted to a number.
                    oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(22).ToString().Trim()
                    If UCase(sPaymentType) = "PENALTY" Then
                        If sCompCode = "SELLEBEX" Then
                            oARInvoice.Lines.AccountCode = "41010221"
                        ElseIf sCompCode = "EGSB" Then
                            oARInvoice.Lines.AccountCode = "41010318"
                        End If
                    End If
                    If sItemRem <> "" Then
                        oARInvoice.Lines.VatGroup = sItemRem
                    End If
                    If sServiceType.ToUpper() = "CDL" Or sServiceType.ToUpper() = "LDL" Or sServiceType.ToUpper() = "RTX" Or sServiceType.ToUpper() = "ETMS" Or sServiceType.ToUpper() = "STMS" Or sServiceType.ToUpper() = "JPJSUMMONS" Then
                        If p_oCompDef.sBookingCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                        End If
                    Else
                        If sCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = sCostCenter
                        End If

                        If sCostCenter2 <> String.Empty Then
                            oARInvoice.Lines.CostingCode2 = sCostCenter2
                        End If

                        If sCostCenter3 <> String.Empty Then
                            oARInvoice.Lines.CostingCode3 = sCostCenter3
                        End If

                        If sCostCenter4 <> String.Empty Then
                            oARInvoice.Lines.CostingCode4 = sCostCenter4
                        End If

                        If sCostCenter5 <> String.Empty Then
                            oARInvoice.Lines.CostingCode5 = sCostCenter5
                        End If
                    End If
                    ' This counts the column 22 line.
                    iCount = iCount + 1
                End If
            End If

            'Line for insfee
            If oDv.Item(iLine).Item(23).ToString() <> String.Empty Then
                ' Amount from column 23 first looks up "INSFEE-<service type>" and falls back to
                ' INSFEE.
                If oDv.Item(iLine).Item(23).ToString().Trim() <> 0 Or sServiceType.ToUpper() = "PDRMER" Then
                    ' Column 23 follows the same zero rule as the other amount columns.
                    bIsDocCreate = True
                    If iCount > 1 Then
                        oARInvoice.Lines.Add()
                    End If
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing data for INSFEE", sFuncName)

                    ' For service type "rtx", the key searched first is "INSFEE-RTX", then INSFEE.
                    sItemRem = "insfee" & "-" & sServiceType
                    dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & sItemRem.ToUpper & "'"
                    If dtItemCode.DefaultView.Count = 0 Then
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("No itemcode for " & sItemRem, sFuncName)
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Getting item code for insfee", sFuncName)
                        dtItemCode.DefaultView.RowFilter = Nothing
                        dtItemCode.DefaultView.RowFilter = "RevCostCode = 'INSFEE'"
                        If dtItemCode.DefaultView.Count = 0 Then
                            sErrDesc = "ItemCode ::''insfee'' provided does not exist in SAP(Mapping Table)."
                            WriteToLogFile(sErrDesc, sFuncName)
                            Throw New ArgumentException(sErrDesc)
                        Else
                            sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                        End If
                    Else
                        sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                    End If
                    dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                    If dtVatGroup.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    End If
                    sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting Item for INSFEE", sFuncName)
                    oARInvoice.Lines.ItemCode = sItemCode

                    oARInvoice.Lines.Quantity = 1
                    ' The price is the text of column 23 converted to a number.
                    oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(23).ToString().Trim()
                    If UCase(sPaymentType) = "PENALTY" Then
                        If sCompCode = "SELLEBEX" Then
                            oARInvoice.Lines.AccountCode = "41010221"
                        ElseIf sCompCode = "EGSB" Then
                            oARInvoice.Lines.AccountCode = "41010318"
                        End If
                    End If
                    If sItemRem <> "" Then
                        oARInvoice.Lines.VatGroup = sItemRem
                    End If
                    If sServiceType.ToUpper() = "CDL" Or sServiceType.ToUpper() = "LDL" Or sServiceType.ToUpper() = "RTX" Or sServiceType.ToUpper() = "ETMS" Or sServiceType.ToUpper() = "STMS" Or sServiceType.ToUpper() = "JPJSUMMONS" Then
                        If p_oCompDef.sBookingCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                        End If
                    Else
                        If sCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = sCostCenter
                        End If

                        If sCostCenter2 <> String.Empty Then
                            oARInvoice.Lines.CostingCode2 = sCostCenter2
                        End If

                        If sCostCenter3 <> String.Empty Then
                            oARInvoice.Lines.CostingCode3 = sCostCenter3
                        End If

                        If sCostCenter4 <> String.Empty Then
                            oARInvoice.Lines.CostingCode4 = sCostCenter4
                        End If

                        If sCostCenter5 <> String.Empty Then
                            oARInvoice.Lines.CostingCode5 = sCostCenter5
                        End If
                    End If
                    ' This counts the column 23 line.
                    iCount = iCount + 1
                End If
            End If

            'Line for FISAMOUNT
            If oDv.Item(iLine).Item(52).ToString().Trim() <> String.Empty Then
                ' The emptiness test for column 52 trims first, so whitespace-only text skips the
                ' line instead of marking the row FAIL. The key is "FIS_AMOUNT-<service type>"
                ' with fallback to FIS_AMOUNT.
                If oDv.Item(iLine).Item(52).ToString().Trim() <> 0 Or sServiceType.ToUpper() = "PDRMER" Then
                    ' Column 52 holding "0.00" adds no line unless the service type is PDRMER.
                    bIsDocCreate = True
                    If iCount > 1 Then
                        oARInvoice.Lines.Add()
                    End If
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing data for fis_amount", sFuncName)

                    ' The service-type key is tried first, then FIS_AMOUNT.
                    sItemRem = "fis_amount" & "-" & sServiceType
                    dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & sItemRem.ToUpper & "'"
                    If dtItemCode.DefaultView.Count = 0 Then
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("No itemcode for " & sItemRem, sFuncName)
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Getting item code for fis_amount", sFuncName)
                        dtItemCode.DefaultView.RowFilter = Nothing
                        dtItemCode.DefaultView.RowFilter = "RevCostCode = 'FIS_AMOUNT'"
                        If dtItemCode.DefaultView.Count = 0 Then
                            sErrDesc = "ItemCode ::''fis_amount'' provided does not exist in SAP(Mapping Table)."
                            WriteToLogFile(sErrDesc, sFuncName)
                            Throw New ArgumentException(sErrDesc)
                        Else
                            sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                        End If
                    Else
                        sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                    End If
                    dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                    If dtVatGroup.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    End If
                    sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting Item for FISAMOUNT ", sFuncName)
                    oARInvoice.Lines.ItemCode = sItemCode

                    oARInvoice.Lines.Quantity = 1
                    ' The price is the trimmed text of column 52 converted to a number.
                    oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(52).ToString().Trim()
                    If UCase(sPaymentType) = "PENALTY" Then
                        If sCompCode = "SELLEBEX" Then
                            oARInvoice.Lines.AccountCode = "41010221"
                        ElseIf sCompCode = "EGSB" Then
                            oARInvoice.Lines.AccountCode = "41010318"
                        End If
                    End If
                    If sItemRem <> "" Then
                        oARInvoice.Lines.VatGroup = sItemRem
                    End If
                    If sServiceType.ToUpper() = "CDL" Or sServiceType.ToUpper() = "LDL" Or sServiceType.ToUpper() = "RTX" Or sServiceType.ToUpper() = "ETMS" Or sServiceType.ToUpper() = "STMS" Or sServiceType.ToUpper() = "JPJSUMMONS" Then
                        If p_oCompDef.sBookingCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = p_oCompDef.sBookingCostCenter
                        End If
                    Else
                        If sCostCenter <> String.Empty Then
                            oARInvoice.Lines.CostingCode = sCostCenter
                        End If

                        If sCostCenter2 <> String.Empty Then
                            oARInvoice.Lines.CostingCode2 = sCostCenter2
                        End If

                        If sCostCenter3 <> String.Empty Then
                            oARInvoice.Lines.CostingCode3 = sCostCenter3
                        End If

                        If sCostCenter4 <> String.Empty Then
                            oARInvoice.Lines.CostingCode4 = sCostCenter4
                        End If

                        If sCostCenter5 <> String.Empty Then
                            oARInvoice.Lines.CostingCode5 = sCostCenter5
                        End If
                    End If

                    ' This counts the column 52 line before the photo block.
                    iCount = iCount + 1
                End If

            End If
            ''Photo Amount mapping
            If oDv.Item(iLine).Item(53).ToString().Trim() <> String.Empty Then
                ' Like column 52, column 53 is trimmed before the emptiness test. The key is
                ' "PHOTO_AMOUNT-<service type>" with fallback to PHOTO_AMOUNT.
                If oDv.Item(iLine).Item(53).ToString().Trim() <> 0 Or sServiceType.ToUpper() = "PDRMER" Then
                    ' Column 53 follows the same zero rule as column 52.
                    bIsDocCreate = True
                    If iCount > 1 Then
                        oARInvoice.Lines.Add()
                    End If
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing data for PHOTO_AMOUNT", sFuncName)
                    ' For service type "cdl", the key searched first is "PHOTO_AMOUNT-CDL", then
                    ' PHOTO_AMOUNT.
                    sItemRem = "photo_amount" & "-" & sServiceType
                    dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & sItemRem.ToUpper & "'"
                    If dtItemCode.DefaultView.Count = 0 Then
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("No itemcode for " & sItemRem, sFuncName)
                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Getting item code for comptest_amount", sFuncName)
                        dtItemCode.DefaultView.RowFilter = Nothing
                        dtItemCode.DefaultView.RowFilter = "RevCostCode = 'PHOTO_AMOUNT'"
                        If dtItemCode.DefaultView.Count = 0 Then
                            sErrDesc = "ItemCode ::''photo_amount'' provided does not exist in SAP(Mapping Table)."
                            WriteToLogFile(sErrDesc, sFuncName)
                            Throw New ArgumentException(sErrDesc)
                        Else
                            sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                        End If
                    Else
                        sItemCode = dtItemCode.DefaultView(0).Item(0).ToString().Trim()
                    End If
                    dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode & "'"
                    If dtVatGroup.DefaultView.Count = 0 Then
                        sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                        WriteToLogFile(sErrDesc, sFuncName)
                        Throw New ArgumentException(sErrDesc)
                    End If
                    sItemRem = dtVatGroup.DefaultView(0).Item(1).ToString.Trim
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Inserting Item for PHOTO_AMOUNT", sFuncName)
                    oARInvoice.Lines.ItemCode = sItemCode

                    oARInvoice.Lines.Quantity = 1
                    ' The price is the trimmed text of column 53 converted to a number.
                    oARInvoice.Lines.UnitPrice = oDv.Item(iLine).Item(53).ToString().Trim()
                    If UCase(sPaymentType) = "PENALTY" Then
                        If sCompCode = "SELLEBEX" Then
                            oARInvoice.Lines.AccountCode = "41010221"
                        ElseIf sCompCode = "EGSB" Then
                            oARInvoice.Lines.AccountCode = "41010318"
                        End If
                    End If
                    If sItemRem <> "" Then
                        oARInvoice.Lines.VatGroup = sItemRem
                    End If

                    ' As with the column 13 line, photo lines always take dimensions 1 to 5,
                    ' whatever the service type.
                    If sCostCenter <> String.Empty Then
                        ' Dimension 1 comes from sCostCenter even for booking-only service types,
                        ' and sBookingCostCenter is never read here.
                        oARInvoice.Lines.CostingCode = sCostCenter
                    End If

                    If sCostCenter2 <> String.Empty Then
                        oARInvoice.Lines.CostingCode2 = sCostCenter2
                    End If

                    If sCostCenter3 <> String.Empty Then
                        oARInvoice.Lines.CostingCode3 = sCostCenter3
                    End If

                    If sCostCenter4 <> String.Empty Then
                        oARInvoice.Lines.CostingCode4 = sCostCenter4
                    End If

                    If sCostCenter5 <> String.Empty Then
                        oARInvoice.Lines.CostingCode5 = sCostCenter5
                    End If
                    ' This counts the photo line. It is the last block, so no later line depends
                    ' on this count.
                    iCount = iCount + 1
                End If
            End If

            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Line Added " & bIsDocCreate, sFuncName)
            ' Every block that fills a line sets bIsDocCreate. When none did, no document is
            ' added, the source row keeps its previous status, and the function still returns
            ' RTN_SUCCESS.
            If bIsDocCreate = True Then
                ' From here the company database is touched for the first time.
                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Adding A/R Invoice Document", sFuncName)
                ' Nothing is written to the company database before this call. Any exception
                ' raised while building lines therefore leaves no partial invoice, and the whole
                ' row is marked FAIL.
                lRetCode = oARInvoice.Add()

                ' A nonzero code means the DI API refused the document. None of its lines were
                ' stored, and the row goes to the FAIL path.
                If lRetCode <> 0 Then
                    ' The description is read straight after the failed Add, so it belongs to this
                    ' attempt.
                    sErrDesc = p_oCompany.GetLastErrorDescription
                    ' Quotes are replaced because this message ends up inside a quoted literal of
                    ' the FAIL update in the catch block.
                    sErrDesc = sErrDesc.Replace("'", " ")
                    Console.WriteLine("Error while adding A/R invoice document/ " & sErrDesc)
                    ' The function name is appended after the console output, so only the stored
                    ' and logged message carries it.
                    sErrDesc = sErrDesc & " in funct. " & sFuncName
                    ' The catch block receives this text through ex.Message, and it ends up in the
                    ' FAIL update.
                    Throw New ArgumentException(sErrDesc)
                Else
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("A/R invoice created successfully", sFuncName)
                    ' GetNewObjectKey returns the key as text, and the text is converted
                    ' implicitly to Integer here.
                    iDocEntry = p_oCompany.GetNewObjectKey()
                    ' The source row is stamped with DocNum, which is a different number from
                    ' DocEntry. When the lookup returns no row, iDocNum stays 0 and 0 is written.
                    sSql = "SELECT ""DocNum"" FROM ""OINV"" WHERE ""DocEntry"" = '" & iDocEntry & "'"
                    ' A fresh recordset is fetched because the one from the tax code check was
                    ' released.
                    oRs = p_oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    oRs.DoQuery(sSql)
                    If oRs.RecordCount > 0 Then
                        ' DocNum is converted implicitly to Integer from the first matching
                        ' record.
                        iDocNum = oRs.Fields.Item("DocNum").Value
                    End If
                    ' The recordset is released before the status update, whatever the lookup
                    ' found.
                    If System.Runtime.InteropServices.Marshal.IsComObject(oRs) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                    Console.WriteLine("Document Created successfully :: " & iDocNum)

                    ' The SUCCESS update also clears any error message left by an earlier attempt.
                    ' Quotes in sId are doubled so the value stays inside the SQL literal.
                    sSql = "UPDATE public." & p_oCompDef.sTableLoad & "  SET ""A/R Invoice No"" = '" & iDocNum & "',  SyncDate = NOW(),Status = 'SUCCESS'," & _
                        """Error Message"" = NULL WHERE ID = '" & sId.Replace("'", "''") & "'"

                    ' The update sets the invoice number, the sync time, SUCCESS and a null error
                    ' message in one statement.
                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Executing SQL " & sSql, sFuncName)
                    ' If this update fails, the catch block marks the row FAIL with the update's
                    ' error even though the invoice is already posted. In that case RTN_ERROR does
                    ' not mean that no document exists.
                    If ExecuteNonQuery(sSql, sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
                End If
            End If

            ' This is reached both after a successful Add and when no line fired.
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Completed with SUCCESS", sFuncName)
            ' Also reached when no line was built and no document was added.
            CreateARInvoice = RTN_SUCCESS
        Catch ex As Exception
            ' sErrDesc is overwritten with the exception message. For the ArgumentExceptions
            ' raised above this is the same text; for any other exception it is the runtime's
            ' message.
            sErrDesc = ex.Message
            ' The error is logged in every mode, in addition to any earlier log of the same text.
            WriteToLogFile(sErrDesc, sFuncName)

            ' Quotes in the message are dropped rather than escaped before the text goes into the
            ' SQL literal.
            sSql = "UPDATE public." & p_oCompDef.sTableLoad & "  SET Status = 'FAIL', ""Error Message"" = '" & _
             sErrDesc.Replace("'", "") & "',SyncDate = NOW()  WHERE ID = '" & sId.Replace("'", "''") & "'"

            ' The FAIL statement sets the status, the stored error text and the sync time for the
            ' row keyed by sId.
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Executing SQL " & sSql, sFuncName)
            ' When the FAIL update also fails, the exception leaves the function with that
            ' update's message, and the row keeps its previous status.
            If ExecuteNonQuery(sSql, sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)

            ' This runs only when the FAIL update itself succeeded.
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Completed with ERROR", sFuncName)
            ' The caller sees RTN_ERROR, with sErrDesc holding the exception message, or the FAIL
            ' update's message if that update also failed.
            CreateARInvoice = RTN_ERROR
        Finally
            ' The release runs on every exit, including when the catch block rethrows, and frees
            ' the invoice object whether or not Add ran.
            If oARInvoice IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(oARInvoice) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oARInvoice)
        End Try
    End Function

End Module
