''' <summary>
''' Checks one staged row before it is posted, rejecting it when its key values already appear on an
''' invoice in the company's OINV table or when a required passport number is blank. Validation
''' reads fixed column positions from the DataView row and picks a duplicate query by service type.
''' It runs that query through a SAPbobsCOM Recordset obtained from p_oCompany. Each rejection is
''' raised as an ArgumentException so that one Catch block handles it: that block logs the reason,
''' writes FAIL and the message to the staging table named by p_oCompDef.sTableLoad, and returns
''' RTN_ERROR.
''' </summary>
Module modProcess

#Region "Validation"
    ''' <summary>
    ''' Returns RTN_SUCCESS when the row passes, or RTN_ERROR after the row has been marked FAIL in
    ''' the staging table, with sErrDesc holding the reason. If that FAIL update itself fails, the
    ''' exception propagates to the caller instead of returning RTN_ERROR.
    ''' </summary>
    Private Function Validation(ByVal oDv As DataView, ByVal iLine As Integer, ByRef sErrDesc As String) As Long
        ' Passed to every log call and appended to the duplicate messages, so each log line and
        ' stored error names the function it came from.
        Dim sFuncName As String = "Validation"
        Dim sSQL As String = String.Empty
        Dim sID As String = String.Empty
        Dim sAgency As String = String.Empty
        Dim sMerchanID As String = String.Empty
        Dim sSumonsID As String = String.Empty
        Dim sFwid As String = String.Empty
        Dim sCoverNote As String = String.Empty
        Dim sCompoundNo As String = String.Empty
        Dim sServiceType As String = String.Empty
        Dim sImmiRef As String = String.Empty
        Dim sPPtNumber As String = String.Empty
        Dim sSTReceipt As String = String.Empty
        Dim sTransId As String = String.Empty
        Dim sQuery As String
        Dim oRecordSet As SAPbobsCOM.Recordset = Nothing

        ' The recordset is created before the Try, so a failure here goes straight to the caller
        ' without the FAIL update. Whichever query runs reuses this one object, and it is released
        ' on both the success and the error path.
        oRecordSet = p_oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Starting Function ", sFuncName, 1)

            ' Fields come from fixed column positions, so the staging layout must keep this order.
            ' Every value is trimmed and upper-cased, so ' abc-1 ' becomes 'ABC-1' and the Select
            ' Case below ignores case and stray spaces. Column 0 is the row key later used in the
            ' FAIL update.
            sID = oDv(iLine)(0).ToString.Trim.ToUpper
            sAgency = oDv(iLine)(2).ToString.Trim.ToUpper
            sServiceType = oDv(iLine)(3).ToString.Trim.ToUpper
            sSTReceipt = oDv(iLine)(4).ToString.Trim.ToUpper
            sMerchanID = oDv(iLine)(24).ToString.Trim.ToUpper
            sSumonsID = oDv(iLine)(26).ToString.Trim.ToUpper
            sCompoundNo = oDv(iLine)(38).ToString.Trim.ToUpper
            sCoverNote = oDv(iLine)(63).ToString.Trim.ToUpper
            sImmiRef = oDv(iLine)(68).ToString.Trim.ToUpper
            sFwid = oDv(iLine)(70).ToString.Trim.ToUpper
            sTransId = oDv(iLine)(71).ToString.Trim.ToUpper
            sPPtNumber = oDv(iLine)(48).ToString.Trim.ToUpper

            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Service type is " & sServiceType.ToUpper, sFuncName, 1)

            ' A service type not listed below gets no check at all and falls through to return RTN_SUCCESS.
            Select Case sServiceType.ToUpper
                ' For receipt-based services, the row counts as a duplicate when any invoice
                ' already carries the same receipt number in U_AI_InvRefNo.
                Case "BOOKING", "CDL", "LDL", "RTX", "STMS", "ETMS"
                    If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Checking Receipt No " & sSTReceipt.ToUpper, sFuncName, 1)
                    ' Both sides are upper-cased, so 'r100' matches an existing 'R100'. Single
                    ' quotes are doubled, so O'NEIL becomes O''NEIL and stays one SQL string
                    ' literal. The company database name prefixes the table to address its schema.
                    sSQL = "SELECT ""U_AI_InvRefNo"" FROM " & p_oCompany.CompanyDB & ".""OINV"" WHERE UPPER(""U_AI_InvRefNo"") = '" & sSTReceipt.ToUpper.Replace("'", "''") & "' "
                    If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Executing SQL " & sSQL, sFuncName, 1)

                    oRecordSet.DoQuery(sSQL)
                    ' A single matching invoice is enough to reject. Throwing hands control to the
                    ' Catch, which stores this message against the row.
                    If oRecordSet.RecordCount > 0 Then
                        sErrDesc = "RECEIPTNO ::" & sSTReceipt & " already exist in SAP. Function " & sFuncName
                        Throw New ArgumentException(sErrDesc)
                    End If

                ' JPJSUMMONS needs both NumAtCard and U_TRANS_ID to match on the same invoice; a
                ' row matching only one of them passes.
                Case "JPJSUMMONS"
                    If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Checking Merchant id " & sMerchanID.ToUpper & " and Transid " & sTransId, sFuncName, 1)
                    sSQL = "SELECT DISTINCT ""NumAtCard"" AS ""MERCHANTID"",""U_TRANS_ID"" AS ""TRANSID"" FROM " & p_oCompany.CompanyDB & ".""OINV""  WHERE UPPER(""NumAtCard"") = '" & sMerchanID.ToUpper.Replace("'", "''") & "' AND UPPER(""U_TRANS_ID"") = '" & sTransId.ToUpper.Replace("'", "''") & "'"
                    If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Executing SQL " & sSQL, sFuncName, 1)

                    oRecordSet.DoQuery(sSQL)
                    If oRecordSet.RecordCount > 0 Then
                        sErrDesc = "MERCHANTID ::" & sMerchanID & " and TRANSID ::" & sTransId & " already exist in SAP. Function " & sFuncName
                        Throw New ArgumentException(sErrDesc)
                    End If
                ' These services check the merchant id alone, so any invoice whose NumAtCard
                ' equals it rejects the row.
                Case "ZAKAT", "ASSESSMENT", "JIM", "JPN", "ZAKATPPZ", "ZAKATLZS", "ZAKATPKZP", "ZAKATMAINJ", _
                     "ZAKATPZNS", "ZAKATMAIP", "ZAKATJZNK", "ZAKATMAIK"
                    If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Checking Merchant id " & sMerchanID.ToUpper, sFuncName, 1)
                    sSQL = "SELECT DISTINCT ""NumAtCard"" AS ""MERCHANTID"" FROM " & p_oCompany.CompanyDB & ".""OINV"" WHERE UPPER(""NumAtCard"") = '" & sMerchanID.ToUpper.Replace("'", "''") & "' "
                    If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Executing SQL " & sSQL, sFuncName, 1)

                    oRecordSet.DoQuery(sSQL)
                    If oRecordSet.RecordCount > 0 Then
                        sErrDesc = "MERCHANTID ::" & sMerchanID & " already exist in SAP. Function " & sFuncName
                        Throw New ArgumentException(sErrDesc)
                    End If

                Case "MAIDPR"
                    ' Only IMMI rows without an immigration reference in column 68 are checked.
                    ' For any other agency, or when that reference is present, a MAIDPR row passes
                    ' without a query.
                    If sAgency.ToUpper = "IMMI" And sImmiRef = "" Then
                        ' A blank passport rejects the row before any query runs. The message is
                        ' written to the normal log here and again by the Catch.
                        If sPPtNumber = "" Then
                            sErrDesc = "Passport No. column value should not be null"
                            Call WriteToLogFile(sErrDesc, sFuncName, 1)
                            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug(sErrDesc, sFuncName, 1)
                            Throw New ArgumentException(sErrDesc)
                        Else
                            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Checking Merchant id " & sMerchanID.ToUpper, sFuncName, 1)
                            sSQL = "SELECT DISTINCT ""NumAtCard"" AS ""MERCHANTID"" FROM " & p_oCompany.CompanyDB & ".""OINV"" WHERE UPPER(""NumAtCard"") = '" & sMerchanID.ToUpper.Replace("'", "''") & "' "
                            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Executing SQL " & sSQL, sFuncName, 1)

                            oRecordSet.DoQuery(sSQL)
                            If oRecordSet.RecordCount > 0 Then
                                sErrDesc = "MERCHANTID ::" & sMerchanID & " already exist in SAP. Function " & sFuncName
                                Throw New ArgumentException(sErrDesc)
                            End If
                        End If
                    End If

                ' PDRM treats the row as a duplicate only when merchant id and U_SUMMONSID match
                ' together on one invoice.
                Case "PDRM"
                    If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Checking Merchant id " & sMerchanID.ToUpper & " and SummonsId " & sSumonsID.ToUpper, sFuncName, 1)
                    sSQL = "SELECT DISTINCT ""NumAtCard"" AS ""MERCHANTID"",""U_SUMMONSID"" AS ""SUMMONSID"" FROM " & p_oCompany.CompanyDB & ".""OINV""  WHERE UPPER(""NumAtCard"") = '" & sMerchanID.ToUpper.Replace("'", "''") & "' AND UPPER(""U_SUMMONSID"") = '" & sSumonsID.ToUpper.Replace("'", "''") & "' "
                    If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Executing SQL " & sSQL, sFuncName, 1)

                    oRecordSet.DoQuery(sSQL)
                    If oRecordSet.RecordCount > 0 Then
                        sErrDesc = "MERCHANTID ::" & sMerchanID & " and SUMMONSID ::" & sSumonsID & " already exist in SAP. Function " & sFuncName
                        Throw New ArgumentException(sErrDesc)
                    End If

                ' COMPOUND pairs the merchant id with U_COMPNO, and both must match on the same
                ' invoice.
                Case "COMPOUND"
                    If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Checking Merchant id " & sMerchanID.ToUpper & " and Compound no " & sCompoundNo.ToUpper, sFuncName, 1)
                    sSQL = "SELECT DISTINCT ""NumAtCard"" AS ""MERCHANTID"",""U_COMPNO"" AS ""COMPOUNDNO"" FROM " & p_oCompany.CompanyDB & ".""OINV""  WHERE UPPER(""NumAtCard"") = '" & sMerchanID.ToUpper.Replace("'", "''") & "' AND UPPER(""U_COMPNO"") = '" & sCompoundNo.ToUpper.Replace("'", "''") & "' "
                    If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Executing SQL " & sSQL, sFuncName, 1)

                    oRecordSet.DoQuery(sSQL)
                    If oRecordSet.RecordCount > 0 Then
                        sErrDesc = "MERCHANTID ::" & sMerchanID & " and COMPOUNDNO ::" & sCompoundNo & " already exist in SAP. Function " & sFuncName
                        Throw New ArgumentException(sErrDesc)
                    End If

                Case "FOREIGN WORKER", "PATI"
                    ' IMMI rows are checked only when the immigration reference is empty; with a
                    ' reference present the row passes without a query.
                    If sAgency.ToUpper = "IMMI" Then
                        If sImmiRef = "" Then

                            ' The blank-passport rule applies to FOREIGN WORKER only. A PATI row
                            ' with a blank passport falls to the Else and gets the merchant id
                            ' plus FWID query.
                            If sServiceType.ToUpper = "FOREIGN WORKER" AndAlso sPPtNumber = "" Then
                                sErrDesc = "Passport No. column value should not be null"
                                Call WriteToLogFile(sErrDesc, sFuncName, 1)
                                If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug(sErrDesc, sFuncName, 1)
                                Throw New ArgumentException(sErrDesc)
                            Else
                                If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Checking Merchant id " & sMerchanID.ToUpper & " and fwid " & sFwid.ToUpper, sFuncName, 1)
                                sSQL = "SELECT DISTINCT ""NumAtCard"" AS ""MERCHANTID"",""U_FWID"" AS ""FWID"" FROM " & p_oCompany.CompanyDB & ".""OINV""  WHERE UPPER(""NumAtCard"") = '" & sMerchanID.ToUpper.Replace("'", "''") & "' AND UPPER(""U_FWID"") = '" & sFwid.ToUpper.Replace("'", "''") & "' "
                                If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Executing SQL " & sSQL, sFuncName, 1)

                                oRecordSet.DoQuery(sSQL)
                                If oRecordSet.RecordCount > 0 Then
                                    sErrDesc = "MERCHANTID ::" & sMerchanID & " and FWID ::" & sFwid & " already exist in SAP. Function " & sFuncName
                                    Throw New ArgumentException(sErrDesc)
                                End If
                            End If
                        End If
                    Else
                        ' Agencies other than IMMI always get the merchant id plus U_FWID check,
                        ' whatever the immigration reference or passport holds.
                        If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Checking Merchant id " & sMerchanID.ToUpper & " and fwid " & sFwid.ToUpper, sFuncName, 1)
                        sSQL = "SELECT DISTINCT ""NumAtCard"" AS ""MERCHANTID"",""U_FWID"" AS ""FWID"" FROM " & p_oCompany.CompanyDB & ".""OINV""  WHERE UPPER(""NumAtCard"") = '" & sMerchanID.ToUpper.Replace("'", "''") & "' AND UPPER(""U_FWID"") = '" & sFwid.ToUpper.Replace("'", "''") & "' "
                        If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Executing SQL " & sSQL, sFuncName, 1)

                        oRecordSet.DoQuery(sSQL)
                        If oRecordSet.RecordCount > 0 Then
                            sErrDesc = "MERCHANTID ::" & sMerchanID & " and FWID ::" & sFwid & " already exist in SAP. Function " & sFuncName
                            Throw New ArgumentException(sErrDesc)
                        End If
                    End If

                ' VEHICLE INSURANCE pairs the merchant id with U_COVERNOTENO, and both must match
                ' on the same invoice.
                Case "VEHICLE INSURANCE"
                    If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Checking Merchant id " & sMerchanID.ToUpper & " and CoverNote NO " & sCoverNote.ToUpper, sFuncName, 1)
                    sSQL = "SELECT DISTINCT ""NumAtCard"" AS ""MERCHANTID"",""U_COVERNOTENO"" AS ""COVERNOTENO"" FROM " & p_oCompany.CompanyDB & ".""OINV""  WHERE UPPER(""NumAtCard"") = '" & sMerchanID.ToUpper.Replace("'", "''") & "' AND UPPER(""U_COVERNOTENO"") = '" & sCoverNote.ToUpper.Replace("'", "''") & "' "
                    If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Executing SQL " & sSQL, sFuncName, 1)

                    oRecordSet.DoQuery(sSQL)
                    If oRecordSet.RecordCount > 0 Then
                        sErrDesc = "MERCHANTID ::" & sMerchanID & " and COVERNOTENO ::" & sCoverNote & " already exist in SAP. Function " & sFuncName
                        Throw New ArgumentException(sErrDesc)
                    End If

            End Select

            ' The success path releases the recordset here; the Catch has its own release for rows
            ' that were rejected or whose query failed.
            If System.Runtime.InteropServices.Marshal.IsComObject(oRecordSet) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)

            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Completed with SUCCESS", sFuncName, 1)
            ' Reached both when a checked service found no duplicate and when the service type,
            ' agency or reference branch ran no query at all.
            Validation = RTN_SUCCESS
        Catch ex As Exception
            ' ex.Message replaces sErrDesc. For a rejected row it is the message built above; for
            ' a DoQuery or COM failure it is that error's own text, so the stored reason always
            ' reflects what actually stopped the row.
            sErrDesc = ex.Message
            Call WriteToLogFile(sErrDesc, sFuncName, 1)
            If System.Runtime.InteropServices.Marshal.IsComObject(oRecordSet) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
            ' Marks the staging row keyed by column 0 as FAIL and stores the message and the
            ' current time. Quotes in the message and the ID are doubled, because a message can
            ' quote a receipt or merchant value containing an apostrophe. The error column name
            ' holds a space, so it is double-quoted.
            sQuery = "UPDATE public." & p_oCompDef.sTableLoad & "  SET Status = 'FAIL', ""Error Message"" = '" & sErrDesc.Replace("'", "''") & "',SyncDate = NOW()  WHERE ID = '" & sID.Replace("'", "''") & "'"
            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Executing SQL " & sQuery, sFuncName, 1)

            ' ExecuteNonQuery must report RTN_SUCCESS. Otherwise the row stays unmarked, and
            ' sErrDesc carries whatever that call wrote, not the validation message.
            If ExecuteNonQuery(sQuery, sErrDesc) <> RTN_SUCCESS Then Throw New ArgumentException(sErrDesc)
            ' Logged only once the FAIL update has reported RTN_SUCCESS, since a failed update
            ' leaves through the throw above.
            If p_iDebugMode = DEBUG_ON Then Call WriteToLogFile_Debug("Completed with ERROR", sFuncName, 1)
            Validation = RTN_ERROR
        End Try
    End Function
#End Region

End Module
