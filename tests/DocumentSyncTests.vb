''' <summary>Invoices, sales orders, inventory transfers and transfer drafts into the ERP stand-in.</summary>
Public Class DocumentSyncTests
    Inherits DatabaseTest

    Public Sub New()
        Execute("INSERT INTO dbo.ocrd VALUES ('C001', 'AG01');" &
                "INSERT INTO dbo.t_route_interface VALUES ('R1', '1', 12, 'B01')")
    End Sub

    Private Shared Sub AddInvoice(ByVal docEntry As Integer, ByVal objectType As Integer, ByVal canceled As String, ByVal route As String)
        Execute($"INSERT INTO dbo.t_invoice (doc_entry, series, doc_num, object_type, card_code, slp_code, route_id, system_company_id, doc_date, doc_due_date, canceled) " &
                $"VALUES ({docEntry}, 'A', {100 + docEntry}, {objectType}, 'C001', 5, '{route}', '1', '2026-12-01', '2026-12-31', '{canceled}');" &
                $"INSERT INTO dbo.t_invoice_row VALUES ({docEntry}, 0, 'ART1', 2, 150, 'B01'), ({docEntry}, 1, 'ART2', 1, 50, 'B02')")
    End Sub

    <Fact>
    Public Sub StartSendsAnInvoiceWithItsSerialsProjectAndSeries()
        ' Object type 13 on route R1 is the plain invoice case. The series and project come from
        ' the rows seeded by the constructor.
        AddInvoice(1, 13, "N", "R1")
        ' Two serials recorded on line 1; only the one still in status 'F' goes.
        Execute("INSERT INTO dbo.t_inv_serie_x_row VALUES (1, 1, 'S-9'), (1, 1, 'S-8');" &
                "INSERT INTO dbo.t_series_x_item VALUES ('ART2', 'B02', 'S-9', '9001', 'F'), ('ART2', 'B02', 'S-8', '8001', 'V')")
        Dim exitCode As Integer
        ' Main returns the exit code through the lambda, and the captured output holds both the
        ' ERP posts and the closing message.
        Dim output = Console(Sub() exitCode = Program.Main({"INV"}))

        Assert.Equal(0, exitCode)
        Assert.Contains("[0] Sincronizacion de facturas finalizado", output)
        Dim invoice = Posted(output, "oInvoices 1 ")
        Assert.Contains("Series=12 ", invoice)
        Assert.Contains("Project=AG01 ", invoice)
        ' Every line carries the customer's project AG01. The serial's BaseLineNumber equals
        ' line_num 1 from t_inv_serie_x_row, and its SystemSerialNumber 9001 comes from
        ' t_series_x_item.
        Assert.Contains("{ItemCode=ART1 Quantity=2 PriceAfterVAT=150 TaxCode=IVA TaxLiable=tYES WTLiable=tYES WarehouseCode=B01 ProjectCode=AG01}, " &
                        "{ItemCode=ART2 Quantity=1 PriceAfterVAT=50 TaxCode=IVA TaxLiable=tYES WTLiable=tYES WarehouseCode=B02 ProjectCode=AG01 " &
                        "SerialNumbers=[{BaseLineNumber=1 InternalSerialNumber=S-9 SystemSerialNumber=9001}]}", invoice)
        ' Query joins columns with '|', so "1|1|" means status 1, ERP key 1 and empty
        ' erp_comments.
        Assert.Equal("1|1|", Query("SELECT esfa_status, vm_reference, erp_comments FROM dbo.t_invoice"))
    End Sub

    <Fact>
    Public Sub DebitMemoCanceledAndUnmappedRouteInvoices()
        ' Object type -19 posts as a debit memo with series 20 in place of the route's 12. It
        ' carries neither Project nor TaxLiable.
        AddInvoice(1, -19, "N", "R1")
        ' A canceled invoice drops its real lines and posts a single ANULADO line of quantity 1 in
        ' the route's warehouse B01.
        AddInvoice(2, 13, "Y", "R1")
        ' R9 has no row in t_route_interface, so this invoice is not posted.
        AddInvoice(3, 13, "N", "R9")
        Dim result As String = Nothing
        ' The summary stays "[0]" even though one invoice fails; the failure shows only in that
        ' row's status and comment.
        Dim output = Console(Sub() result = ConnectedErp().SyncInvoices())

        Assert.Equal("[0] Sincronizacion de facturas finalizado", result)
        Dim debitMemo = Posted(output, "oInvoices 1 ")
        Assert.Contains("DocumentSubType=bod_DebitMemo Series=20 ", debitMemo)
        Assert.DoesNotContain(" Project=", debitMemo)
        Assert.DoesNotContain("TaxLiable", debitMemo)
        Dim canceled = Posted(output, "oInvoices 2 ")
        Assert.EndsWith("Lines=[{ItemCode=ANULADO Quantity=1 TaxCode=IVA TaxLiable=tYES WTLiable=tYES WarehouseCode=B01}]", canceled.TrimEnd())
        Dim rows = Query("SELECT doc_entry, esfa_status, vm_reference, erp_comments FROM dbo.t_invoice ORDER BY doc_entry").Split(vbLf)
        ' Keys 1 and 2 follow posting order, and invoice 3 gets none.
        Assert.Equal({"1|1|1|", "2|1|2|"}, rows.Take(2))
        ' A failed invoice ends in status 2 with no reference and a comment starting "[1] ".
        Assert.StartsWith("3|2||[1] ", rows(2))
    End Sub

    <Fact>
    Public Sub RefusedDocumentsEndInErrorAndUnsentOnesStayPending()
        AddInvoice(1, 13, "N", "R1")
        Execute("UPDATE dbo.t_invoice SET card_code = 'NO-EXISTE'")
        ' On a Sapb1 that was never connected, SyncInvoices still returns the success text. The
        ' row keeps status 0 with nothing written, so a later run picks it up again.
        Assert.Equal("[0] Sincronizacion de facturas finalizado", New Sapb1().SyncInvoices())
        Assert.Equal("0||", Query("SELECT esfa_status, vm_reference, erp_comments FROM dbo.t_invoice"))

        ConnectedErp().SyncInvoices()
        ' When the ERP refuses the document, the comment is "[1] Error |" followed by the ERP's
        ' own message, and the status becomes 2.
        Assert.Equal("2||[1] Error |El socio de negocios NO-EXISTE no existe", Query("SELECT esfa_status, vm_reference, erp_comments FROM dbo.t_invoice"))
    End Sub

    <Fact>
    Public Sub SalesOrdersPostAsOrdersOrAsTransferDrafts()
        ' Seeds both a sales order and a t_movbode transfer. With the default settings only the
        ' order is sent, and t_movbode stays at status 0.
        Execute("INSERT INTO dbo.t_sale_order (doc_entry, series, doc_num, card_code, slp_code, doc_date, doc_due_date) VALUES (1, 'P', 7, 'C001', 5, '2026-12-01', '2026-12-02');" &
                "INSERT INTO dbo.t_sale_order_row VALUES (1, 0, 'ART1', 3, 20, 'B01');" &
                "INSERT INTO dbo.t_movbode (doc_entry, esfa_series, esfa_doc_num, fecha, doc_due_date, route_id, system_company_id, card_code, card_name) " &
                "VALUES (1, 'M', 8, '2026-12-01', '2026-12-03', 'R1', '1', 'C001', 'Tienda');" &
                "INSERT INTO dbo.t_movbode_row VALUES (1, 0, 'B05', 'ART3', 4)")
        Dim erp = ConnectedErp()
        Dim result As String = Nothing
        Dim output = Console(Sub() result = erp.SyncSalesOrders())
        Assert.Equal("[0] Sincronizacion de ordenes de venta finalizado", result)
        Dim order = Posted(output, "oOrders 1 ")
        ' NumAtCard joins series and doc_num with a dash: 'P' and 7 give P-7.
        Assert.Contains("NumAtCard=P-7 CardCode=C001 SalesPersonCode=5 ", order)
        Assert.Contains("Lines=[{ItemCode=ART1 Quantity=3 PriceAfterVAT=20 TaxCode=IVA TaxLiable=tYES WTLiable=tYES WarehouseCode=B01}]", order)
        Assert.Equal("1|1", Query("SELECT esfa_status, vm_reference FROM dbo.t_sale_order"))
        Assert.Equal("0", Query("SELECT esfa_status FROM dbo.t_movbode"))

        ' With SendPureSalesOrder "0", SyncSalesOrders reads t_movbode instead. On the same erp
        ' instance the draft gets key 2, after the order's 1.
        SetSetting("SendPureSalesOrder", "0")
        output = Console(Sub() erp.SyncSalesOrders())
        Dim draft = Posted(output, "oDrafts 2 ")
        Assert.Contains("DocObjectCode=oStockTransfer ", draft)
        Assert.Contains("CardCode=C-TRASLADOS ", draft)
        ' Route R1 is taken from t_movbode, and B01 is that route's warehouse in
        ' t_route_interface. This path marks U_TipoPoliza 3, where the TI path marks 2.
        Assert.Contains("U_TipoPoliza=3 U_bodegaorigenESFA=B01 U_rutaESFA=R1 ", draft)
        Assert.Contains("Lines=[{ItemCode=ART3 Quantity=4 WarehouseCode=B05}]", draft)
        Assert.Equal("1|2", Query("SELECT esfa_status, vm_reference FROM dbo.t_movbode"))
    End Sub

    <Fact>
    Public Sub StartSendsInventoryTransfersThenTransferDrafts()
        ' The list moves stock from warehouse_id B01 to location_id B02. The t_movbode row has no
        ' route, so the TI draft carries no route fields.
        Execute("INSERT INTO dbo.t_inventory_list (doc_entry, date_, warehouse_id, location_id) VALUES (1, '2026-12-01', 'B01', 'B02');" &
                "INSERT INTO dbo.t_inventory_list_row VALUES (1, 0, 'ART1', 5), (1, 1, 'ART2', 6);" &
                "INSERT INTO dbo.t_movbode (doc_entry, fecha) VALUES (1, '2026-12-01');" &
                "INSERT INTO dbo.t_movbode_row VALUES (1, 0, 'B05', 'ART3', 4)")
        Dim output = Console(Sub() Program.Main({"TI"}))

        ' Each line repeats the header's warehouses. The date '2026-12-01' is rendered month first
        ' as 12/01/2026. The transfer takes key 1, ahead of the draft's key 2.
        Assert.Contains("oStockTransfer 1 DocObjectCode=oStockTransfer DocDate=12/01/2026 00:00:00 FromWarehouse=B01 ToWarehouse=B02 " &
                        "Lines=[{ItemCode=ART1 Quantity=5 FromWarehouseCode=B01 WarehouseCode=B02}, {ItemCode=ART2 Quantity=6 FromWarehouseCode=B01 WarehouseCode=B02}]", output)
        Assert.Contains("oStockTransferDraft 2 DocObjectCode=oStockTransferDraft DocDate=12/01/2026 00:00:00 CardCode=C-TRASLADOS " &
                        "UserFields={U_TipoPoliza=2} Lines=[{ItemCode=ART3 Quantity=4 WarehouseCode=B05}]", output)
        Assert.Contains("[0] Sincronizacion de borradores de transferencia finalizado", output)
        Assert.Equal("1|1", Query("SELECT esfa_status, vm_reference FROM dbo.t_inventory_list"))
        Assert.Equal("1|2", Query("SELECT esfa_status, vm_reference FROM dbo.t_movbode"))
    End Sub
End Class
