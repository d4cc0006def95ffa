' Stand-in for the ERP's DI API business objects: only the members that Sapb1.vb uses. Add refuses
' what the ERP itself would refuse (no connection, a CardCode not in ocrd, a line with no ItemCode
' or with a quantity of 0 or less); otherwise the company numbers the object and prints it.

''' <summary>An object that Add hands to the company.</summary>
Public MustInherit Class ErpObject
    Friend ReadOnly Company As Company
    Private ReadOnly _objectType As BoObjectTypes

    Friend Sub New(ByVal company As Company, ByVal objectType As BoObjectTypes)
        Me.Company = company
        _objectType = objectType
    End Sub

    ''' <summary>Why the ERP would refuse this object, or "".</summary>
    Friend MustOverride Function Refusal() As String

    Public Function Add() As Integer
        If Not Company.Connected Then Return Company.SetError("No hay conexión con la compañía")
        Dim reason As String = Refusal()
        If reason <> "" Then Return Company.SetError(reason)
        Company.Store(_objectType.ToString(), Me)
        Return 0
    End Function

    Friend Function Refuse(ByVal cardCode As String, ByVal lines As ErpLines) As String
        If cardCode <> "" AndAlso Not Company.HasBusinessPartner(cardCode) Then
            Return "El socio de negocios " & cardCode & " no existe"
        End If
        If lines IsNot Nothing Then
            For i As Integer = 0 To lines.Items.Count - 1
                Dim line As Object = lines.Items(i)
                If line.ItemCode = "" Then Return "Línea " & i & ": falta el artículo"
                If line.Quantity <= 0 Then Return "Línea " & i & ": la cantidad debe ser mayor que 0"
            Next
        End If
        Return ""
    End Function
End Class

''' <summary>
''' A list of lines: the first exists, Add appends one and makes it current, SetCurrentLine moves.
''' </summary>
Friend Class ErpLines
    Friend ReadOnly Items As New List(Of ErpLine)
    Friend Current As Integer

    Friend Sub New(ByVal first As ErpLine)
        Append(first)
    End Sub

    Friend Sub Append(ByVal line As ErpLine)
        line.Owner = Me
        Items.Add(line)
        Current = Items.Count - 1
    End Sub

    Friend ReadOnly Property CurrentLine As ErpLine
        Get
            Return Items(Current)
        End Get
    End Property
End Class

''' <summary>The current line of its list; its owner reaches it through the list.</summary>
Public MustInherit Class ErpLine
    Friend Owner As ErpLines

    Public Sub Add()
        Owner.Append(CType(Activator.CreateInstance(Me.GetType()), ErpLine))
    End Sub

    Public Sub SetCurrentLine(ByVal lineNum As Integer)
        Owner.Current = lineNum
    End Sub
End Class

Public Class UserFields
    Public ReadOnly Property Fields As New Fields()

    Public Overrides Function ToString() As String
        Return Fields.ToString()
    End Function
End Class

Public Class Fields
    Private ReadOnly _fields As New Dictionary(Of String, Field)

    Public Function Item(ByVal name As String) As Field
        ' Any name gives a field here, made on first use, whereas the DI API raises an error for a
        ' user field that the company does not define.
        If Not _fields.ContainsKey(name) Then _fields(name) = New Field()
        Return _fields(name)
    End Function

    Public Overrides Function ToString() As String
        If _fields.Count = 0 Then Return ""
        Return "{" & String.Join(" ", _fields.Select(Function(f) f.Key & "=" & Convert.ToString(f.Value.Value, CultureInfo.InvariantCulture))) & "}"
    End Function
End Class

Public Class Field
    Public Property Value As Object
End Class

Public Class BusinessPartners
    Private ReadOnly _company As Company

    Friend Sub New(ByVal company As Company)
        _company = company
    End Sub

    ''' <summary>True when the company database's ocrd holds the card code.</summary>
    Public Function GetByKey(ByVal cardCode As String) As Boolean
        ' This only reports whether the code exists and loads nothing into the object, whereas the
        ' DI API's GetByKey fills the business partner's properties from the record.
        Return _company.Connected AndAlso _company.HasBusinessPartner(cardCode)
    End Function
End Class

Public Class Documents
    Inherits ErpObject
    Private ReadOnly _lines As New ErpLines(New Document_Lines())

    Friend Sub New(ByVal company As Company, ByVal objectType As BoObjectTypes)
        MyBase.New(company, objectType)
    End Sub

    Public Property DocObjectCode As BoObjectTypes
    Public Property DocType As BoDocumentTypes
    Public Property DocumentSubType As BoDocumentSubType
    Public Property HandWritten As BoYesNoEnum
    Public Property Series As Integer
    Public Property SeriesString As String
    Public Property DocDate As Date
    Public Property DocDueDate As Date
    Public Property TaxDate As Date
    Public Property NumAtCard As String
    Public Property CardCode As String
    Public Property SalesPersonCode As Integer
    Public Property Project As String
    Public Property Comments As String
    Public ReadOnly Property UserFields As New UserFields()

    Public ReadOnly Property Lines As Document_Lines
        Get
            Return _lines.CurrentLine
        End Get
    End Property

    Friend Overrides Function Refusal() As String
        Return Refuse(CardCode, _lines)
    End Function
End Class

Public Class Document_Lines
    Inherits ErpLine
    Private ReadOnly _serials As New ErpLines(New SerialNumbers())

    Public Property ItemCode As String
    Public Property Quantity As Double
    Public Property PriceAfterVAT As Double
    Public Property TaxCode As String
    Public Property TaxLiable As BoYesNoEnum
    Public Property WTLiable As BoYesNoEnum
    Public Property WarehouseCode As String
    Public Property ProjectCode As String

    Public ReadOnly Property SerialNumbers As SerialNumbers
        Get
            Return _serials.CurrentLine
        End Get
    End Property
End Class

Public Class SerialNumbers
    Inherits ErpLine

    Public Property BaseLineNumber As Integer
    Public Property InternalSerialNumber As String
    Public Property SystemSerialNumber As String
End Class

Public Class StockTransfer
    Inherits ErpObject
    Private ReadOnly _lines As New ErpLines(New StockTransfer_Lines())

    Friend Sub New(ByVal company As Company, ByVal objectType As BoObjectTypes)
        MyBase.New(company, objectType)
    End Sub

    Public Property DocObjectCode As BoObjectTypes
    Public Property DocDate As Date
    Public Property CardCode As String
    Public Property FromWarehouse As String
    Public Property ToWarehouse As String
    Public ReadOnly Property UserFields As New UserFields()

    Public ReadOnly Property Lines As StockTransfer_Lines
        Get
            Return _lines.CurrentLine
        End Get
    End Property

    Friend Overrides Function Refusal() As String
        Return Refuse(CardCode, _lines)
    End Function
End Class

Public Class StockTransfer_Lines
    Inherits ErpLine

    Public Property ItemCode As String
    Public Property Quantity As Double
    Public Property FromWarehouseCode As String
    Public Property WarehouseCode As String
End Class

Public Class Payments
    Inherits ErpObject
    Private ReadOnly _invoices As New ErpLines(New Payments_Invoices())
    Private ReadOnly _checks As New ErpLines(New Payments_Checks())

    Friend Sub New(ByVal company As Company, ByVal objectType As BoObjectTypes)
        MyBase.New(company, objectType)
    End Sub

    Public Property DocType As BoRcptTypes
    Public Property HandWritten As BoYesNoEnum
    Public Property Series As Integer
    Public Property DocDate As Date
    Public Property DueDate As Date
    Public Property CardCode As String
    Public Property PayToCode As String
    Public Property CashAccount As String
    Public Property CashSum As Double
    Public Property Remarks As String
    Public Property JournalRemarks As String
    Public Property Reference1 As String
    Public Property CounterReference As String

    Public ReadOnly Property Invoices As Payments_Invoices
        Get
            Return _invoices.CurrentLine
        End Get
    End Property

    Public ReadOnly Property Checks As Payments_Checks
        Get
            Return _checks.CurrentLine
        End Get
    End Property

    Friend Overrides Function Refusal() As String
        Return Refuse(CardCode, Nothing)
    End Function
End Class

Public Class Payments_Invoices
    Inherits ErpLine

    Public Property DocEntry As Integer
    Public Property SumApplied As Double
End Class

Public Class Payments_Checks
    Inherits ErpLine

    Public Property CheckSum As Double
End Class

''' <summary>Sapb1 fills a journal entry but never adds one, so it has no Add.</summary>
Public Class JournalEntries
    Private ReadOnly _lines As New ErpLines(New JournalEntries_Lines())

    Public Property TaxDate As Date

    Public ReadOnly Property Lines As JournalEntries_Lines
        Get
            Return _lines.CurrentLine
        End Get
    End Property
End Class

Public Class JournalEntries_Lines
    Inherits ErpLine

    Public Property AccountCode As String
    Public Property ContraAccount As String
    Public Property ShortName As String
    Public Property Debit As Double
    Public Property Credit As Double
    Public Property DueDate As Date
    Public Property ReferenceDate1 As Date
    Public Property TaxDate As Date
End Class
