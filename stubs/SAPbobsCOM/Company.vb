' Stand-in for the ERP's DI API Company object and its deposit service. The DI API is a COM server of
' the ERP and is not to be had here. Connect opens the company database with Npgsql; what the
' business objects add is checked as the ERP would, numbered, and printed on one line. Licensing,
' the ERP user and the server type are stored only.

Public Class Company
    Private _connection As NpgsqlConnection
    Private _lastKey As Integer
    Private _newObjectCode As String = ""
    Private _errCode As Integer
    Private _errMsg As String = ""

    Public Property LicenseServer As String
    Public Property UserName As String
    Public Property Password As String
    Public Property language As BoSuppLangs
    Public Property DbServerType As BoDataServerTypes
    ''' <summary>The database host, which may carry ":port".</summary>
    Public Property Server As String
    Public Property CompanyDB As String
    Public Property DbUserName As String
    Public Property DbPassword As String

    Public ReadOnly Property Connected As Boolean
        Get
            Return _connection IsNot Nothing
        End Get
    End Property

    Public Function Connect() As Integer
        Disconnect()
        Dim builder As New NpgsqlConnectionStringBuilder With {.Host = Server, .Database = CompanyDB, .Username = DbUserName, .Password = DbPassword}
        Dim connection As New NpgsqlConnection(builder.ConnectionString)
        Try
            connection.Open()
            _connection = connection
            Return 0
        Catch ex As Exception
            connection.Dispose()
            Return SetError(ex.Message)
        End Try
    End Function

    Public Sub Disconnect()
        If _connection IsNot Nothing Then
            _connection.Dispose()
            _connection = Nothing
        End If
    End Sub

    Public Sub GetLastError(ByRef errCode As Integer, ByRef errMsg As String)
        errCode = _errCode
        errMsg = _errMsg
    End Sub

    ''' <summary>The key of the last object that was added.</summary>
    Public Sub GetNewObjectCode(ByRef code As String)
        code = _newObjectCode
    End Sub

    Public Function GetBusinessObject(ByVal objectType As BoObjectTypes) As Object
        Select Case objectType
            Case BoObjectTypes.oBusinessPartners
                Return New BusinessPartners(Me)
            Case BoObjectTypes.oIncomingPayments
                Return New Payments(Me, objectType)
            Case BoObjectTypes.oJournalEntries
                Return New JournalEntries()
            Case BoObjectTypes.oStockTransfer, BoObjectTypes.oStockTransferDraft
                Return New StockTransfer(Me, objectType)
            Case Else
                Return New Documents(Me, objectType)
        End Select
    End Function

    Public Function GetCompanyService() As CompanyService
        Return New CompanyService(Me)
    End Function

    Friend Function HasBusinessPartner(ByVal cardCode As String) As Boolean
        Using command As New NpgsqlCommand("SELECT count(*) FROM dbo.ocrd WHERE cardcode = @cardcode", _connection)
            command.Parameters.AddWithValue("cardcode", cardCode)
            Return CLng(command.ExecuteScalar()) > 0
        End Using
    End Function

    Friend Function SetError(ByVal message As String) As Integer
        ' Every refusal gets the code -1 here, whereas the DI API reports a distinct error code
        ' for each kind of failure.
        _errCode = -1
        _errMsg = message
        Return _errCode
    End Function

    ''' <summary>Takes the next key for an accepted object and prints the object with it.</summary>
    Friend Function Store(ByVal what As String, ByVal values As Object) As Integer
        ' Keys count up from 1 for each Company instance and are shared by every object type,
        ' deposits included; the ERP numbers each object type on its own, going on from what its
        ' database already holds.
        _lastKey += 1
        _newObjectCode = _lastKey.ToString(CultureInfo.InvariantCulture)
        Console.WriteLine(what & " " & _newObjectCode & " " & Describe(values))
        Return _lastKey
    End Function

    ''' <summary>
    ''' Every public property that holds more than its default, as Name=value; a list of lines as
    ''' Name=[{...}, {...}].
    ''' </summary>
    Friend Shared Function Describe(ByVal values As Object) As String
        Dim parts As New List(Of String)
        For Each prop In values.GetType().GetProperties()
            Dim value As Object = prop.GetValue(values)
            Dim line = TryCast(value, ErpLine)
            If line IsNot Nothing Then
                Dim items = line.Owner.Items.Select(Function(item) Describe(item)).ToList()
                If items.Any(Function(item) item <> "") Then parts.Add(prop.Name & "=[{" & String.Join("}, {", items) & "}]")
            ElseIf value IsNot Nothing AndAlso Not (prop.PropertyType.IsValueType AndAlso value.Equals(Activator.CreateInstance(prop.PropertyType))) Then
                Dim text As String = Convert.ToString(value, CultureInfo.InvariantCulture)
                If text <> "" Then parts.Add(prop.Name & "=" & text)
            End If
        Next
        Return String.Join(" ", parts)
    End Function
End Class

Public Class CompanyService
    Private ReadOnly _company As Company

    Friend Sub New(ByVal company As Company)
        _company = company
    End Sub

    Public Function GetBusinessService(ByVal serviceType As ServiceTypes) As Object
        ' The service type is ignored and a deposit service always comes back, unlike the DI API,
        ' which returns the service that was asked for.
        Return New DepositsService(_company)
    End Function
End Class

Public Class DepositsService
    Private ReadOnly _company As Company

    Friend Sub New(ByVal company As Company)
        _company = company
    End Sub

    Public Function GetDataInterface(ByVal dataInterface As DepositsServiceDataInterfaces) As Object
        ' The interface type is ignored as well, and a new, empty deposit comes back each time.
        Return New Deposit()
    End Function

    Public Function AddDeposit(ByVal deposit As Deposit) As DepositParams
        If deposit.DepositAccount = "" OrElse deposit.AllocationAccount = "" OrElse deposit.TotalLC <= 0 Then
            Throw New InvalidOperationException("El depósito necesita cuenta de depósito, cuenta de asignación y un total mayor que 0")
        End If
        Return New DepositParams(_company.Store("Deposit", deposit))
    End Function
End Class

Public Class Deposit
    Public Property DepositType As BoDepositTypeEnum
    Public Property DepositCurrency As String
    Public Property AllocationAccount As String
    Public Property DepositAccount As String
    Public Property TotalLC As Double
    Public Property JournalRemarks As String
    Public Property BankReference As String
    Public Property Bank As String
    Public Property BankAccountNum As String
    Public Property DepositDate As Date
End Class

Public Class DepositParams
    Public ReadOnly Property AbsEntry As Integer

    Friend Sub New(ByVal absEntry As Integer)
        Me.AbsEntry = absEntry
    End Sub
End Class
