Partial Module modProcess

#Region "Function for Create BP"
    ''' <summary>
    ''' Makes sure a business partner with code sBPCode exists. An existing partner of any card type
    ''' is left untouched and counts as success; otherwise a new supplier is added with the code
    ''' upper-cased and sBPName as its name. Returns RTN_SUCCESS or RTN_ERROR, and on error sErrDesc
    ''' holds the DI API message or the exception text. sBPName is not changed here.
    ''' </summary>
    Public Function CreateBP(ByVal sBPCode As String, ByRef sBPName As String, ByRef sErrDesc As String) As Long
        Dim sFuncName As String = "CreateBP()"
        Dim oBP As SAPbobsCOM.BusinessPartners = Nothing
        Dim lRetcode As Long
        Dim sSql As String = String.Empty
        Dim iErr As Long
        Dim sCardName As String = String.Empty

        Try
            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Starting Function", sFuncName)

            oBP = p_oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)

            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Customer Code : " & sBPCode & ". Customer Name : " & sBPName, sFuncName)

            ' GetByKey returns False when no business partner has this code, so only then is a new
            ' one built; a customer already holding the code is accepted as it is.
            If Not oBP.GetByKey(sBPCode) Then
                If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("BP not exist in SAP", sFuncName)

                ' The lookup above uses sBPCode as passed, while the new record gets it
                ' upper-cased, so a code "abc" is searched as "abc" and added as "ABC".
                oBP.CardCode = sBPCode.ToUpper
                oBP.CardName = sBPName
                oBP.CardType = SAPbobsCOM.BoCardTypes.cSupplier
                If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Adding BP.", sFuncName)

                lRetcode = oBP.Add()

                ' Add returns 0 on success; any other value is a DI API error code, and
                ' GetLastError puts its description into sErrDesc before the throw hands it to the
                ' Catch block.
                If lRetcode <> 0 Then
                    p_oCompany.GetLastError(iErr, sErrDesc)

                    If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Adding BP failed.", sFuncName)
                    Throw New ArgumentException(sErrDesc)

                Else
                    ' GetNewObjectCode writes the new card code into sBPCode, which is a ByVal
                    ' parameter, so the value stays local to this call.
                    p_oCompany.GetNewObjectCode(sBPCode)

                    If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Completed with SUCCESS.", sFuncName)

                End If
            End If

            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Completed with SUCCESS.", sFuncName)

            CreateBP = RTN_SUCCESS


        Catch ex As Exception
            ' Every failure, from the DI API or otherwise, ends here: the message is logged and
            ' the function returns RTN_ERROR instead of throwing.
            sErrDesc = ex.Message
            Call WriteToLogFile(sErrDesc, sFuncName)
            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile("Function completed with ERROR:" & sErrDesc, sFuncName)
            CreateBP = RTN_ERROR
        Finally
            ' The business partner is a COM object, so it is released explicitly whether or not
            ' the add succeeded.
            If oBP IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(oBP) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oBP)
            oBP = Nothing
        End Try
    End Function

#End Region

#Region "Function for Create Credit Note"

    ''' <summary>
    ''' Creates the A/P credit note for the staging row at oDv(iLine), copying header user fields
    ''' and every line from the A/P invoice whose DocNum is the row's "A/P Invoice No2" and whose
    ''' U_PASSPORTNO matches the row's passportno. Column 0 is the row ID and column 5 an optional
    ''' document date. On success the staging row gets "Credit Note No" and SUCCESS; on failure it
    ''' gets FAIL and the message, and RTN_ERROR is returned.
    ''' </summary>
    Private Function CreateCreditNote(ByVal oDv As DataView, ByVal iLine As Integer, ByRef sErrDesc As String) As Long
        Dim iLoop As Integer
        Dim sFuncName As String = "CreateCreditNote"
        Dim sHeaderID As String = String.Empty
        Dim iDocEntry As Integer
        Dim oRs As SAPbobsCOM.Recordset = Nothing
        Dim sSQL As String = String.Empty

        Dim sInvNo2 As String = String.Empty
        Dim sPassportNo As String = String.Empty
        Dim oDs As New DataSet
        Dim dDocDate As Date
        Dim oDoc As SAPbobsCOM.Documents = Nothing
        ' iLoop counts the recordset rows copied so far; starting at 1 lets the first row fill the
        ' line the document already has.
        iLoop = 1

        ' Today's date is the fallback when column 5 is empty; a non-empty value that CDate cannot
        ' parse throws and marks the row FAIL.
        dDocDate = Today.Date

        Try
            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Starting Function", sFuncName)

            sHeaderID = oDv(iLine)(0).ToString.Trim
            If oDv(iLine)(5).ToString.Trim <> String.Empty Then dDocDate = CDate(oDv(iLine)(5).ToString.Trim)

            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Processing datas based on id no " & sHeaderID, sFuncName)

            ' The invoice number and passport are re-read from the staging table by ID rather than
            ' taken from the DataView; quotes in the ID are doubled so it stays one SQL literal.
            ' new_passport_no is selected but not read below.
            sSQL = "SELECT ""A/P Invoice No2"",passportno,new_passport_no" & _
                    " FROM public." & p_oCompDef.sTableLoad & _
                    "  WHERE ID = '" & sHeaderID.Replace("'", "''") & "'"

            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Executing SQL into Dataset" & sSQL, sFuncName)

            oDs = GetDataSet(sSQL)

            If oDs.Tables(0).Rows.Count > 0 Then
                sInvNo2 = oDs.Tables(0).Rows(0).Item(0).ToString
                sPassportNo = oDs.Tables(0).Rows(0).Item(1).ToString
            End If
            ' If no staging row matches the ID, both values stay empty, so a missing row also ends
            ' in the passport-mandatory error.
            If sPassportNo = "" Then
                sErrDesc = "Passport number is mandatory.Please check the passport number in table"
                Throw New ArgumentException(sErrDesc)
            End If

            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Creating A/p Credit Memo Object", sFuncName)

            oDoc = p_oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseCreditNotes)


            ' OPCH is the A/P invoice header and PCH1 its lines, so the join yields one record per
            ' invoice line, each repeating the header columns. Matching on both DocNum and
            ' passport means an invoice number paired with a different passport finds nothing.
            sSQL = "SELECT * FROM ""OPCH"" A INNER JOIN ""PCH1"" B ON B.""DocEntry"" = A.""DocEntry"" " & _
                   "WHERE A.""DocNum"" = '" & sInvNo2.Replace("'", "''") & "' AND ""U_PASSPORTNO"" = '" & sPassportNo.Replace("'", "''") & "'"

            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Executing SQL " & sSQL, sFuncName)

            oRs = p_oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oRs.DoQuery(sSQL)

            ' An empty recordset has both BoF and EoF set, so this branch runs only when at least
            ' one invoice line was found.
            If Not (oRs.BoF And oRs.EoF) Then
                oRs.MoveFirst()

                ' Header fields are taken from the first record only; the join repeats the same
                ' invoice header on every record.
                oDoc.CardCode = oRs.Fields.Item("CardCode").Value
                oDoc.NumAtCard = oRs.Fields.Item("NumAtCard").Value
                oDoc.DocDate = dDocDate
                ' Each user-defined field on the credit note takes the value of the same-named
                ' field on the invoice header.
                oDoc.UserFields.Fields.Item("U_MERCHANT_ID").Value = oRs.Fields.Item("U_MERCHANT_ID").Value
                oDoc.UserFields.Fields.Item("U_AE_PAYMENTTYPE").Value = oRs.Fields.Item("U_AE_PAYMENTTYPE").Value
                oDoc.UserFields.Fields.Item("U_SUMMONSID").Value = oRs.Fields.Item("U_SUMMONSID").Value
                oDoc.UserFields.Fields.Item("U_SUMMONTYPE").Value = oRs.Fields.Item("U_SUMMONTYPE").Value
                oDoc.UserFields.Fields.Item("U_OFFENCEDATE").Value = oRs.Fields.Item("U_OFFENCEDATE").Value
                oDoc.UserFields.Fields.Item("U_OFFENDERNAME").Value = oRs.Fields.Item("U_OFFENDERNAME").Value
                oDoc.UserFields.Fields.Item("U_OFFENDERIC").Value = oRs.Fields.Item("U_OFFENDERIC").Value
                oDoc.UserFields.Fields.Item("U_VEHICLENO").Value = oRs.Fields.Item("U_VEHICLENO").Value
                oDoc.UserFields.Fields.Item("U_LAWCODE2").Value = oRs.Fields.Item("U_LAWCODE2").Value
                oDoc.UserFields.Fields.Item("U_LAWCODE3").Value = oRs.Fields.Item("U_LAWCODE3").Value
                oDoc.UserFields.Fields.Item("U_JPJREVCODE").Value = oRs.Fields.Item("U_JPJREVCODE").Value
                oDoc.UserFields.Fields.Item("U_REPLACETYPE").Value = oRs.Fields.Item("U_REPLACETYPE").Value
                oDoc.UserFields.Fields.Item("U_USERID").Value = oRs.Fields.Item("U_USERID").Value
                oDoc.UserFields.Fields.Item("U_IDNO").Value = oRs.Fields.Item("U_IDNO").Value
                oDoc.UserFields.Fields.Item("U_COMPNO").Value = oRs.Fields.Item("U_COMPNO").Value
                oDoc.UserFields.Fields.Item("U_ACCOUNTNO").Value = oRs.Fields.Item("U_ACCOUNTNO").Value
                oDoc.UserFields.Fields.Item("U_BILLDATE").Value = oRs.Fields.Item("U_BILLDATE").Value
                oDoc.UserFields.Fields.Item("U_CARREGNO").Value = oRs.Fields.Item("U_CARREGNO").Value
                oDoc.UserFields.Fields.Item("U_PREPAIDACCTNO").Value = oRs.Fields.Item("U_PREPAIDACCTNO").Value
                oDoc.UserFields.Fields.Item("U_LICENSECLASS").Value = oRs.Fields.Item("U_LICENSECLASS").Value
                oDoc.UserFields.Fields.Item("U_REVENUECODE").Value = oRs.Fields.Item("U_REVENUECODE").Value
                oDoc.UserFields.Fields.Item("U_VEHOWNERNAME").Value = oRs.Fields.Item("U_VEHOWNERNAME").Value
                oDoc.UserFields.Fields.Item("U_EMPICNO").Value = oRs.Fields.Item("U_EMPICNO").Value
                oDoc.UserFields.Fields.Item("U_EMPNAME").Value = oRs.Fields.Item("U_EMPNAME").Value
                oDoc.UserFields.Fields.Item("U_PASSPORTNO").Value = oRs.Fields.Item("U_PASSPORTNO").Value
                oDoc.UserFields.Fields.Item("U_APPLICANTNAME").Value = oRs.Fields.Item("U_APPLICANTNAME").Value
                oDoc.UserFields.Fields.Item("U_SECTOR").Value = oRs.Fields.Item("U_SECTOR").Value
                oDoc.UserFields.Fields.Item("U_PRINTSTATUS").Value = oRs.Fields.Item("U_PRINTSTATUS").Value
                oDoc.UserFields.Fields.Item("U_AGCODE").Value = oRs.Fields.Item("U_AGCODE").Value
                oDoc.UserFields.Fields.Item("U_PAYMODE").Value = oRs.Fields.Item("U_PAYMODE").Value
                oDoc.UserFields.Fields.Item("U_ICNO").Value = oRs.Fields.Item("U_ICNO").Value
                oDoc.UserFields.Fields.Item("U_ZAKATID").Value = oRs.Fields.Item("U_ZAKATID").Value
                oDoc.UserFields.Fields.Item("U_REQID").Value = oRs.Fields.Item("U_REQID").Value
                oDoc.UserFields.Fields.Item("U_CREDITCARDNO").Value = oRs.Fields.Item("U_CREDITCARDNO").Value
                oDoc.UserFields.Fields.Item("U_CONTACTNO").Value = oRs.Fields.Item("U_CONTACTNO").Value
                oDoc.UserFields.Fields.Item("U_ZAKATAGENCYID").Value = oRs.Fields.Item("U_ZAKATAGENCYID").Value
                oDoc.UserFields.Fields.Item("U_BOOKINGID").Value = oRs.Fields.Item("U_BOOKINGID").Value
                oDoc.UserFields.Fields.Item("U_COVERNOTENO").Value = oRs.Fields.Item("U_COVERNOTENO").Value
                oDoc.UserFields.Fields.Item("U_EMAIL").Value = oRs.Fields.Item("U_EMAIL").Value
                oDoc.UserFields.Fields.Item("U_VEHINSURANCE").Value = oRs.Fields.Item("U_VEHINSURANCE").Value
                oDoc.UserFields.Fields.Item("U_FWORKERINSURANCE").Value = oRs.Fields.Item("U_FWORKERINSURANCE").Value
                oDoc.UserFields.Fields.Item("U_NEW_PASSPORT_NO").Value = oRs.Fields.Item("U_NEW_PASSPORT_NO").Value
                oDoc.UserFields.Fields.Item("U_SECTIONCODE").Value = oRs.Fields.Item("U_SECTIONCODE").Value
                oDoc.UserFields.Fields.Item("U_FWID").Value = oRs.Fields.Item("U_FWID").Value
                oDoc.UserFields.Fields.Item("U_TRANS_ID").Value = oRs.Fields.Item("U_TRANS_ID").Value


                If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Assigning line item", sFuncName)
                ' One credit note line is written per invoice line, in the order the recordset
                ' returns them; the query has no ORDER BY.
                While Not oRs.EoF

                    ' A new Documents object already holds one empty line, so Lines.Add is called
                    ' only from the second record on; with three invoice lines it runs twice.
                    If iLoop > 1 Then oDoc.Lines.Add()

                    oDoc.Lines.ItemCode = oRs.Fields.Item("ItemCode").Value
                    oDoc.Lines.Quantity = oRs.Fields.Item("Quantity").Value
                    oDoc.Lines.UnitPrice = oRs.Fields.Item("Price").Value
                    oDoc.Lines.VatGroup = oRs.Fields.Item("VatGroup").Value
                    oDoc.Lines.CostingCode = oRs.Fields.Item("OcrCode").Value
                    oDoc.Lines.CostingCode2 = oRs.Fields.Item("OcrCode2").Value
                    oDoc.Lines.CostingCode3 = oRs.Fields.Item("OcrCode3").Value
                    oDoc.Lines.CostingCode4 = oRs.Fields.Item("OcrCode4").Value
                    oDoc.Lines.CostingCode5 = oRs.Fields.Item("OcrCode5").Value

                    ' With the A/P invoice as base type, BaseEntry and BaseLine, each credit note
                    ' line is copied from and linked to its matching invoice line rather than
                    ' standing alone.
                    oDoc.Lines.BaseType = SAPbobsCOM.BoObjectTypes.oPurchaseInvoices
                    oDoc.Lines.BaseEntry = oRs.Fields.Item("DocEntry").Value
                    oDoc.Lines.BaseLine = oRs.Fields.Item("LineNum").Value


                    iLoop = iLoop + 1

                    oRs.MoveNext()
                End While


                If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Adding Credit Memo", sFuncName)

                ' Add returns 0 on success; otherwise the DI API description is logged and thrown
                ' so the Catch block marks the row FAIL.
                If oDoc.Add() <> 0 Then
                    sErrDesc = p_oCompany.GetLastErrorDescription

                    Call WriteToLogFile(sErrDesc, sFuncName)

                    If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Error while adding Credit Note", sFuncName)

                    Throw New ArgumentException(sErrDesc)
                Else
                    If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Credit Note created successfully", sFuncName)
                    Dim iCreditNoteNo As Integer
                    Dim oRsDocNum As SAPbobsCOM.Recordset
                    ' GetNewObjectCode gives the DocEntry of the credit note just added, which is
                    ' then used to look up its DocNum in ORPC, the A/P credit note header.
                    p_oCompany.GetNewObjectCode(iDocEntry)
                    sSQL = "SELECT ""DocNum"" FROM ""ORPC"" WHERE ""DocEntry"" = '" & iDocEntry & "'"

                    oRsDocNum = p_oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                    oRsDocNum.DoQuery(sSQL)

                    ' If the lookup returns nothing, iCreditNoteNo stays 0 and 0 is what gets
                    ' written to the staging row.
                    If oRsDocNum.RecordCount > 0 Then
                        iCreditNoteNo = oRsDocNum.Fields.Item("DocNum").Value
                    End If
                    If System.Runtime.InteropServices.Marshal.IsComObject(oRsDocNum) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRsDocNum)
                    Console.WriteLine("Credit Note Created successfully :: " & iCreditNoteNo)
                    ' The staging row is marked SUCCESS with the credit note number and its error
                    ' message cleared. If this update fails, the throw sends control to the Catch
                    ' block, which marks the same row FAIL although the credit note already exists
                    ' in SAP.
                    sSQL = "UPDATE public." & p_oCompDef.sTableLoad & _
                            "  SET ""Credit Note No"" = '" & iCreditNoteNo & "'," & _
                            "  SyncDate = NOW(),Status = 'SUCCESS',""Error Message"" = NULL WHERE ID = '" & sHeaderID.Replace("'", "''") & "'"

                    If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Executing SQL " & sSQL, sFuncName)

                    If ExecuteNonQuery(sSQL, sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
                End If
            Else
                ' Reached when no A/P invoice line matches both the invoice number and the
                ' passport.
                sErrDesc = "Credit note not created. Check Invoice No " & sInvNo2 & " with passport no " & sPassportNo
                Throw New ArgumentException(sErrDesc)
            End If

            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Completed with SUCCESS", sFuncName)
            CreateCreditNote = RTN_SUCCESS


        Catch ex As Exception
            sErrDesc = ex.Message
            Call WriteToLogFile(sErrDesc, sFuncName)
            ' Single quotes are removed from the message, not doubled, so it can sit inside the
            ' SQL literal; a message "can't post" is stored as "cant post".
            sSQL = "UPDATE public." & p_oCompDef.sTableLoad & _
                    "  SET Status = 'FAIL', ""Error Message"" = '" & sErrDesc.Replace("'", "") & "',SyncDate = NOW()  WHERE ID = '" & sHeaderID.Replace("'", "''") & "'"

            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Executing SQL " & sSQL, sFuncName)
            ' A failing FAIL update is thrown from inside Catch, so it escapes to the caller
            ' instead of returning RTN_ERROR; the Finally block still releases the COM objects.
            If ExecuteNonQuery(sSQL, sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)

            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Completed with ERROR", sFuncName)
            CreateCreditNote = RTN_ERROR
        Finally
            ' Both DI API objects are released whichever path was taken; oRsDocNum is released
            ' right after its own query instead.
            If oDoc IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(oDoc) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oDoc)
            If oRs IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(oRs) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
        End Try
    End Function
#End Region

#Region "Function for Create A/P Invoice"

    ''' <summary>
    ''' Builds the A/P invoice of the staging row at oDv(iLine) to its agency (column 2) as supplier,
    ''' made sure of with CreateBP. Without sPrintStatus its line is the agency amount (column 15);
    ''' with one (an IMMI row) it is the levy (column 17), and a non-empty print status writes the
    ''' number to "A/P Invoice No2" instead of "A/P Invoice No". A row without that amount posts
    ''' nothing and keeps its status. Otherwise like CreateARInvoice: SUCCESS with the DocNum, or
    ''' FAIL with the message and RTN_ERROR.
    ''' </summary>
    Private Function CreateAPInvoice(ByVal oDv As DataView, ByVal iLine As Integer, ByRef sErrDesc As String, Optional ByVal sPrintStatus As String = Nothing) As Long
        Dim sFuncName As String = "CreateAPInvoice"
        Dim sId As String = String.Empty
        Dim sAgency As String
        Dim sAmount As String
        Dim sItemRem As String
        Dim sItemCode As String
        ' This is the number column written on success; only a non-empty print status switches it
        ' to "A/P Invoice No2".
        Dim sDocNoColumn As String = "A/P Invoice No"
        Dim sSql As String
        Dim oAPInvoice As SAPbobsCOM.Documents = Nothing

        Try
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Starting function", sFuncName)
            sId = oDv(iLine)(0).ToString.Trim
            sAgency = oDv(iLine)(2).ToString.Trim
            ' Nothing and an empty string differ here: Nothing selects the agency amount, while
            ' any other value, even "", selects the levy in column 17.
            If sPrintStatus Is Nothing Then
                sAmount = oDv(iLine)(15).ToString.Trim
                sItemRem = "AGENCY_AMOUNT"
            Else
                sAmount = oDv(iLine)(17).ToString.Trim
                sItemRem = "LEVIFEE_AMOUNT"
                If sPrintStatus <> "" Then sDocNoColumn = "A/P Invoice No2"
            End If
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing data based on id no " & sId & ", " & sItemRem & " " & sAmount, sFuncName)

            ' A blank or zero amount returns before any SAP or staging change. "0.00" gives CDbl 0
            ' and ends here, while non-numeric text makes CDbl throw, so the row is marked FAIL.
            If sAmount = "" OrElse CDbl(sAmount) = 0 Then
                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("No amount, no A/P invoice", sFuncName)
                Return RTN_SUCCESS
            End If

            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling CreateBP()", sFuncName)
            ' The agency code is passed as both code and name, so a supplier created here is named
            ' after its code.
            If CreateBP(sAgency, sAgency, sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)

            ' "<fee>-<service type>" first, then the generic fee, as in CreateARInvoice.
            dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & (sItemRem & "-" & oDv(iLine)(3).ToString.Trim).ToUpper.Replace("'", "''") & "'"
            ' With sItemRem "AGENCY_AMOUNT" and column 3 "Visa", the first filter looks for
            ' "AGENCY_AMOUNT-VISA", and only if none exists does this fallback look for
            ' "AGENCY_AMOUNT". Both filters stay set on the shared DefaultView after the function
            ' returns.
            If dtItemCode.DefaultView.Count = 0 Then dtItemCode.DefaultView.RowFilter = "RevCostCode = '" & sItemRem & "'"
            If dtItemCode.DefaultView.Count = 0 Then
                sErrDesc = "ItemCode ::''" & sItemRem.ToLower & "'' provided does not exist in SAP(Mapping Table)."
                Throw New ArgumentException(sErrDesc)
            End If
            ' Column 0 of the first matching mapping row is taken as the item code; if several
            ' rows match, the rest are ignored.
            sItemCode = dtItemCode.DefaultView(0).Item(0).ToString.Trim
            ' An item code with no row in dtVatGroup fails the row before any document is built,
            ' and its column 2 supplies the tax group below.
            dtVatGroup.DefaultView.RowFilter = "ItemCode = '" & sItemCode.Replace("'", "''") & "'"
            If dtVatGroup.DefaultView.Count = 0 Then
                sErrDesc = "ItemCode :: " & sItemCode & " provided does not exist in SAP."
                Throw New ArgumentException(sErrDesc)
            End If

            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Creating A/P Invoice document", sFuncName)
            oAPInvoice = p_oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseInvoices)
            oAPInvoice.CardCode = sAgency
            ' Column 24 serves both as the vendor reference and as U_MERCHANT_ID, the latter set
            ' only when non-empty.
            oAPInvoice.NumAtCard = oDv(iLine)(24).ToString.Trim
            ' DocDate is assigned from the text, so VB converts it to a date, and an unparseable
            ' value throws and marks the row FAIL. When column 5 is empty, DocDate is left unset.
            If oDv(iLine)(5).ToString.Trim <> String.Empty Then oAPInvoice.DocDate = oDv(iLine)(5).ToString.Trim
            If oDv(iLine)(24).ToString.Trim <> String.Empty Then oAPInvoice.UserFields.Fields.Item("U_MERCHANT_ID").Value = oDv(iLine)(24).ToString.Trim
            If oDv(iLine)(48).ToString.Trim <> String.Empty Then oAPInvoice.UserFields.Fields.Item("U_PASSPORTNO").Value = oDv(iLine)(48).ToString.Trim
            ' Any non-Nothing print status, including "", is written to U_PRINTSTATUS; the plain
            ' agency path leaves the field unset.
            If sPrintStatus IsNot Nothing Then oAPInvoice.UserFields.Fields.Item("U_PRINTSTATUS").Value = sPrintStatus

            oAPInvoice.Lines.ItemCode = sItemCode
            oAPInvoice.Lines.Quantity = 1
            ' The whole amount goes on one line of quantity 1, so "150.50" gives a line total
            ' before tax of 150.50; the string is converted to the price implicitly.
            oAPInvoice.Lines.UnitPrice = sAmount
            ' Column 2 of dtVatGroup is the item's purchase tax group.
            If dtVatGroup.DefaultView(0).Item(2).ToString.Trim <> "" Then oAPInvoice.Lines.VatGroup = dtVatGroup.DefaultView(0).Item(2).ToString.Trim
            ' Cost centres come from module-level values shared by all rows and are set only when
            ' non-empty.
            If sCostCenter <> String.Empty Then oAPInvoice.Lines.CostingCode = sCostCenter
            If sCostCenter2 <> String.Empty Then oAPInvoice.Lines.CostingCode2 = sCostCenter2
            If sCostCenter3 <> String.Empty Then oAPInvoice.Lines.CostingCode3 = sCostCenter3
            If sCostCenter4 <> String.Empty Then oAPInvoice.Lines.CostingCode4 = sCostCenter4
            If sCostCenter5 <> String.Empty Then oAPInvoice.Lines.CostingCode5 = sCostCenter5

            If oAPInvoice.Add() <> 0 Then
                sErrDesc = p_oCompany.GetLastErrorDescription & " in funct. " & sFuncName
                Console.WriteLine("Error while adding A/P invoice document/ " & sErrDesc)
                Throw New ArgumentException(sErrDesc)
            End If
            ' The added document is reloaded by its new key so DocNum, which SAP assigns on add,
            ' can be read.
            oAPInvoice.GetByKey(p_oCompany.GetNewObjectKey())
            Console.WriteLine("A/P Invoice created successfully :: " & oAPInvoice.DocNum)

            ' Only the column name is built into the text, from one of two fixed values; the
            ' number and the ID are passed separately for the ? placeholders.
            sSql = "UPDATE public." & p_oCompDef.sTableLoad & " SET """ & sDocNoColumn & """ = ?, SyncDate = NOW(), Status = 'SUCCESS', ""Error Message"" = NULL WHERE ID = ?"
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Executing SQL " & sSql, sFuncName)
            ' If this update fails, the invoice already exists in SAP but the Catch block records
            ' FAIL for the row.
            If ExecuteNonQuery(sSql, sErrDesc, oAPInvoice.DocNum.ToString, sId) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)

            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Completed with SUCCESS", sFuncName)
            CreateAPInvoice = RTN_SUCCESS
        Catch ex As Exception
            sErrDesc = ex.Message
            WriteToLogFile(sErrDesc, sFuncName)
            ' The FAIL update passes the message as a parameter, so its quotes stay intact; if
            ' this update fails too, the throw leaves the function instead of returning RTN_ERROR.
            If ExecuteNonQuery("UPDATE public." & p_oCompDef.sTableLoad & " SET Status = 'FAIL', ""Error Message"" = ?, SyncDate = NOW() WHERE ID = ?", sErrDesc, sErrDesc, sId) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Completed with ERROR", sFuncName)
            CreateAPInvoice = RTN_ERROR
        Finally
            If oAPInvoice IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(oAPInvoice) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oAPInvoice)
        End Try
    End Function

    ''' <summary>The A/P invoice of an IMMI row: its levy, with sPrintStatus as U_PRINTSTATUS.</summary>
    Private Function CreateAPInvoice_IMMI(ByVal oDv As DataView, ByVal iLine As Integer, ByVal sPrintStatus As String, ByRef sErrDesc As String) As Long
        ' Passes sPrintStatus through unchanged, so an empty string still takes the levy path of
        ' CreateAPInvoice but keeps "A/P Invoice No" as the target column.
        CreateAPInvoice_IMMI = CreateAPInvoice(oDv, iLine, sErrDesc, sPrintStatus)
    End Function

    ''' <summary>The second pass of an IMMI row: its second A/P invoice, in "A/P Invoice No2".</summary>
    Private Function CreateAPInvoice_Second(ByVal oDv As DataView, ByVal iLine As Integer, ByRef sErrDesc As String) As Long
        ' Column 51 supplies the print status. When it is blank the number goes to "A/P Invoice
        ' No" rather than "A/P Invoice No2"; any other value, such as "Y", sends it to "A/P
        ' Invoice No2".
        CreateAPInvoice_Second = CreateAPInvoice_IMMI(oDv, iLine, oDv(iLine)(51).ToString.Trim, sErrDesc)
    End Function

#End Region

#Region "Function for Create A/R Credit Note"

    ''' <summary>
    ''' Builds the A/R credit note of the A/R invoice whose DocNum is the row's "A/R Invoice No",
    ''' every line copied from and based on the invoice's. SUCCESS with "A/RCN No", or FAIL with the
    ''' message and RTN_ERROR.
    ''' </summary>
    Private Function CreateARCreditNote(ByVal oDv As DataView, ByVal iLine As Integer, ByRef sErrDesc As String) As Long
        Dim sFuncName As String = "CreateARCreditNote"
        Dim sId As String = String.Empty
        Dim sInvNo As String
        Dim sSql As String
        Dim oDt As DataTable
        Dim oCreditNote As SAPbobsCOM.Documents = Nothing
        ' Today's date is used unless column 5 holds a value; text that CDate cannot parse throws
        ' and marks the row FAIL.
        Dim dDocDate As Date = Today.Date

        Try
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Starting function", sFuncName)
            sId = oDv(iLine)(0).ToString.Trim
            ' Unlike the other columns, the invoice number is read by column name, so it does not
            ' depend on column order.
            sInvNo = oDv(iLine).Item("A/R Invoice No").ToString.Trim
            If oDv(iLine)(5).ToString.Trim <> String.Empty Then dDocDate = CDate(oDv(iLine)(5).ToString.Trim)

            ' The OINV/INV1 join returns one row per A/R invoice line, and the tables are
            ' qualified with the company database schema. DocNum is cast to text to compare with
            ' the string parameter, and ORDER BY LineNum keeps the credit note lines in invoice
            ' order.
            sSql = "SELECT A.""CardCode"", A.""NumAtCard"", B.""DocEntry"", B.""LineNum"", B.""ItemCode"", B.""Quantity"", B.""Price"", B.""VatGroup"", " &
                "B.""OcrCode"", B.""OcrCode2"", B.""OcrCode3"", B.""OcrCode4"", B.""OcrCode5"" FROM " & p_oCompany.CompanyDB & ".""OINV"" A " &
                "INNER JOIN " & p_oCompany.CompanyDB & ".""INV1"" B ON B.""DocEntry"" = A.""DocEntry"" WHERE CAST(A.""DocNum"" AS VARCHAR(20)) = ? ORDER BY B.""LineNum"""
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Executing SQL " & sSql, sFuncName)
            ' The invoice number goes in as a parameter rather than being built into the SQL text.
            oDt = ExecuteQueryReturnDataTable_HANA(sSql, p_oCompany.CompanyDB, sInvNo)
            ' No rows means no A/R invoice has that DocNum, which also covers an empty "A/R
            ' Invoice No".
            If oDt.Rows.Count = 0 Then
                sErrDesc = "A/R Credit note not created. Check A/R Invoice No " & sInvNo
                Throw New ArgumentException(sErrDesc)
            End If

            oCreditNote = p_oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCreditNotes)
            ' Header values come from the first row; the join repeats them on every row.
            oCreditNote.CardCode = oDt.Rows(0)("CardCode").ToString
            oCreditNote.NumAtCard = oDt.Rows(0)("NumAtCard").ToString
            oCreditNote.DocDate = dDocDate
            For Each oRow As DataRow In oDt.Rows
                ' The first row fills the line the new document already holds, and every later row
                ' adds one first, so a four-line invoice calls Lines.Add three times. The test
                ' compares references to the same DataRow object.
                If oRow IsNot oDt.Rows(0) Then oCreditNote.Lines.Add()
                oCreditNote.Lines.ItemCode = oRow("ItemCode").ToString
                ' Quantity and Price are assigned from Object values and converted implicitly; a
                ' DBNull there throws and marks the row FAIL.
                oCreditNote.Lines.Quantity = oRow("Quantity")
                oCreditNote.Lines.UnitPrice = oRow("Price")
                oCreditNote.Lines.VatGroup = oRow("VatGroup").ToString
                oCreditNote.Lines.CostingCode = oRow("OcrCode").ToString
                oCreditNote.Lines.CostingCode2 = oRow("OcrCode2").ToString
                oCreditNote.Lines.CostingCode3 = oRow("OcrCode3").ToString
                oCreditNote.Lines.CostingCode4 = oRow("OcrCode4").ToString
                oCreditNote.Lines.CostingCode5 = oRow("OcrCode5").ToString
                ' BaseType, BaseEntry and BaseLine tie each credit note line to the matching line
                ' of the A/R invoice.
                oCreditNote.Lines.BaseType = SAPbobsCOM.BoObjectTypes.oInvoices
                oCreditNote.Lines.BaseEntry = oRow("DocEntry")
                oCreditNote.Lines.BaseLine = oRow("LineNum")
            Next

            If oCreditNote.Add() <> 0 Then
                sErrDesc = p_oCompany.GetLastErrorDescription & " in funct. " & sFuncName
                Throw New ArgumentException(sErrDesc)
            End If
            ' The credit note is reloaded by its new key so the DocNum assigned on add can be
            ' written back.
            oCreditNote.GetByKey(p_oCompany.GetNewObjectKey())
            Console.WriteLine("A/R Credit Note created successfully :: " & oCreditNote.DocNum)

            sSql = "UPDATE public." & p_oCompDef.sTableLoad & " SET ""A/RCN No"" = ?, SyncDate = NOW(), Status = 'SUCCESS', ""Error Message"" = NULL WHERE ID = ?"
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Executing SQL " & sSql, sFuncName)
            If ExecuteNonQuery(sSql, sErrDesc, oCreditNote.DocNum.ToString, sId) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)

            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Completed with SUCCESS", sFuncName)
            CreateARCreditNote = RTN_SUCCESS
        Catch ex As Exception
            sErrDesc = ex.Message
            WriteToLogFile(sErrDesc, sFuncName)
            ' As in CreateAPInvoice, a failing FAIL update escapes as an exception rather than
            ' returning RTN_ERROR.
            If ExecuteNonQuery("UPDATE public." & p_oCompDef.sTableLoad & " SET Status = 'FAIL', ""Error Message"" = ?, SyncDate = NOW() WHERE ID = ?", sErrDesc, sErrDesc, sId) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Completed with ERROR", sFuncName)
            CreateARCreditNote = RTN_ERROR
        Finally
            If oCreditNote IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(oCreditNote) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oCreditNote)
        End Try
    End Function

#End Region

End Module
