''' <summary>Incoming payments and the sub-deposits that pay a seller's open invoices.</summary>
Public Class PaymentSyncTests
    Inherits DatabaseTest

    ''' <summary>
    ''' Invoice 4 of seller V3 has no vm_reference, so no payment can be applied to it in the ERP.
    ''' Each seller's invoices carry their own pend_total balances.
    ''' </summary>
    Public Sub New()
        SetSetting("ResentSubDPaymentTime", "1")
        Execute("INSERT INTO dbo.ocrd VALUES ('C001', NULL);" &
                "INSERT INTO dbo.t_invoice (doc_entry, series, doc_num, card_code, vendedor_id, doc_date, pend_total, vm_reference) VALUES " &
                "(1, 'A', 101, 'C001', 'V1', '2026-12-01', 300, '501'), (2, 'A', 102, 'C001', 'V1', '2026-12-02', 400, '502'), " &
                "(3, 'A', 103, 'C001', 'V2', '2026-12-01', 100, '503'), (4, 'A', 104, 'C001', 'V3', '2026-12-01', 50, NULL)")
    End Sub

    ''' <summary>
    ''' Each sub-deposit has one row from bank BAC, account 123, with reference 'R' plus the entry
    ''' and cash account 1010. The amount is written to two columns.
    ''' </summary>
    Private Shared Sub AddSubDeposit(ByVal docEntry As Integer, ByVal seller As String, ByVal cashSum As Integer)
        Execute($"INSERT INTO dbo.t_bank_deposit VALUES ({docEntry}, 'DS', {docEntry}, '{seller}', '0');" &
                $"INSERT INTO dbo.t_bank_deposit_row VALUES ({docEntry}, 'BAC', '123', 'R{docEntry}', {cashSum}, {cashSum}, '2026-12-05', '1010', '1', NULL)")
    End Sub

    <Fact>
    Public Sub StartSendsPaymentsWithTheirInvoices()
        ' Status '7' counts as pending for payments. pay_type E, D and C all appear, and C rows
        ' become checks.
        Execute("INSERT INTO dbo.t_payment (doc_entry, series, doc_num, card_code, doc_date, gl_account, comments, deposit_bol, esfa_status) VALUES " &
                "(1, 'R', 1, 'C001', '2026-12-05', '1100', 'Cobro', 'BOL1234567', '7'), (2, 'R', 2, 'C001', '2026-12-05', '1100', 'Cobro', 'BOL2', '7'), " &
                "(3, 'R', 3, 'C001', '2026-12-05', '1100', 'Cobro', 'BOL3', '7');" &
                "INSERT INTO dbo.t_payment_row (doc_entry, line_num, pay_type, inv_serie, inv_doc_num, sum_applied, dep_serie, dep_doc_num) VALUES " &
                "(1, 0, 'E', 'A', 101, 100.004, 'D', 9), (1, 1, 'E', 'A', 102, 50.006, 'D', 9), (1, 2, 'D', 'A', 103, 20, 'D', 9), (2, 0, 'E', 'A', 104, 10, 'D', 9), " &
                "(3, 0, 'C', 'A', 101, 70, 'D', 9), (3, 1, 'C', 'A', 102, 30, 'D', 9)")
        Dim output = Console(Sub() Program.Main({"PYM"}))

        Assert.Contains("[0] Sincronizacion de pagos finalizado", output)
        ' CashSum is 100.004 + 50.006 + 20 = 170.01, and each SumApplied is rounded to cents
        ' (50.006 becomes 50.01). Reference1 keeps the first 8 characters of BOL1234567. Remarks
        ' joins dep_serie and dep_doc_num with '|'. Each A-series number is replaced by the
        ' invoice's vm_reference, so 101 becomes 501.
        Assert.EndsWith("CardCode=C001 PayToCode=FACTURACION CashAccount=1100 CashSum=170.01 Remarks=D|9 JournalRemarks=Cobro Reference1=BOL12345 CounterReference=BOL12345 " &
                        "Invoices=[{DocEntry=501 SumApplied=100}, {DocEntry=502 SumApplied=50.01}, {DocEntry=503 SumApplied=20}]", Posted(output, "oIncomingPayments 1 "))
        ' Each C row gives one check for its own amount.
        Assert.EndsWith("Invoices=[{DocEntry=501 SumApplied=70}, {DocEntry=502 SumApplied=30}] Checks=[{CheckSum=70}, {CheckSum=30}]", Posted(output, "oIncomingPayments 2 "))
        Dim rows = Query("SELECT doc_entry, esfa_status, vm_reference, erp_comments FROM dbo.t_payment ORDER BY doc_entry").Split(vbLf)
        Assert.Equal("1|1|1|", rows(0))
        ' The invoice of payment 2 has no vm_reference, so no ERP invoice to apply it to.
        Assert.StartsWith("2|2||[1] ", rows(1))
        ' Payment 3 gets key 2 because payment 2 failed without posting.
        Assert.Equal("3|1|2|", rows(2))
    End Sub

    <Fact>
    Public Sub StartSplitsSubDepositsAcrossOpenInvoices()
        ' Seller V1's 500 goes to the oldest invoice first: 300 to 101, then 200 of 102's 400.
        ' Each invoice is posted as its own payment. Seller V2 has only 100 open, less than the
        ' 500 deposited, so nothing is sent for it.
        AddSubDeposit(1, "V1", 500)
        AddSubDeposit(2, "V2", 500)
        Dim output = Console(Sub() Program.Main({"DEP"}))

        Assert.Contains("[0] Sincronizacion de pagos finalizado", output)
        Assert.Contains("CashAccount=1010 CashSum=300 Remarks=BAC 123 R1 ", Posted(output, "oIncomingPayments 1 "))
        Assert.EndsWith("Invoices=[{DocEntry=502 SumApplied=200}]", Posted(output, "oIncomingPayments 2 "))
        Assert.DoesNotContain("oIncomingPayments 3 ", output)
        ' Comments list series-number, amount and ERP key for each invoice, then NA when no
        ' deposit was posted. The split row ends in status 2, and the refused one stays at 0 with
        ' its message.
        Assert.Equal("1|2|A-101 300 1|A-102 200 2|NA" & vbLf & "2|0|EL MONTO DEL DEPOSITO EXCEDE A LA SUMA DEL SALDO DE LAS FACTURAS ASOCIADAS",
                     Query("SELECT doc_entry, esfa_status, comments FROM dbo.t_bank_deposit_row ORDER BY doc_entry"))
    End Sub

    <Fact>
    Public Sub PostedDepositEndsTheCommentsWithItsEntryOrItsError()
        ' With PostDeposit on and account 1105 for V1, the payments use 1105 as their cash
        ' account. The full 500 is then posted as deposit 3, moving from 1105 to the row's 1010.
        SetSetting("PostDeposit", "1")
        Execute("INSERT INTO dbo.v_vendedores VALUES ('V1', '1105')")
        AddSubDeposit(1, "V1", 500)
        ' V3 has no account, and its first invoice no ERP reference: every try on it fails, its key
        ' stays 0, the second invoice takes 30 of the 50 and 20 is left unapplied.
        Execute("INSERT INTO dbo.t_invoice (doc_entry, series, doc_num, card_code, vendedor_id, doc_date, pend_total, vm_reference) VALUES (5, 'A', 105, 'C001', 'V3', '2026-12-02', 30, '505')")
        AddSubDeposit(2, "V3", 50)
        Dim output = Console(Sub() Assert.Equal("[0] Sincronizacion de pagos finalizado", ConnectedErp().SyncPaymentsSubDep()))

        Assert.Contains("CashAccount=1105 CashSum=300 ", Posted(output, "oIncomingPayments 1 "))
        Assert.Contains("AllocationAccount=1105 DepositAccount=1010 TotalLC=500 JournalRemarks=R1 BankReference=R1 Bank=BAC BankAccountNum=123 ", Posted(output, "Deposit 3 "))
        Dim rows = Query("SELECT esfa_status, comments FROM dbo.t_bank_deposit_row ORDER BY doc_entry").Split(vbLf)
        ' The deposit's key 3 closes the comments where NA stood without PostDeposit.
        Assert.Equal("2|A-101 300 1|A-102 200 2|3", rows(0))
        ' A failed deposit leaves the row at status 0, even though part of its payments posted.
        Assert.StartsWith("0|A-104 50 0|A-105 30 4|Error creando deposito ", rows(1))
    End Sub

    <Fact>
    Public Sub StartSendsDepositsWithoutSubDeposits()
        ' With SubDeposits "0", deposits are taken by header, and header status '1' counts as
        ' pending.
        SetSetting("SubDeposits", "0")
        Execute("INSERT INTO dbo.t_bank_deposit VALUES (1, 'DS', 1, 'V1', '1')")
        Assert.Contains("[0] Ok", Console(Sub() Program.Main({"DEP"})))
    End Sub
End Class
