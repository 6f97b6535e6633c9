' Stand-in for SAP Business One's DI API (SAPbobsCOM), which cannot be had here. It holds only the
' members AE_SELLEBEX_SV01 calls and keeps each company in a PostgreSQL schema named as CompanyDB
' (Company.sql creates one), reached through ODBC: Company.Server is the connection string.

Public Enum BoObjectTypes
    oBusinessPartners = 2
    oInvoices = 13
    oCreditNotes = 14
    oPurchaseInvoices = 18
    oPurchaseCreditNotes = 19
    BoRecordset = 300
End Enum

Public Enum BoCardTypes
    cCustomer
    cSupplier
End Enum

Public Enum BoDataServerTypes
    dst_HANADB
End Enum

Public Enum BoWfTransOpt
    wf_Commit
    wf_RollBack
End Enum

Public Class Company
    Public Property Server As String
    Public Property CompanyDB As String
    Public Property DbServerType As BoDataServerTypes
    Public Property DbUserName As String
    Public Property DbPassword As String
    Public Property UserName As String
    Public Property Password As String

    Private oConnection As OdbcConnection
    Private oTransaction As OdbcTransaction
    Private iLastError As Integer
    Private sLastError As String = String.Empty
    Private sNewObjectKey As String = String.Empty

    ''' <summary>Opens the connection and sets search_path to the company's schema; -1 when none.</summary>
    Public Function Connect() As Integer
        Try
            ' Unlike the DI API, where Server names the database server and Connect also signs in
            ' with UserName and Password, this stub treats Server as an ODBC connection string and
            ' ignores the user, password and server-type properties.
            oConnection = New OdbcConnection(Server)
            oConnection.Open()
            If Query("SELECT set_config('search_path', nspname, false) FROM pg_namespace WHERE nspname = lower(?)", CompanyDB).Rows.Count = 0 Then
                Disconnect()
                Return SetError("Company database " & CompanyDB & " does not exist")
            End If
            Return 0
        Catch ex As Exception
            oConnection = Nothing
            Return SetError(ex.Message)
        End Try
    End Function

    Public ReadOnly Property Connected As Boolean
        Get
            Return oConnection IsNot Nothing
        End Get
    End Property

    Public Sub Disconnect()
        If InTransaction Then EndTransaction(BoWfTransOpt.wf_RollBack)
        If oConnection IsNot Nothing Then oConnection.Close()
        oConnection = Nothing
    End Sub

    Public Function GetBusinessObject(ByVal Object_Type As BoObjectTypes) As Object
        Select Case Object_Type
            Case BoObjectTypes.BoRecordset
                Return New Recordset(Me)
            Case BoObjectTypes.oBusinessPartners
                Return New BusinessPartners(Me)
            Case Else
                ' Every type other than a recordset or business partner goes to Documents, which
                ' throws NotSupportedException for anything but the four invoice and credit note
                ' types, whereas the DI API supplies many more objects here.
                Return New Documents(Me, Object_Type)
        End Select
    End Function

    Public Sub StartTransaction()
        oTransaction = oConnection.BeginTransaction()
    End Sub

    Public Sub EndTransaction(ByVal EndType As BoWfTransOpt)
        If EndType = BoWfTransOpt.wf_Commit Then oTransaction.Commit() Else oTransaction.Rollback()
        oTransaction = Nothing
    End Sub

    Public ReadOnly Property InTransaction As Boolean
        Get
            Return oTransaction IsNot Nothing
        End Get
    End Property

    Public Sub GetLastError(ByRef errCode As Integer, ByRef errMsg As String)
        errCode = iLastError
        errMsg = sLastError
    End Sub

    Public Function GetLastErrorDescription() As String
        Return sLastError
    End Function

    Public Function GetNewObjectKey() As String
        Return sNewObjectKey
    End Function

    Public Sub GetNewObjectCode(ByRef Code As String)
        Code = sNewObjectKey
    End Sub

    ''' <summary>Runs sSQL on the company's connection, inside the open transaction if any.</summary>
    Friend Function Query(ByVal sSQL As String, ByVal ParamArray oValues() As Object) As DataTable
        Dim oTable As New DataTable
        Using oAdapter As New OdbcDataAdapter(NewCommand(sSQL, oValues))
            oAdapter.Fill(oTable)
        End Using
        Return oTable
    End Function

    Friend Sub Insert(ByVal sTable As String, ByVal oColumns As IList(Of String), ByVal oValues As IList(Of Object))
        Dim sSQL As String = "INSERT INTO """ & sTable & """ (""" & String.Join(""", """, oColumns) & """) VALUES (" &
            String.Join(", ", Enumerable.Repeat("?", oColumns.Count)) & ")"
        NewCommand(sSQL, oValues.ToArray()).ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Runs the inserts of one Add as a whole: in its own transaction, or behind a savepoint inside
    ''' the caller's, so a failed Add leaves nothing and the caller's transaction goes on. Returns 0,
    ''' or -1 with the database's message as the last error.
    ''' </summary>
    Friend Function AddObject(ByVal oInserts As Func(Of String)) As Integer
        Dim bOwn As Boolean = Not InTransaction
        Try
            If bOwn Then StartTransaction() Else Query("SAVEPOINT di_add")
            Dim sKey As String = oInserts()
            If bOwn Then EndTransaction(BoWfTransOpt.wf_Commit)
            sNewObjectKey = sKey
            Return 0
        Catch ex As Exception
            If bOwn Then EndTransaction(BoWfTransOpt.wf_RollBack) Else Query("ROLLBACK TO SAVEPOINT di_add")
            ' Every failure is reported as code -1 with the database's message, unlike the DI API,
            ' which returns distinct error codes.
            Return SetError(ex.Message)
        End Try
    End Function

    Private Function NewCommand(ByVal sSQL As String, ByVal oValues() As Object) As OdbcCommand
        Dim oCommand As New OdbcCommand(sSQL, oConnection, oTransaction)
        For Each oValue As Object In oValues
            If TypeOf oValue Is String AndAlso oValue = "" Then oValue = Nothing
            oCommand.Parameters.AddWithValue("?", If(oValue, DBNull.Value))
        Next
        Return oCommand
    End Function

    Private Function SetError(ByVal sMessage As String) As Integer
        iLastError = -1
        sLastError = sMessage
        Return iLastError
    End Function
End Class

Public Class Field
    Public Property Value As Object
End Class

''' <summary>The fields of a recordset's current row, or a document's user fields by name.</summary>
Public Class Fields
    Private ReadOnly oRecordset As Recordset
    Friend ReadOnly UserValues As New Dictionary(Of String, Field)

    Friend Sub New(ByVal oRecordset As Recordset)
        Me.oRecordset = oRecordset
    End Sub

    Public Function Item(ByVal Index As Object) As Field
        If oRecordset IsNot Nothing Then Return New Field With {.Value = oRecordset.ValueOf(Index)}
        If Not UserValues.ContainsKey(Index) Then UserValues(Index) = New Field
        Return UserValues(Index)
    End Function
End Class

Public Class Recordset
    Private ReadOnly oCompany As Company
    Private oTable As New DataTable
    Private iRow As Integer

    Friend Sub New(ByVal oCompany As Company)
        Me.oCompany = oCompany
        Fields = New Fields(Me)
    End Sub

    Public ReadOnly Property Fields As Fields

    Public Sub DoQuery(ByVal QueryStr As String)
        oTable = oCompany.Query(QueryStr)
        iRow = 0
    End Sub

    Public ReadOnly Property RecordCount As Integer
        Get
            Return oTable.Rows.Count
        End Get
    End Property

    Public ReadOnly Property BoF As Boolean
        Get
            Return oTable.Rows.Count = 0
        End Get
    End Property

    Public ReadOnly Property EoF As Boolean
        Get
            Return iRow >= oTable.Rows.Count
        End Get
    End Property

    Public Sub MoveFirst()
        iRow = 0
    End Sub

    Public Sub MoveNext()
        iRow += 1
    End Sub

    ''' <summary>A NULL reads as "" for text and 0 for other columns.</summary>
    Friend Function ValueOf(ByVal Index As Object) As Object
        Dim oColumn As DataColumn = If(TypeOf Index Is String, oTable.Columns(Index), oTable.Columns(CInt(Index)))
        Dim oValue As Object = oTable.Rows(iRow)(oColumn)
        If Not IsDBNull(oValue) Then Return oValue
        If oColumn.DataType Is GetType(String) Then Return String.Empty
        Return 0
    End Function
End Class

Public Class UserFields
    Public ReadOnly Property Fields As New Fields(Nothing)
End Class

''' <summary>One document line; Add appends a new line, which Documents.Lines then returns.</summary>
Public Class Document_Lines
    Private ReadOnly oLines As List(Of Document_Lines)

    Friend Sub New(ByVal oLines As List(Of Document_Lines))
        Me.oLines = oLines
        oLines.Add(Me)
    End Sub

    Public Property ItemCode As String
    Public Property Quantity As Double
    Public Property UnitPrice As Double
    Public Property VatGroup As String
    Public Property AccountCode As String
    Public Property CostingCode As String
    Public Property CostingCode2 As String
    Public Property CostingCode3 As String
    Public Property CostingCode4 As String
    Public Property CostingCode5 As String
    Public Property BaseType As Integer?
    Public Property BaseEntry As Integer?
    Public Property BaseLine As Integer?

    Public Sub Add()
        Dim oLine As New Document_Lines(oLines)
    End Sub
End Class

''' <summary>A/R and A/P invoices and credit notes: a header table and its lines table.</summary>
Public Class Documents
    Private ReadOnly oCompany As Company
    Private ReadOnly sHeader As String
    Private ReadOnly sLines As String
    Private ReadOnly oLines As New List(Of Document_Lines)

    Friend Sub New(ByVal oCompany As Company, ByVal eType As BoObjectTypes)
        Me.oCompany = oCompany
        Select Case eType
            Case BoObjectTypes.oInvoices
                sHeader = "OINV" : sLines = "INV1"
            Case BoObjectTypes.oCreditNotes
                sHeader = "ORIN" : sLines = "RIN1"
            Case BoObjectTypes.oPurchaseInvoices
                sHeader = "OPCH" : sLines = "PCH1"
            Case BoObjectTypes.oPurchaseCreditNotes
                sHeader = "ORPC" : sLines = "RPC1"
            Case Else
                Throw New NotSupportedException("Object type " & eType.ToString())
        End Select
        Dim oLine As New Document_Lines(oLines)
    End Sub

    Public Property DocEntry As Integer
    Public Property DocNum As Integer
    Public Property CardCode As String
    Public Property NumAtCard As String
    Public Property DocDate As Date = Today
    Public Property BPL_IDAssignedToInvoice As Integer
    Public Property Comments As String
    Public Property JournalMemo As String
    Public ReadOnly Property UserFields As New UserFields

    Public ReadOnly Property Lines As Document_Lines
        Get
            Return oLines(oLines.Count - 1)
        End Get
    End Property

    ''' <summary>Inserts the header, its user fields and every line; DocEntry and DocNum are the next number.</summary>
    Public Function Add() As Integer
        Return oCompany.AddObject(
            Function()
                ' DocEntry and DocNum both come from the highest DocEntry plus one, not from a
                ' numbering series as in the DI API, and no business rule such as an existing
                ' CardCode is checked before the insert.
                Dim iEntry As Integer = oCompany.Query("SELECT COALESCE(MAX(""DocEntry""), 0) + 1 FROM """ & sHeader & """").Rows(0)(0)
                Dim oColumns As New List(Of String) From {"DocEntry", "DocNum", "CardCode", "NumAtCard", "DocDate", "BPLId", "Comments", "JournalMemo"}
                Dim oValues As New List(Of Object) From {iEntry, iEntry, CardCode, NumAtCard, DocDate.Date, BPL_IDAssignedToInvoice, Comments, JournalMemo}
                For Each oUserField In UserFields.Fields.UserValues
                    oColumns.Add(oUserField.Key)
                    oValues.Add(oUserField.Value.Value)
                Next
                oCompany.Insert(sHeader, oColumns, oValues)
                For iLine As Integer = 0 To oLines.Count - 1
                    With oLines(iLine)
                        oCompany.Insert(sLines, {"DocEntry", "LineNum", "ItemCode", "Quantity", "Price", "VatGroup", "AcctCode", "OcrCode", "OcrCode2", "OcrCode3", "OcrCode4", "OcrCode5", "BaseType", "BaseEntry", "BaseLine"},
                            {iEntry, iLine, .ItemCode, .Quantity, .UnitPrice, .VatGroup, .AccountCode, .CostingCode, .CostingCode2, .CostingCode3, .CostingCode4, .CostingCode5, .BaseType, .BaseEntry, .BaseLine})
                    End With
                Next
                Return iEntry.ToString()
            End Function)
    End Function

    Public Function GetByKey(ByVal DocEntry As Integer) As Boolean
        Dim oTable As DataTable = oCompany.Query("SELECT ""DocNum"" FROM """ & sHeader & """ WHERE ""DocEntry"" = ?", DocEntry)
        If oTable.Rows.Count = 0 Then Return False
        Me.DocEntry = DocEntry
        ' Only DocNum is loaded here, while the DI API's GetByKey fills every header and line
        ' property of the document.
        DocNum = oTable.Rows(0)(0)
        Return True
    End Function
End Class

Public Class BusinessPartners
    Private ReadOnly oCompany As Company

    Friend Sub New(ByVal oCompany As Company)
        Me.oCompany = oCompany
    End Sub

    Public Property CardCode As String
    Public Property CardName As String
    Public Property CardType As BoCardTypes

    Public Function GetByKey(ByVal CardCode As String) As Boolean
        Dim oTable As DataTable = oCompany.Query("SELECT ""CardName"", ""CardType"" FROM ""OCRD"" WHERE ""CardCode"" = ?", CardCode)
        If oTable.Rows.Count = 0 Then Return False
        Me.CardCode = CardCode
        CardName = oTable.Rows(0)(0).ToString()
        ' Any stored card type other than S reads as a customer, and only name and type are
        ' loaded; the DI API loads every partner field and also has a lead card type.
        CardType = If(oTable.Rows(0)(1).ToString() = "S", BoCardTypes.cSupplier, BoCardTypes.cCustomer)
        Return True
    End Function

    Public Function Add() As Integer
        Return oCompany.AddObject(
            Function()
                oCompany.Insert("OCRD", {"CardCode", "CardName", "CardType"}, {CardCode, CardName, If(CardType = BoCardTypes.cSupplier, "S", "C")})
                Return CardCode
            End Function)
    End Function
End Class
