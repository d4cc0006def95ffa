''' <summary>The connection to the ERP, the pending-work check and the start.</summary>
Public Class StartTests
    Inherits DatabaseTest

    <Fact>
    Public Sub ConnectsAndChecksTheCustomerForTransfers()
        Dim erp As New Sapb1()
        ' CheckConnection can fail while still connected, when CustomerForTransfers names a
        ' customer that does not exist.
        Assert.Equal("[0] Conectado", erp.ConnectErp())
        Assert.True(erp.IsErpConnected())
        Assert.True(erp.CheckConnection())
        SetSetting("CustomerForTransfers", "NO-EXISTE")
        Assert.False(erp.CheckConnection())
        Assert.Equal("[0] Sap Disconnected", erp.DisconnectErp())
        Assert.False(erp.IsErpConnected())
    End Sub

    <Fact>
    Public Sub WrongDatabaseGivesTheDatabasesMessage()
        ' A bad database name makes ConnectErp return "[1] NO Conectado " followed by the
        ' database's error text, and it leaves the object disconnected.
        SetSetting("DIdbName", "no_such_db")
        Dim erp As New Sapb1()
        Dim result = erp.ConnectErp()
        Assert.StartsWith("[1] NO Conectado ", result)
        Assert.Contains("database ""no_such_db"" does not exist", result)
        Assert.False(erp.IsErpConnected())
        Assert.False(erp.CheckConnection())
    End Sub

    <Fact>
    Public Sub SomethingToDoCountsPendingRowsPerCode()
        Dim erp = ConnectedErp()
        ' On empty tables every counted code reports nothing to do.
        For Each code In {"INV", "PYM", "DEP", "ORD"}
            Assert.False(erp.SomethingToDo(code), code)
        Next
        ' TI is always True: it also runs the draft transfers, which it does not count.
        Assert.True(erp.SomethingToDo("TI"))

        Execute("INSERT INTO dbo.t_invoice (doc_entry, esfa_status) VALUES (1, '0'), (2, '1');" &
                "INSERT INTO dbo.t_payment (doc_entry, esfa_status) VALUES (1, '7');" &
                "INSERT INTO dbo.t_bank_deposit (doc_entry, esfa_status) VALUES (1, '1');" &
                "INSERT INTO dbo.t_bank_deposit_row (doc_entry, esfa_status) VALUES (1, '0');" &
                "INSERT INTO dbo.t_movbode (doc_entry, esfa_status) VALUES (1, '0')")
        Assert.True(erp.SomethingToDo("INV"))
        Assert.True(erp.SomethingToDo("PYM"))
        ' With SubDeposits "1" the row's status counts, otherwise the header's.
        Assert.False(erp.SomethingToDo("DEP"))
        SetSetting("SubDeposits", "0")
        Assert.True(erp.SomethingToDo("DEP"))
        ' With SendPureSalesOrder "1" t_sale_order counts, otherwise t_movbode.
        Assert.False(erp.SomethingToDo("ORD"))
        SetSetting("SendPureSalesOrder", "0")
        Assert.True(erp.SomethingToDo("ORD"))
        ' The value is an SQL-quoted list of statuses. Listing only '3' stops the status-0 invoice
        ' from counting.
        SetSetting("PendingInvoices", "'3'")
        Assert.False(erp.SomethingToDo("INV"))
    End Sub

    <Fact>
    Public Sub StartWithoutCodePrintsUsage()
        Dim exitCode As Integer
        ' Running with no code prints usage and exits with 1.
        Assert.StartsWith("Uso: cERP01", Console(Sub() exitCode = Program.Main(Array.Empty(Of String)())))
        Assert.Equal(1, exitCode)
    End Sub

    <Fact>
    Public Sub StartStopsWhenTheCheckFails()
        ' A failed check makes the run exit with 1 before any invoice is summed, even though one
        ' is pending.
        SetSetting("CustomerForTransfers", "NO-EXISTE")
        Execute("INSERT INTO dbo.t_invoice (doc_entry, esfa_status) VALUES (1, '0')")
        Dim exitCode As Integer
        Dim output = Console(Sub() exitCode = Program.Main({"INV"}))
        Assert.Equal(1, exitCode)
        Assert.DoesNotContain("Total de facturas", output)
    End Sub
End Class
