''' <summary>
''' What every ERP side shares: the syncs that move pending eSFA documents through the ERP side's
''' Send methods, the lookups on the eSFA database, the log and the UI line. Table names take their
''' database prefix from the settings eSFADB and eSFAInterfaceDB.
''' </summary>
Public MustInherit Class BaseImplementation
    Protected ReadOnly MyLog As New Logger()
    Protected ReadOnly DBManager As New DBManager()
    ''' <summary>The key of the sub-deposit handled last; "" at first.</summary>
    Protected LastDeposit As String = ""

    Public MustOverride Function ConnectErp() As String
    Public MustOverride Function DisconnectErp() As String
    Public MustOverride Function CheckConnection() As Boolean
    Public MustOverride Function IsErpConnected() As Boolean
    Public MustOverride Function SomethingToDo(ByVal whatToSync As String) As Boolean
    Public MustOverride Function SendInvoice(theInvoice As DataRow, theInvoiceDetail As DataTable) As String
    Public MustOverride Function SendSalesOrder(theSo As DataRow, theSoDetail As DataTable) As String
    Public MustOverride Function SendInventoryTransfer(theDt As DataRow, theDtDetail As DataTable) As String
    Public MustOverride Function SendDraftTransfer(theDt As DataRow, theDtDetail As DataTable) As String
    Public MustOverride Function SendPayment(thePayment As DataRow, thePaymentCash As DataTable, thePaymentChecks As DataTable, thePaymentDeposits As DataTable, glAccount As String, comments As String, depositBol As String) As String
    Public MustOverride Function SendPaymentSubDep(oInvoice As DataRow, glAccount As String, comments As String, depositBol As String, totaltopay As Double) As Object
    Public MustOverride Function SyncPaymentsSubDep() As String
    Public MustOverride Function SyncDeposits() As String

    Public Overridable Function SyncInvoices() As String
        Return SyncDocuments("facturas", "t_invoice", ConfigurationManager.AppSettings("PendingInvoices"), Function(invoice) SendInvoice(invoice, GetRows("t_invoice_row", invoice)))
    End Function

    ''' <summary>
    ''' SendPureSalesOrder = "1" sends t_sale_order; otherwise the t_movbode requests, which the ERP
    ''' side posts as transfer drafts.
    ''' </summary>
    Public Overridable Function SyncSalesOrders() As String
        If ConfigurationManager.AppSettings("SendPureSalesOrder") = "1" Then
            Return SyncDocuments("ordenes de venta", "t_sale_order", ConfigurationManager.AppSettings("PendingSalesOrders"), Function(order) SendSalesOrder(order, GetRows("t_sale_order_row", order)))
        End If
        Return SyncDocuments("ordenes de venta", "t_movbode", "'0'", Function(order) SendSalesOrder(order, GetRows("t_movbode_row", order)))
    End Function

    Public Overridable Function SyncInventoryTranfers() As String
        Return SyncDocuments("transferencias de inventario", "t_inventory_list", "'0'", Function(transfer) SendInventoryTransfer(transfer, GetRows("t_inventory_list_row", transfer)))
    End Function

    Public Overridable Function SyncDraftTransfers() As String
        Return SyncDocuments("borradores de transferencia", "t_movbode", "'0'", Function(transfer) SendDraftTransfer(transfer, GetRows("t_movbode_row", transfer)))
    End Function

    Public Overridable Function SyncPayments() As String
        Return SyncDocuments("pagos", "t_payment", "'7'", Function(payment) SendPayment(payment, GetPaymentRows(payment, "E"), GetPaymentRows(payment, "C"), GetPaymentRows(payment, "D"), Convert.ToString(payment("gl_account")), Convert.ToString(payment("comments")), Convert.ToString(payment("deposit_bol"))))
    End Function

    ''' <summary>
    ''' Sends each header whose esfa_status is in the SQL list pending. "[0] ... |key" sets status
    ''' '1' and vm_reference to the key, "[1] ..." sets '2' and erp_comments to the result, and any
    ''' other result leaves the header pending.
    ''' </summary>
    Private Function SyncDocuments(ByVal documents As String, ByVal headerTable As String, ByVal pending As String, ByVal send As Func(Of DataRow, String)) As String
        Dim retAsString As String
        Try
            Dim headers As DataTable = DBManager.GetDatatable("SELECT * FROM " & EsfaTable(headerTable) & " WHERE esfa_status IN (" & pending & ") ORDER BY doc_entry", False, headerTable)
            WriteToUi("Total de " & documents & " " & headers.Rows.Count.ToString)
            For Each header As DataRow In headers.Rows
                Dim result As String = send(header)
                If result.StartsWith("[0]") Then
                    DBManager.ExecuteNonQuery("UPDATE " & EsfaTable(headerTable) & " SET esfa_status = '1', vm_reference = @p0 WHERE doc_entry = @p1", result.Substring(result.IndexOf("|") + 1).Trim(), header("doc_entry"))
                ElseIf result.StartsWith("[1]") Then
                    DBManager.ExecuteNonQuery("UPDATE " & EsfaTable(headerTable) & " SET esfa_status = '2', erp_comments = @p0 WHERE doc_entry = @p1", result, header("doc_entry"))
                End If
            Next
            retAsString = "[0] Sincronizacion de " & documents & " finalizado"
        Catch ex As Exception
            MyLog.LogError(ex, "Sincronizacion de " & documents)
            retAsString = "[1] " & ex.Message
        End Try
        Return retAsString
    End Function

    Private Function GetRows(ByVal rowTable As String, ByVal header As DataRow) As DataTable
        Return DBManager.GetDatatable("SELECT * FROM " & EsfaTable(rowTable) & " WHERE doc_entry = @p0 ORDER BY line_num", False, rowTable, header("doc_entry"))
    End Function

    ''' <summary>The payment's rows of one pay_type: 'E' cash, 'C' check, 'D' deposit.</summary>
    Private Function GetPaymentRows(ByVal payment As DataRow, ByVal payType As String) As DataTable
        Return DBManager.GetDatatable("SELECT r.sum_applied, r.dep_serie AS DEP_SERIE, r.dep_doc_num AS DEP_DOC_NUM, i.vm_reference AS VM_REFERENCE " &
                                      " FROM " & EsfaTable("t_payment_row") & " r LEFT JOIN " & EsfaTable("t_invoice") & " i ON i.series = r.inv_serie AND i.doc_num = r.inv_doc_num " &
                                      " WHERE r.doc_entry = @p0 AND r.pay_type = @p1 ORDER BY r.line_num", False, "t_payment_row", payment("doc_entry"), payType)
    End Function

    ''' <summary>The sub-deposit rows in esfa_status '1', in a table named t_bank_deposit.</summary>
    Protected Function GetPendingSubDeposits() As DataSet
        Dim dats As New DataSet()
        dats.Tables.Add(DBManager.GetDatatable("SELECT * FROM " & EsfaTable("vista_consola_subdepositos") & " WHERE esfa_status = '1' ORDER BY doc_entry", False, "t_bank_deposit"))
        Return dats
    End Function

    ''' <summary>The open invoices of the deposit's seller, oldest first.</summary>
    Protected Function GetOpenInvoices(ByVal serie As String, ByVal docNum As Integer) As DataSet
        Dim dats As New DataSet()
        dats.Tables.Add(DBManager.GetDatatable("SELECT i.series AS inv_serie, i.doc_num AS inv_doc_num, i.pend_total AS PendTotal, i.doc_date, i.card_code, i.vendedor_id, i.vm_reference AS VM_REFERENCE " &
                                               " FROM " & EsfaTable("t_invoice") & " i JOIN " & EsfaTable("t_bank_deposit") & " d ON d.vendedor_id = i.vendedor_id " &
                                               " WHERE d.serie_id = @p0 AND d.doc_num = @p1 AND i.pend_total > 0 ORDER BY i.doc_date, i.doc_entry", False, "t_invoice", serie, docNum))
        Return dats
    End Function

    ''' <summary>The first column of the first row as text; "" when there is no row or it is null.</summary>
    Protected Function GetSingleValue(ByVal sql As String) As String
        Dim table As DataTable = DBManager.GetDatatable(sql, False, "value")
        If table.Rows.Count = 0 OrElse IsDBNull(table.Rows(0)(0)) Then Return ""
        Return Convert.ToString(table.Rows(0)(0), CultureInfo.InvariantCulture)
    End Function

    Protected Sub WriteToUi(ByVal message As String)
        Console.WriteLine(message)
    End Sub

    Private Shared Function EsfaTable(ByVal name As String) As String
        Return ConfigurationManager.AppSettings("eSFADB") & ".dbo." & name
    End Function
End Class
