' Reads the staged rows that are not yet marked SUCCESS from an integration table and posts them
' to SAP Business One, one company at a time. Main loads the settings into p_oCompDef, splits the
' rows by the company column and passes each company's rows to CategorizeInvoice as a filtered
' view. CategorizeInvoice connects the shared p_oCompany and reloads the private lookup tables for
' that company. For each row that passes Validation, it resolves a chain of five cost centers and
' picks a document path from the agency, print status and existing document numbers. Each path
' wraps its document pair in a transaction, and the function disconnects before the next company
' starts.
Partial Module modProcess

#Region "Global Variable "

    ''' <summary>
    ''' The four lookup tables are reloaded from the connected company's database at the start of
    ''' each CategorizeInvoice call. Until that reload, they still hold the previous company's data.
    ''' </summary>
    Private dtBP As DataTable
    Private dtItemCode As DataTable
    Private dtMerchantId As DataTable
    ''' <summary>
    ''' ItemCode with its sales and purchase VAT groups, limited to items whose frozenFor is 'N'.
    ''' </summary>
    Private dtVatGroup As DataTable
    ''' <summary>
    ''' The cost center chain for the current row is cleared before each row. sCostCenter5 is the
    ''' OPRC code matched by the row's Ag code, and each lower field holds the U_DIMENSION_LINK of
    ''' the level above, in the order 5, 4, 3, 2, then sCostCenter.
    ''' </summary>
    Private sCostCenter5 As String
    Private sCostCenter4 As String
    Private sCostCenter3 As String
    Private sCostCenter2 As String
    Private sCostCenter As String

#End Region

    ''' <summary>
    ''' The start: loads the settings, reads the staged rows whose Status is not SUCCESS and posts
    ''' them one company (column 1) at a time. A company that fails is logged and the next one runs.
    ''' </summary>
    Public Sub Main()
        Dim sFuncName As String = "Main"
        Dim sErrDesc As String = String.Empty
        Dim oDt As DataTable
        Dim sCompanyColumn As String

        Try
            ' Settings are read on every run. Val reads leading digits, so a DebugMode of "1x"
            ' gives 1 and a non-numeric value gives 0.
            With ConfigurationManager.AppSettings
                p_oCompDef.sIntegrationDB = .Item("IntegrationDB")
                p_oCompDef.sHANADB = .Item("HANADB")
                p_oCompDef.sSAPServer = .Item("SAPServer")
                p_oCompDef.sSAPDBUser = .Item("SAPDBUser")
                p_oCompDef.sSAPDBPwd = .Item("SAPDBPwd")
                p_oCompDef.sSAPUser = .Item("SAPUser")
                p_oCompDef.sSAPPwd = .Item("SAPPwd")
                p_oCompDef.sTableLoad = .Item("TableLoad")
                p_oCompDef.sEserviceTax = .Item("EserviceTax")
                p_oCompDef.sBookingCostCenter = .Item("BookingCostCenter")
                p_iDebugMode = Val(.Item("DebugMode"))
            End With
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Starting Function", sFuncName)

            ' IS DISTINCT FROM also selects rows whose Status is NULL, which a plain <> would
            ' drop. ORDER BY ID fixes the row order, and the unsorted DataViews built below keep
            ' that order when posting.
            oDt = GetDataSet("SELECT * FROM public." & p_oCompDef.sTableLoad & " WHERE Status IS DISTINCT FROM 'SUCCESS' ORDER BY ID").Tables(0)
            ' The company column is taken by position, whatever its name: the second column of the
            ' staged table.
            sCompanyColumn = oDt.Columns(1).ColumnName
            ' ToTable(True, column) yields the distinct company values, so each company is
            ' processed once. An empty result runs no iterations.
            For Each oCompanyRow As DataRow In oDt.DefaultView.ToTable(True, sCompanyColumn).Rows
                Console.WriteLine("Processing company " & oCompanyRow(0).ToString())
                ' Single quotes in the company value are doubled so that the RowFilter expression
                ' still parses, for example O'Neil becomes O''Neil. A failing company is only
                ' reported, and the loop goes on to the next one.
                If CategorizeInvoice(New DataView(oDt, sCompanyColumn & " = '" & oCompanyRow(0).ToString().Replace("'", "''") & "'", "", DataViewRowState.CurrentRows), sErrDesc) <> RTN_SUCCESS Then
                    Console.WriteLine("Company " & oCompanyRow(0).ToString() & " not processed: " & sErrDesc)
                    WriteToLogFile("Company " & oCompanyRow(0).ToString() & " not processed: " & sErrDesc, sFuncName)
                End If
            Next

            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Completed with SUCCESS", sFuncName)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            WriteToLogFile(ex.Message, sFuncName)
        End Try
    End Sub

    ''' <summary>
    ''' Posts every staged record in oDv to the company named in row 0, column 1, so all rows must
    ''' belong to one company. Returns RTN_SUCCESS when the loop finishes and RTN_ERROR on any
    ''' exception, with sErrDesc set. An empty view fails at oDv(0) and returns RTN_ERROR.
    ''' </summary>
    Private Function CategorizeInvoice(ByVal oDv As DataView, ByRef sErrDesc As String) As Long

        Dim sFuncName As String = "CategorizeInvoice"
        Dim iCount As Integer
        Dim sAgency As String
        Dim sUID As String
        Dim sSource As String
        Dim oRecordSet As SAPbobsCOM.Recordset = Nothing
        Dim sAgCode As String = String.Empty
        Dim sPrintStatus As String
        Dim sARInvNo As String
        Dim sARCNNo As String
        Dim sARInvoiceNo As String
        Dim sCompany As String
        Dim sInvSQl As String

        Try
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Starting Function", sFuncName, 1)
            ' The company name comes from the first row only. The view passed by Main is filtered
            ' on this column, so every row shares it.
            sCompany = oDv(0)(1).ToString().Trim()
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling ConnectToTargetCompany()", sFuncName, 1)
            Console.WriteLine("Connecting Company")
            ' p_oCompany is one shared connection object, reused for each company in turn. A
            ' failed connect is turned into an exception so that the catch block returns
            ' RTN_ERROR.
            If ConnectToTargetCompany(p_oCompany, sCompany, sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
            Console.WriteLine("Company Connection Successful")


            ' If the object reports not connected even after a successful connect call, the rows
            ' are skipped. The function still disconnects and returns RTN_SUCCESS.
            If p_oCompany.Connected Then
                ' One recordset serves every cost-center lookup below. Each DoQuery replaces the
                ' previous result.
                oRecordSet = p_oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                ' Table names are qualified with the company's schema, CompanyDB, so each company
                ' reads its own tables.
                sInvSQl = "SELECT ""Code"",""Name"",""U_ServiceType"" ""ServiceType"",UPPER(""U_REVCOSTCODE"") ""RevCostCode"" FROM " & p_oCompany.CompanyDB & ".""@AE_ITEMCODEMAPPING"" "
                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("EXECUTING SQL :" & sInvSQl, sFuncName, 1)
                dtItemCode = ExecuteQueryReturnDataTable_HANA(sInvSQl, p_oCompany.CompanyDB)

                sInvSQl = "SELECT ""CardCode"" FROM " & p_oCompany.CompanyDB & ".""OCRD"" "
                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("EXECUTING SQL :" & sInvSQl, sFuncName, 1)
                dtBP = ExecuteQueryReturnDataTable_HANA(sInvSQl, p_oCompany.CompanyDB)

                sInvSQl = "SELECT * FROM " & p_oCompany.CompanyDB & ".""@AE_MERCHANT_ID"" "
                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("EXECUTING SQL :" & sInvSQl, sFuncName, 1)
                dtMerchantId = ExecuteQueryReturnDataTable_HANA(sInvSQl, p_oCompany.CompanyDB)

                sInvSQl = "SELECT ""ItemCode"",""VatGourpSa"",""VatGroupPu"" FROM " & p_oCompany.CompanyDB & ".""OITM"" WHERE ""frozenFor""='N'"
                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("EXECUTING  SQL :" & sInvSQl, sFuncName, 1)
                dtVatGroup = ExecuteQueryReturnDataTable_HANA(sInvSQl, p_oCompany.CompanyDB)


                ' Rows are handled in view order. A row that fails Validation gets no documents,
                ' and the loop moves on to the next row.
                For iCount = 0 To oDv.Count - 1

                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling Validation()", sFuncName, 1)
                    If Validation(oDv, iCount, sErrDesc) = RTN_SUCCESS Then

                        ' Most fields are read by column position: 0 ID, 2 agency, 3 source, 51
                        ' print status, 68 A/R invoice number and 54 Ag code. The last two are
                        ' read by column name. Changing the staged table's column order breaks
                        ' these reads.
                        sUID = oDv(iCount)(0).ToString.Trim
                        sAgency = oDv(iCount)(2).ToString.Trim
                        sSource = oDv(iCount)(3).ToString.Trim
                        sPrintStatus = oDv(iCount)(51).ToString.Trim
                        sARInvNo = oDv(iCount)(68).ToString.Trim
                        sAgCode = oDv(iCount)(54).ToString.Trim
                        sARInvoiceNo = oDv(iCount).Item("A/R Invoice No").ToString.Trim
                        sARCNNo = oDv(iCount).Item("A/RCN No").ToString.Trim

                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Processing datas for ID " & sUID, sFuncName, 1)

                        If sPrintStatus = "" Then
                            Console.WriteLine("Agency is " & sAgency)
                        Else
                            Console.WriteLine("Agency is " & sAgency & " and Print Status is " & sPrintStatus)
                        End If

                        ' Clearing the chain for each row stops a row with no Ag code, or no
                        ' match, from inheriting the previous row's cost centers.
                        sCostCenter = String.Empty
                        sCostCenter2 = String.Empty
                        sCostCenter3 = String.Empty
                        sCostCenter4 = String.Empty
                        sCostCenter5 = String.Empty

                        If sAgCode <> "" Then
                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Ag Code is " & sAgCode, sFuncName, 1)


                            ' The match ignores case because both sides are upper-cased. If
                            ' several cost centers share the Ag code, the recordset's first row is
                            ' used.
                            sInvSQl = "SELECT ""PrcCode"" FROM " & p_oCompany.CompanyDB & ".""OPRC"" WHERE UPPER(""U_AGCODE"") = '" & sAgCode.ToUpper().Replace("'", "''") & "' "
                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Executing SQL " & sInvSQl, sFuncName, 1)
                            oRecordSet.DoQuery(sInvSQl)
                            If oRecordSet.RecordCount > 0 Then
                                sCostCenter5 = oRecordSet.Fields.Item("PrcCode").Value
                            End If
                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Cost center for dim5 is " & sCostCenter5, sFuncName, 1)


                            ' The chain is walked one level at a time. For example, if the Ag code
                            ' matches P5 and P5 links to P4, P4 to P3, P3 to P2 and P2 to P1, the
                            ' fields end as 5=P5, 4=P4, 3=P3, 2=P2 and sCostCenter=P1. A level
                            ' with no matching row keeps its empty value, and every lower lookup
                            ' then searches with that value.
                            If sCostCenter5 <> "" Then

                                sInvSQl = "SELECT ""U_DIMENSION_LINK"" FROM " & p_oCompany.CompanyDB & ".""OPRC"" WHERE ""PrcCode"" = '" & sCostCenter5.Replace("'", "''") & "' "
                                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Executing SQL " & sInvSQl, sFuncName, 1)
                                oRecordSet.DoQuery(sInvSQl)
                                If oRecordSet.RecordCount > 0 Then
                                    sCostCenter4 = oRecordSet.Fields.Item("U_DIMENSION_LINK").Value
                                End If

                                sInvSQl = "SELECT ""U_DIMENSION_LINK"" FROM " & p_oCompany.CompanyDB & ".""OPRC"" WHERE ""PrcCode"" = '" & sCostCenter4.Replace("'", "''") & "' "
                                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Executing SQL " & sInvSQl, sFuncName, 1)
                                oRecordSet.DoQuery(sInvSQl)
                                If oRecordSet.RecordCount > 0 Then
                                    sCostCenter3 = oRecordSet.Fields.Item("U_DIMENSION_LINK").Value
                                End If

                                sInvSQl = "SELECT ""U_DIMENSION_LINK"" FROM " & p_oCompany.CompanyDB & ".""OPRC"" WHERE ""PrcCode"" = '" & sCostCenter3.Replace("'", "''") & "' "
                                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Executing SQL " & sInvSQl, sFuncName, 1)
                                oRecordSet.DoQuery(sInvSQl)
                                If oRecordSet.RecordCount > 0 Then
                                    sCostCenter2 = oRecordSet.Fields.Item("U_DIMENSION_LINK").Value
                                End If
                                sInvSQl = "SELECT ""U_DIMENSION_LINK"" FROM " & p_oCompany.CompanyDB & ".""OPRC"" WHERE ""PrcCode"" = '" & sCostCenter2.Replace("'", "''") & "' "
                                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Executing SQL " & sInvSQl, sFuncName, 1)
                                oRecordSet.DoQuery(sInvSQl)
                                If oRecordSet.RecordCount > 0 Then
                                    sCostCenter = oRecordSet.Fields.Item("U_DIMENSION_LINK").Value
                                End If
                            End If
                        Else
                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Ag Code is null/Not getting Cost Center" & sAgCode, sFuncName, 1)
                        End If

                        ' The agency is compared exactly and is case-sensitive. For IMMI, a row
                        ' with no print status and no A/R invoice number gets an A/R invoice plus
                        ' CreateAPInvoice_IMMI. A row with print status SUCCESS and an A/R invoice
                        ' number gets CreateAPInvoice_Second plus a credit note. Any other
                        ' combination posts nothing.
                        If sAgency = "IMMI" Then
                            If sPrintStatus = "" And sARInvNo = "" Then
                                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling CreateARinvoice followed by CreateAPInvoice", sFuncName, 1)

                                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling StartTransaction()", sFuncName, 1)
                                ' A failure to start the transaction throws. The catch block then
                                ' attempts a rollback and returns RTN_ERROR for the whole batch.
                                If StartTransaction(sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
                                ' The ElseIf chain runs the AP step only when the AR step did not
                                ' return RTN_ERROR. Only when both steps succeed is the
                                ' transaction committed. After a rollback the loop continues with
                                ' the next row.
                                If CreateARInvoice(oDv, iCount, sErrDesc) = RTN_ERROR Then
                                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling RollbackTransaction()", sFuncName, 1)
                                    If RollbackTransaction(sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
                                ElseIf CreateAPInvoice_IMMI(oDv, iCount, sPrintStatus, sErrDesc) = RTN_ERROR Then
                                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling ", sFuncName, 1)
                                    If RollbackTransaction(sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
                                Else
                                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling CommitTransaction()", sFuncName, 1)
                                    If CommitTransaction(sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
                                End If
                            ElseIf sPrintStatus.ToUpper = "SUCCESS" And Not sARInvNo = "" Then

                                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling StartTransaction()", sFuncName, 1)
                                If StartTransaction(sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)

                                ' The second AP invoice and the credit note are posted as one
                                ' unit, and a failure of either rolls both back.
                                If CreateAPInvoice_Second(oDv, iCount, sErrDesc) = RTN_ERROR Then
                                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling RollbackTransaction()", sFuncName, 1)
                                    If RollbackTransaction(sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
                                ElseIf CreateCreditNote(oDv, iCount, sErrDesc) = RTN_ERROR Then
                                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling RollbackTransaction()", sFuncName, 1)
                                    If RollbackTransaction(sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
                                Else
                                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling CommitTransaction()", sFuncName, 1)
                                    If CommitTransaction(sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
                                End If
                            End If
                        ElseIf sAgency = "JPJ" Then

                            ' For JPJ, a row that already has an A/R invoice number only gets an
                            ' A/R credit note. That needs source RTXTM and an empty A/RCN No.
                            ' Other rows that already have an A/R invoice number are left alone.
                            If sARInvoiceNo <> "" Then
                                If sSource = "RTXTM" And sARCNNo = "" Then
                                    If CreateARCreditNote(oDv, iCount, sErrDesc) = RTN_ERROR Then
                                        If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling RollbackTransaction()", sFuncName, 1)
                                        If RollbackTransaction(sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
                                    End If
                                End If
                            Else
                                ' A JPJ row without an A/R invoice number follows the same
                                ' A/R-then-AP transaction as the default path.
                                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling CreateARinvoice followed by CreateAPInvoice", sFuncName, 1)

                                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling StartTransaction()", sFuncName, 1)
                                If StartTransaction(sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
                                If CreateARInvoice(oDv, iCount, sErrDesc) = RTN_ERROR Then
                                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling RollbackTransaction()", sFuncName, 1)
                                    If RollbackTransaction(sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
                                ElseIf CreateAPInvoice(oDv, iCount, sErrDesc) = RTN_ERROR Then
                                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling RollbackTransaction()", sFuncName, 1)
                                    If RollbackTransaction(sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
                                Else
                                    If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling CommitTransaction()", sFuncName, 1)
                                    If CommitTransaction(sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
                                End If
                            End If
                        Else
                            ' Every other agency value, including an empty one, posts an A/R
                            ' invoice and then CreateAPInvoice inside one transaction.
                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling CreateARinvoice followed by CreateAPInvoice", sFuncName, 1)

                            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling StartTransaction()", sFuncName, 1)
                            If StartTransaction(sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
                            If CreateARInvoice(oDv, iCount, sErrDesc) = RTN_ERROR Then
                                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling RollbackTransaction()", sFuncName, 1)
                                If RollbackTransaction(sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
                            ElseIf CreateAPInvoice(oDv, iCount, sErrDesc) = RTN_ERROR Then
                                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling RollbackTransaction()", sFuncName, 1)
                                If RollbackTransaction(sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
                            Else
                                If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling CommitTransaction()", sFuncName, 1)
                                If CommitTransaction(sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
                            End If
                        End If

                    End If
                Next
            End If

            Console.WriteLine("Disconnecting Company connection" & sCompany)
            ' The shared connection is closed before returning, and the next company reconnects
            ' the same p_oCompany through ConnectToTargetCompany.
            p_oCompany.Disconnect()
            Console.WriteLine("Company disconnected successfully")

            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Completed with SUCCESS", sFuncName, 1)
            CategorizeInvoice = RTN_SUCCESS

        Catch ex As Exception
            ' A throw from the connect step or any transaction call ends the whole company's
            ' batch. Rows after the failing one are not attempted in this run.
            sErrDesc = ex.Message
            WriteToLogFile(sErrDesc, sFuncName, 1)

            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Calling RollbackTransaction()", sFuncName, 1)
            ' A failed rollback here throws out of the function instead of returning RTN_ERROR.
            If RollbackTransaction(sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)

            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Completed with ERROR", sFuncName, 1)
            ' Main treats this value as a failed company, logs sErrDesc and moves on to the next
            ' company.
            CategorizeInvoice = RTN_ERROR
        End Try

    End Function

End Module
