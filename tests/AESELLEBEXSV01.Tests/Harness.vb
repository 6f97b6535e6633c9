' The tests share one database (setup-db.sh), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Seeds the staging table and the stand-in companies SELLEBEX and EGSB of setup-db.sh, runs the
''' built program as its users do and reads what it wrote.
''' </summary>
Module Harness
    Private Const ConnectionString As String = "Driver={PostgreSQL Unicode};Server=localhost;Port=5432;Database=sellebex;Uid=sellebex;Pwd=sellebex"

    ' Items AGFEE and LEVY are mapped as the generic agency amount and levy; BADPU is the agency
    ' amount of service type BADTAX, and its purchase tax group is no tax code. Agency code AG01
    ' names cost centre D5, whose links lead up to D1 through the lower-case d2.
    Private Const MasterData As String =
        "TRUNCATE ""OINV"", ""INV1"", ""ORIN"", ""RIN1"", ""OPCH"", ""PCH1"", ""ORPC"", ""RPC1"", ""@AE_ITEMCODEMAPPING"", ""@AE_MERCHANT_ID"", ""OPRC"", ""OITM"", ""OVTG"", ""OCRD"";" &
        "INSERT INTO ""OVTG"" VALUES ('SR6', '', 6), ('ZR', '', 0), ('TX0', '', 0);" &
        "INSERT INTO ""OITM"" (""ItemCode"", ""VatGourpSa"", ""VatGroupPu"") VALUES ('ESVC', 'SR6', 'TX0'), ('AGFEE', 'ZR', 'TX0'), ('LEVY', 'ZR', 'TX0'), ('BADPU', 'ZR', 'NOTAX');" &
        "INSERT INTO ""@AE_ITEMCODEMAPPING"" (""Code"", ""U_REVCOSTCODE"") VALUES ('ESVC', 'ESERVICE_AMOUNT'), ('AGFEE', 'AGENCY_AMOUNT'), ('LEVY', 'LEVIFEE_AMOUNT'), ('BADPU', 'AGENCY_AMOUNT-BADTAX');" &
        "INSERT INTO ""OPRC"" (""PrcCode"", ""U_AGCODE"", ""U_DIMENSION_LINK"") VALUES ('D1', NULL, NULL), ('d2', NULL, 'D1'), ('D3', NULL, 'd2'), ('D4', NULL, 'D3'), ('D5', 'AG01', 'D4');" &
        "INSERT INTO ""OCRD"" VALUES ('C-MBB', 'Merchant bank', 'C'), ('ACC9', 'Account 9', 'C');" &
        "INSERT INTO ""@AE_MERCHANT_ID"" (""Code"", ""U_SAPBPCODE"") VALUES ('MBB', 'C-MBB');"

    ''' <summary>Empties the staging table and gives both companies the same master data and no documents.</summary>
    Public Sub Reset()
        Execute("TRUNCATE public.payment_staging")
        Execute("SET search_path TO sellebex;" & MasterData)
        Execute("SET search_path TO egsb;" & MasterData)
    End Sub

    ''' <summary>Stages a row; oColumnValues alternates further column names and their values.</summary>
    Public Sub Stage(ByVal sId As String, ByVal sCompany As String, ByVal sAgency As String, ByVal sServiceType As String, ByVal ParamArray oColumnValues() As String)
        Dim oColumns As New List(Of String) From {"id", "company", "agency", "servicetype"}
        Dim oValues As New List(Of Object) From {sId, sCompany, sAgency, sServiceType}
        For i As Integer = 0 To oColumnValues.Length - 1 Step 2
            oColumns.Add(oColumnValues(i))
            oValues.Add(oColumnValues(i + 1))
        Next
        Execute("INSERT INTO public.payment_staging (""" & String.Join(""", """, oColumns) & """) VALUES (" &
            String.Join(", ", Enumerable.Repeat("?", oColumns.Count)) & ")", oValues.ToArray())
    End Sub

    ''' <summary>Runs src/bin/(this configuration)/net48/AESELLEBEXSV01.exe under mono; returns what it printed.</summary>
    Public Function RunProgram() As String
        Dim oBin As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c))
        Dim sExe As String = IO.Path.Combine(oBin.Parent.Parent.Parent.Parent.Parent.FullName, "src", "bin", oBin.Parent.Name, "net48", "AESELLEBEXSV01.exe")
        Using oProcess As Process = Process.Start(New ProcessStartInfo("mono", """" & sExe & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim sOutput As String = oProcess.StandardOutput.ReadToEnd()
            oProcess.WaitForExit()
            Return sOutput
        End Using
    End Function

    ''' <summary>The staged row of sId.</summary>
    Public Function Staged(ByVal sId As String) As DataRow
        Return Query("SELECT * FROM public.payment_staging WHERE id = ?", sId).Rows(0)
    End Function

    ''' <summary>The first column of every row of sSQL, as text.</summary>
    Public Function Texts(ByVal sSQL As String, ByVal ParamArray oValues() As Object) As String()
        Return (From oRow As DataRow In Query(sSQL, oValues).Rows Select sText = oRow(0).ToString()).ToArray()
    End Function

    Public Function Query(ByVal sSQL As String, ByVal ParamArray oValues() As Object) As DataTable
        Dim oTable As New DataTable
        Using oCon As New OdbcConnection(ConnectionString)
            Using oAdapter As New OdbcDataAdapter(NewCommand(oCon, sSQL, oValues))
                oAdapter.Fill(oTable)
            End Using
        End Using
        Return oTable
    End Function

    Public Sub Execute(ByVal sSQL As String, ByVal ParamArray oValues() As Object)
        Using oCon As New OdbcConnection(ConnectionString)
            oCon.Open()
            NewCommand(oCon, sSQL, oValues).ExecuteNonQuery()
        End Using
    End Sub

    Private Function NewCommand(ByVal oCon As OdbcConnection, ByVal sSQL As String, ByVal oValues() As Object) As OdbcCommand
        Dim oCmd As New OdbcCommand(sSQL, oCon)
        For Each oValue As Object In oValues
            oCmd.Parameters.AddWithValue("?", oValue)
        Next
        Return oCmd
    End Function
End Module
