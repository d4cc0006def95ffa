''' <summary>
''' The start: cERP01 CODE... with the codes INV, ORD, PYM, DEP and TI. It connects to the ERP, runs
''' each sync that has pending work and disconnects. Exit code 1 when no code is given or the ERP
''' connection does not pass its check.
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("Uso: cERP01 CODIGO... (INV facturas, ORD ordenes, PYM pagos, DEP depositos, TI transferencias)")
            Return 1
        End If
        Dim erp As New Sapb1()
        erp.ConnectErp()
        If Not (erp.IsErpConnected() AndAlso erp.CheckConnection()) Then
            Return 1
        End If
        For Each code As String In args
            If Not erp.SomethingToDo(code) Then Continue For
            Select Case code
                Case "INV"
                    Console.WriteLine(erp.SyncInvoices())
                Case "ORD"
                    Console.WriteLine(erp.SyncSalesOrders())
                Case "PYM"
                    Console.WriteLine(erp.SyncPayments())
                Case "DEP"
                    If ConfigurationManager.AppSettings("SubDeposits") = "1" Then
                        Console.WriteLine(erp.SyncPaymentsSubDep())
                    Else
                        Console.WriteLine(erp.SyncDeposits())
                    End If
                Case "TI"
                    Console.WriteLine(erp.SyncInventoryTranfers())
                    Console.WriteLine(erp.SyncDraftTransfers())
            End Select
        Next
        erp.DisconnectErp()
        Return 0
    End Function
End Module
