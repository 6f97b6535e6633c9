Module modCommon

#Region "Global Variable"

    ''' <summary>The settings of App.config, loaded once by Main.</summary>
    Public Structure CompanyDefault
        Public sIntegrationDB As String
        Public sHANADB As String
        Public sSAPServer As String
        Public sSAPDBUser As String
        Public sSAPDBPwd As String
        Public sSAPUser As String
        Public sSAPPwd As String
        Public sTableLoad As String
        Public sEserviceTax As String
        Public sBookingCostCenter As String
    End Structure

    Public Const RTN_SUCCESS As Long = 1
    Public Const RTN_ERROR As Long = 0
    Public Const DEBUG_ON As Integer = 1

    Public p_iDebugMode As Integer
    Public p_oCompDef As CompanyDefault
    Public p_oCompany As SAPbobsCOM.Company

#End Region

#Region "Log files"

    ''' <summary>Appends a dated line to ErrorLog.txt beside the program.</summary>
    Public Sub WriteToLogFile(ByVal sText As String, ByVal sFuncName As String, Optional ByVal iLevel As Integer = 0)
        WriteLine("ErrorLog.txt", sText, sFuncName)
    End Sub

    ''' <summary>Appends a dated line to DebugLog.txt beside the program; callers check DebugMode.</summary>
    Public Sub WriteToLogFile_Debug(ByVal sText As String, ByVal sFuncName As String, Optional ByVal iLevel As Integer = 0)
        WriteLine("DebugLog.txt", sText, sFuncName)
    End Sub

    Private Sub WriteLine(ByVal sFile As String, ByVal sText As String, ByVal sFuncName As String)
        IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sFile),
            Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & sFuncName & "  " & sText & Environment.NewLine)
    End Sub

#End Region

#Region "SAP company"

    ''' <summary>
    ''' Connects a new Company to sCompany with the DI API login of the settings. Returns
    ''' RTN_SUCCESS, or RTN_ERROR with the DI API's message in sErrDesc.
    ''' </summary>
    Public Function ConnectToTargetCompany(ByRef oCompany As SAPbobsCOM.Company, ByVal sCompany As String, ByRef sErrDesc As String) As Long
        Dim sFuncName As String = "ConnectToTargetCompany"
        Dim iErrCode As Integer

        Try
            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Starting Function", sFuncName)
            oCompany = New SAPbobsCOM.Company
            oCompany.Server = p_oCompDef.sSAPServer
            oCompany.CompanyDB = sCompany
            oCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB
            oCompany.DbUserName = p_oCompDef.sSAPDBUser
            oCompany.DbPassword = p_oCompDef.sSAPDBPwd
            oCompany.UserName = p_oCompDef.sSAPUser
            oCompany.Password = p_oCompDef.sSAPPwd

            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Connecting to company " & sCompany, sFuncName)
            If oCompany.Connect() <> 0 Then
                oCompany.GetLastError(iErrCode, sErrDesc)
                Throw New ArgumentException(sErrDesc)
            End If

            If p_iDebugMode = DEBUG_ON Then WriteToLogFile_Debug("Completed with SUCCESS", sFuncName)
            ConnectToTargetCompany = RTN_SUCCESS
        Catch ex As Exception
            sErrDesc = ex.Message
            WriteToLogFile(sErrDesc, sFuncName)
            ConnectToTargetCompany = RTN_ERROR
        End Try
    End Function

    ''' <summary>First field of the first row of sSQL on p_oCompany, 0 when there is none.</summary>
    Public Function GetDoubleValue(ByVal sSQL As String) As Double
        Dim oRs As SAPbobsCOM.Recordset = p_oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRs.DoQuery(sSQL)
        If oRs.RecordCount > 0 Then Return oRs.Fields.Item(0).Value
        Return 0
    End Function

    Public Function StartTransaction(ByRef sErrDesc As String) As Long
        Try
            p_oCompany.StartTransaction()
            StartTransaction = RTN_SUCCESS
        Catch ex As Exception
            sErrDesc = ex.Message
            WriteToLogFile(sErrDesc, "StartTransaction")
            StartTransaction = RTN_ERROR
        End Try
    End Function

    Public Function CommitTransaction(ByRef sErrDesc As String) As Long
        Return EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, "CommitTransaction", sErrDesc)
    End Function

    Public Function RollbackTransaction(ByRef sErrDesc As String) As Long
        Return EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, "RollbackTransaction", sErrDesc)
    End Function

    ''' <summary>
    ''' Ends the open transaction of p_oCompany; with none open there is nothing to end. Returns
    ''' RTN_SUCCESS, or RTN_ERROR with the message in sErrDesc.
    ''' </summary>
    Private Function EndTransaction(ByVal eEnd As SAPbobsCOM.BoWfTransOpt, ByVal sFuncName As String, ByRef sErrDesc As String) As Long
        Try
            If p_oCompany.InTransaction Then p_oCompany.EndTransaction(eEnd)
            EndTransaction = RTN_SUCCESS
        Catch ex As Exception
            sErrDesc = ex.Message
            WriteToLogFile(sErrDesc, sFuncName)
            EndTransaction = RTN_ERROR
        End Try
    End Function

#End Region

#Region "Databases"

    ''' <summary>The rows of sSQL on the HANADB connection, with oValues as its ? parameters.</summary>
    Public Function ExecuteQueryReturnDataTable_HANA(ByVal sSQL As String, ByVal sCompanyDB As String, ByVal ParamArray oValues() As Object) As DataTable
        Return Fill(p_oCompDef.sHANADB, sSQL, oValues).Tables(0)
    End Function

    ''' <summary>The rows of sSQL on the integration database.</summary>
    Public Function GetDataSet(ByVal sSQL As String) As DataSet
        Return Fill(p_oCompDef.sIntegrationDB, sSQL, {})
    End Function

    ''' <summary>
    ''' Runs sSQL on the integration database with oValues as its ? parameters. Returns RTN_SUCCESS,
    ''' or RTN_ERROR with the message in sErrDesc.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal sSQL As String, ByRef sErrDesc As String, ByVal ParamArray oValues() As Object) As Long
        Try
            Using oCon As New OdbcConnection(p_oCompDef.sIntegrationDB)
                oCon.Open()
                NewCommand(oCon, sSQL, oValues).ExecuteNonQuery()
            End Using
            ExecuteNonQuery = RTN_SUCCESS
        Catch ex As Exception
            sErrDesc = ex.Message
            WriteToLogFile(sErrDesc, "ExecuteNonQuery")
            ExecuteNonQuery = RTN_ERROR
        End Try
    End Function

    Private Function Fill(ByVal sConnection As String, ByVal sSQL As String, ByVal oValues() As Object) As DataSet
        Dim oDs As New DataSet
        Using oCon As New OdbcConnection(sConnection)
            Using oAdapter As New OdbcDataAdapter(NewCommand(oCon, sSQL, oValues))
                oAdapter.Fill(oDs)
            End Using
        End Using
        Return oDs
    End Function

    Private Function NewCommand(ByVal oCon As OdbcConnection, ByVal sSQL As String, ByVal oValues() As Object) As OdbcCommand
        Dim oCmd As New OdbcCommand(sSQL, oCon)
        For Each oValue As Object In oValues
            oCmd.Parameters.AddWithValue("?", If(oValue, DBNull.Value))
        Next
        Return oCmd
    End Function

#End Region

End Module
