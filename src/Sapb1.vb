' Connects to an SAP Business One company through the SAPbobsCOM DI API and turns rows from the
' eSFA interface databases into ERP documents: stock transfers and transfer drafts, sales orders,
' invoices and debit memos, incoming payments, and bank deposits. ConnectErp must run first. It
' loads the connection settings into private fields and opens the one Company object, and every
' Send method checks that object's Connected state before it builds anything. The posting methods
' fill a business object and call Add. On success they return "[0]" text, then "|" and the new
' key; otherwise they return "[1]" and the error text. SyncPaymentsSubDep reads pending deposits
' and spreads each one over open invoices through SendPaymentSubDep. It can then post the deposit
' with DoDepositsubd, and it writes the outcome back to t_bank_deposit_row.
Imports SAPbobsCOM
Imports cBase
Imports System.Text
Imports System.Configuration

''' <summary>
''' Every ERP call goes through _erpConn. Most methods catch exceptions and return them as "[1]"
''' status strings instead of rethrowing.
''' </summary>
Public Class Sapb1
    Inherits BaseImplementation

    ''' <summary>
    ''' The single Company connection for this instance. It is created with the instance and never
    ''' replaced, so ConnectErp configures and opens this same object and DisconnectErp closes it.
    ''' </summary>
    Private ReadOnly _erpConn As Company = New Company()
    ''' <summary>
    ''' Filled by GetLastError after a failed Add or Connect. It is overwritten by each call and
    ''' read right after it, so it holds only the latest failure.
    ''' </summary>
    Private _sErrMsg As String
    Private _lErrCode As Integer
    ''' <summary>
    ''' Return code of the most recent Add. Zero means success; any other value sends the method to
    ''' GetLastError for the message.
    ''' </summary>
    Private _lRetCode As Integer
    ''' <summary>
    ''' These connection settings are copied from app settings by GetConnectionInfo and read by
    ''' ConnectErp right after. Before the first connect they hold nothing.
    ''' </summary>
    Private _dbServer As String
    Private _dbName As String
    Private _dbTypeStr As String
    Private _dbUserName As String
    Private _dbUserPwd As String
    Private _userName As String
    Private _userPwd As String
    Private _language As String
    Private _licServer As String
    Public SessionId As String = ""
    ''' <summary>
    ''' Start and duration of the current Send call, shared by all of them. GetLineSerials and
    ''' GetSapProject also write _elapsedTime with their own timing. A Send method sets it again
    ''' from _startTime at its end, so it reports its own total.
    ''' </summary>
    Private _startTime As Date
    Private _elapsedTime As TimeSpan

    ''' <summary>
    ''' Defers to the base implementation unchanged, as do SyncInvoices, SyncSalesOrders,
    ''' SyncPayments and SyncDraftTransfers.
    ''' </summary>
    Public Overrides Function SyncInventoryTranfers() As String
        Return MyBase.SyncInventoryTranfers()
    End Function

    Public Overrides Function SyncInvoices() As String
        Return MyBase.SyncInvoices()
    End Function

    Public Overrides Function SyncSalesOrders() As String
        Return MyBase.SyncSalesOrders()
    End Function

    Public Overrides Function SyncPayments() As String
        Return MyBase.SyncPayments()
    End Function

    ''' <summary>
    ''' Applies each pending bank sub-deposit to the seller's open invoices, posting one incoming
    ''' payment per invoice share. A deposit is applied only when the invoices' PendTotal sum covers
    ''' its cash_sum. Its row is then marked '2' if fully spent, or '0' if some of it stayed
    ''' unapplied. Each deposit has its own Try, so a failure is recorded on that row with status
    ''' '0' and the loop goes on. The method returns "[0]" unless something outside the per-deposit
    ''' Try throws.
    ''' </summary>
    Public Overrides Function SyncPaymentsSubDep() As String

        Dim retAsString As String
        Dim sbMsg As New StringBuilder
        Dim dats As DataSet
        Try
            ' Nothing, or an empty t_bank_deposit table, skips the loop, and the method still
            ' returns "[0]".
            dats = GetPendingSubDeposits()
            If dats IsNot Nothing AndAlso dats.Tables("t_bank_deposit").Rows.Count > 0 Then
                WriteToUi("Total de Depositos " & dats.Tables("t_bank_deposit").Rows.Count.ToString)
                For Each drDep In dats.Tables("t_bank_deposit").Rows
                    Try
                        Dim currDep As String
                        ' Key of the deposit: bank 5, account 100, receipt 77 and amount 250 give
                        ' "5_100_77_250". It is used only for the repeat check below.
                        currDep = drDep("bank_id") & "_" & drDep("account_num") & "_" & drDep("receipt_num") & "_" & drDep("cash_sum").ToString
                        MyLog.Log("LastDep " & LastDeposit & " CurrDep " & currDep)
                        ' LastDeposit is not reset by this method, so only a key equal to the last
                        ' one assigned is skipped. A deposit that appears twice in a row is
                        ' processed once. An identical deposit with a different one between them
                        ' is processed again.
                        If currDep = LastDeposit Then
                            MyLog.Log("Avanzando a próximo depósito este ya había sido procesado " & LastDeposit & " " & currDep)
                            Continue For
                        End If
                        ' Set before the invoices are handled, so a deposit that fails below still
                        ' counts as the last one seen.
                        LastDeposit = currDep

                        'buscar las facturas del vendedor
                        Dim dtFact As DataSet
                        ' Open invoices for the deposit's serie_id and doc_num. Their PendTotal
                        ' values cap how much each invoice can take.
                        dtFact = Me.GetOpenInvoices(drDep("serie_id"), drDep("doc_num"))
                        Dim accumBal As Double
                        accumBal = Convert.ToDouble(dtFact.Tables(0).Compute("SUM(PendTotal)", String.Empty))
                        ' Only a deposit fully covered by the open balance is applied. Invoices
                        ' owing 200 and 150 (350 in all) accept a 300 deposit. A 400 deposit takes
                        ' the Else branch and is flagged as exceeding the balance.
                        If accumBal >= drDep("cash_sum") Then
                            Dim pending As Double
                            pending = drDep("cash_sum")
                            Dim paidInvoices As String, separator As String
                            paidInvoices = ""
                            separator = ""
                            MyLog.Log("Deposito " & drDep("bank_id") & " " & drDep("account_num") & " " & drDep("receipt_num") & " " & pending.ToString)
                            Dim oldfactserie As String, oldfactnumber As String
                            oldfactserie = ""
                            oldfactnumber = ""
                            ' Walks the invoices in table order, applying to each the smaller of
                            ' its PendTotal and what remains. With 300 over 200 and 150, the first
                            ' invoice gets 200 and pending drops to 100. The second gets 100,
                            ' pending reaches 0 and the loop exits.
                            For Each drFact As DataRow In dtFact.Tables(0).Rows
                                Dim totapply As Double
                                Dim tries As Integer = 1
                                Dim isdone As Boolean = False
                                Dim retStringf As String
                                Dim retValue As String = "0"
                                ' Compared only with the previous row, so consecutive rows of one
                                ' invoice are paid once. The same invoice appearing again after a
                                ' different one gets another payment.
                                If oldfactserie = drFact("inv_serie").ToString AndAlso oldfactnumber = drFact("inv_doc_num").ToString Then
                                    'la misma factura
                                    MyLog.Log("Avanzando a próxima fact esta ya esta pagada " & drFact("inv_serie").ToString & "-" & drFact("inv_doc_num").ToString)
                                Else
                                    ' Strictly greater. When pending equals PendTotal the Else
                                    ' branch applies pending, which is the same amount.
                                    If pending > drFact("PendTotal") Then
                                        totapply = drFact("PendTotal")

                                    Else
                                        totapply = pending
                                    End If
                                    isdone = False
                                    ' Retry loop for one invoice payment. tries starts at 1 and
                                    ' grows by one per failure. The loop stops on the first "[0]"
                                    ' result, or when tries - 1 reaches ResentSubDPaymentTries.
                                    ' With a setting of 3 there are at most three attempts, and
                                    ' each failure is followed by a wait of ResentSubDPaymentTime
                                    ' milliseconds.
                                    Do Until isdone
                                        MyLog.Log("Inento " & tries.ToString)
                                        MyLog.Log("Abonando " & totapply.ToString & " a factura " & drFact("inv_serie") & "-" & drFact("inv_doc_num"))
                                        ' The deposit's bank, account and receipt become the
                                        ' payment remarks. receipt_num goes in as the reference,
                                        ' which SendPaymentSubDep cuts to 8 characters.
                                        retStringf = SendPaymentSubDep(drFact, drDep("GLAccount"), drDep("bank_id") & " " & drDep("account_num") & " " & drDep("receipt_num"), drDep("receipt_num"), totapply)
                                        retValue = "0"
                                        ' A successful result looks like "[0] Pago enviado
                                        ' |<key>", so the part after "|" is the new payment's key.
                                        ' On failure retValue stays "0", which shows the invoice
                                        ' as unpaid in the summary and in the pending check below.
                                        If retStringf.StartsWith("[0]") Then
                                            retValue = retStringf.Split("|")(1)
                                            isdone = True
                                        Else
                                            tries = tries + 1
                                            isdone = False
                                            Dim sleeptime As Integer = 500
                                            Integer.TryParse(ConfigurationManager.AppSettings("ResentSubDPaymentTime"), sleeptime)
                                            Threading.Thread.Sleep(sleeptime)
                                            Dim maxtries As Integer = 3
                                            Integer.TryParse(ConfigurationManager.AppSettings("ResentSubDPaymentTries"), maxtries)
                                            If tries - 1 = maxtries Then
                                                MyLog.Log("Maximos intentos alcanzados " & tries.ToString)
                                                isdone = True
                                            End If
                                        End If
                                    Loop
                                    ' Summary entry per invoice, in the form "serie-number amount
                                    ' key" and joined by "|", e.g. "A-15 200 9012|A-16 100 9013".
                                    ' A failed payment shows key 0.
                                    paidInvoices = paidInvoices & separator & drFact("inv_serie") & "-" & drFact("inv_doc_num") & " " & totapply.ToString & " " & retValue
                                    oldfactserie = drFact("inv_serie").ToString
                                    oldfactnumber = drFact("inv_doc_num").ToString
                                    separator = "|"
                                    ' totapply is subtracted only when its payment was posted, so
                                    ' later invoices receive what remains of the deposit.
                                    If retValue <> "0" Then pending = pending - totapply
                                    ' Exits once the deposit is spent. A failed payment leaves
                                    ' pending unchanged, so that amount moves on to the next
                                    ' invoice.
                                    If pending <= 0 Then
                                        Exit For
                                    End If
                                End If
                            Next
                            Dim retDep As String
                            retDep = ""
                            ' With PostDeposit = "1", the payments went to the route's cash
                            ' account, and DoDepositsubd now moves that cash to the bank,
                            ' appending the deposit key or its error text. Otherwise the payments
                            ' already used the deposit's GL account and "NA" is appended.
                            If ConfigurationManager.AppSettings("PostDeposit") = "1" Then
                                retDep = paidInvoices & "|" & DoDepositsubd(drDep)
                            Else
                                retDep = paidInvoices & "|NA"
                            End If

                            ' sbMsg is shared by every deposit and every branch; setting Length to
                            ' 0 clears the text the previous UPDATE left.
                            sbMsg.Length = 0
                            sbMsg.Append(" UPDATE " & ConfigurationManager.AppSettings("eSFADB") & ".dbo.t_bank_deposit_row ")
                            ' SomethingToDo counts deposit rows with status '1'. Writing '2' here,
                            ' or '0' when part of the deposit is left unapplied or on failure, takes
                            ' the row out of that count.
                            sbMsg.Append(" SET esfa_status = '" & If(pending > 0, "0", "2") & "' ")
                            ' Single quotes are removed before the summary goes inside the SQL
                            ' literal, and Mid keeps only the first 1000 characters.
                            sbMsg.Append(" ,comments = '" & Mid(retDep.Replace("'", ""), 1, 1000) & "' ")
                            ' The five key columns pass through SqlText, which doubles single
                            ' quotes, so each value stays inside its quoted literal.
                            sbMsg.Append(" WHERE doc_entry = '" & SqlText(drDep("doc_entry")) & "'")
                            sbMsg.Append(" AND bank_id = '" & SqlText(drDep("bank_id")) & "'")
                            sbMsg.Append(" AND account_num = '" & SqlText(drDep("account_num")) & "'")
                            sbMsg.Append(" AND cash_sum = '" & SqlText(drDep("cash_sum")) & "'")
                            sbMsg.Append(" AND receipt_num = '" & SqlText(drDep("receipt_num")) & "'")
                            MyLog.Log("Depósito totalmente procesado " & drDep("doc_entry") & "|" & drDep("bank_id") & "|" & drDep("account_num") & "|" & drDep("receipt_num") & " " & sbMsg.ToString)
                            WriteToUi("Depósito totalmente procesado " & drDep("doc_entry") & "|" & drDep("bank_id") & "|" & drDep("account_num") & "|" & drDep("receipt_num"))
                            ' The UPDATE runs after the payments were posted. If it throws, the
                            ' Catch below writes status '0' to the same row even though the
                            ' payments already exist in the ERP.
                            DBManager.ExecuteNonQuery(sbMsg.ToString)
                        Else
                            'si paso por aca es porque no se pudo aplicar las facturas hay pendientes notificar
                            sbMsg.Length = 0
                            ' The deposit exceeds the open balance: nothing is posted, and the row
                            ' goes back to status '0' with a fixed explanation.
                            sbMsg.Append(" UPDATE " & ConfigurationManager.AppSettings("eSFADB") & ".dbo.t_bank_deposit_row ")
                            sbMsg.Append(" SET esfa_status = '0' ")
                            sbMsg.Append(" ,comments = 'EL MONTO DEL DEPOSITO EXCEDE A LA SUMA DEL SALDO DE LAS FACTURAS ASOCIADAS' ")
                            sbMsg.Append(" WHERE doc_entry = '" & SqlText(drDep("doc_entry")) & "'")
                            sbMsg.Append(" AND bank_id = '" & SqlText(drDep("bank_id")) & "'")
                            sbMsg.Append(" AND account_num = '" & SqlText(drDep("account_num")) & "'")
                            sbMsg.Append(" AND cash_sum = '" & SqlText(drDep("cash_sum")) & "'")
                            sbMsg.Append(" AND receipt_num = '" & SqlText(drDep("receipt_num")) & "'")
                            MyLog.Log("EL MONTO DEL DEPOSITO EXCEDE A LA SUMA DEL SALDO DE LAS FACTURAS ASOCIADAS " & drDep("doc_entry") & "|" & drDep("bank_id") & "|" & drDep("account_num") & "|" & drDep("receipt_num") & " " & sbMsg.ToString)
                            WriteToUi("EL MONTO DEL DEPOSITO EXCEDE A LA SUMA DEL SALDO DE LAS FACTURAS ASOCIADAS " & drDep("doc_entry") & "|" & drDep("bank_id") & "|" & drDep("account_num") & "|" & drDep("receipt_num"))
                            DBManager.ExecuteNonQuery(sbMsg.ToString)
                        End If
                    Catch ex As Exception
                        ' Any exception for this deposit, including one from the UPDATEs above,
                        ' records status '0' and the exception text without quotes, and the loop
                        ' moves to the next deposit. If this UPDATE itself throws, control leaves
                        ' the deposit loop through the outer Catch.
                        sbMsg.Length = 0
                        sbMsg.Append(" UPDATE " & ConfigurationManager.AppSettings("eSFADB") & ".dbo.t_bank_deposit_row ")
                        sbMsg.Append(" SET esfa_status = '0' ")
                        ' Unlike the success path, this text is not cut to 1000 characters.
                        sbMsg.Append(" ,comments = '" & ex.Message.Replace("'", "") & "' ")
                        sbMsg.Append(" WHERE doc_entry = '" & SqlText(drDep("doc_entry")) & "'")
                        sbMsg.Append(" AND bank_id = '" & SqlText(drDep("bank_id")) & "'")
                        sbMsg.Append(" AND account_num = '" & SqlText(drDep("account_num")) & "'")
                        sbMsg.Append(" AND cash_sum = '" & SqlText(drDep("cash_sum")) & "'")
                        sbMsg.Append(" AND receipt_num = '" & SqlText(drDep("receipt_num")) & "'")
                        MyLog.Log("ERROR PROCESANDO SUBDEPOSITO " & drDep("doc_entry") & "|" & drDep("bank_id") & "|" & drDep("account_num") & "|" & drDep("receipt_num") & " " & sbMsg.ToString)
                        WriteToUi("ERROR PROCESANDO SUBDEPOSITO " & drDep("doc_entry") & "|" & drDep("bank_id") & "|" & drDep("account_num") & "|" & drDep("receipt_num"))
                        DBManager.ExecuteNonQuery(sbMsg.ToString)
                    End Try
                Next
            End If
            ' Returned even when some deposits failed. Per-deposit outcomes are kept only in
            ' t_bank_deposit_row and in the log.
            retAsString = "[0] Sincronizacion de pagos finalizado"
        Catch ex As Exception
            MyLog.LogError(ex, "syncPayments")
            retAsString = "[1] " & ex.Message
        End Try
        Return retAsString
    End Function

    ''' <summary>
    ''' Posts one cash deposit through the company's DepositsService, moving the row's Amount from
    ''' the seller's route account to the deposit's GL account. It returns the new deposit's
    ''' AbsEntry as text, or "Error creando deposito" with the message. It does not throw, so
    ''' SyncPaymentsSubDep stores either result in the row's comments.
    ''' </summary>
    Private Function DoDepositsubd(ByVal drdep As DataRow) As String

        Dim retstring As String
        Try
            '<caja> | <cuenta_banco> | <ID_transaccion_Esfa> | <Monto> | <Fecha>.
            Dim oCompService As SAPbobsCOM.CompanyService
            ' Uses the same _erpConn, so it relies on the connection opened by ConnectErp.
            oCompService = _erpConn.GetCompanyService()
            Dim oDepositsService As DepositsService
            oDepositsService = oCompService.GetBusinessService(ServiceTypes.DepositsService)
            Dim oDeposit As Deposit
            oDeposit = oDepositsService.GetDataInterface(DepositsServiceDataInterfaces.dsDeposit)
            ' dtCash marks a cash deposit, matching the cash payments SendPaymentSubDep posted
            ' into the route account before this call.
            oDeposit.DepositType = BoDepositTypeEnum.dtCash
            oDeposit.DepositCurrency = ConfigurationManager.AppSettings("Currency")
            ' Empty when V_Vendedores has no row for the seller or the lookup fails, because
            ' GetRouteAccount returns "" in those cases.
            oDeposit.AllocationAccount = GetRouteAccount(drdep("Vendedor_id"))
            oDeposit.DepositAccount = drdep("GlAccount")
            ' Takes Amount, a different column from the cash_sum that was spread over the
            ' invoices.
            oDeposit.TotalLC = drdep("Amount")
            oDeposit.JournalRemarks = drdep("receipt_num").ToString

            Dim receiptNum As String
            receiptNum = drdep("receipt_num").ToString.Trim
            ' BankReference keeps at most the last 11 characters of the trimmed receipt, e.g.
            ' "1234567890123" becomes "34567890123".
            If receiptNum.Length > 11 Then
                oDeposit.BankReference = receiptNum.Substring(receiptNum.Length - 11)
            Else
                oDeposit.BankReference = receiptNum
            End If
            ' BANK_ID, ACCOUNT_NUM and GlAccount differ in case from the names SyncPaymentsSubDep
            ' uses. DataRow lookup by name falls back to a case-insensitive match, so both
            ' spellings reach the same columns.
            oDeposit.Bank = drdep("BANK_ID").ToString
            oDeposit.BankAccountNum = drdep("ACCOUNT_NUM")
            oDeposit.DepositDate = drdep("Date_")
            Dim retNumber As DepositParams
            ' AddDeposit returns DepositParams, whose AbsEntry is the key of the created deposit.
            retNumber = oDepositsService.AddDeposit(oDeposit)
            MyLog.Log("Deposito creado " & retNumber.AbsEntry.ToString)
            retstring = retNumber.AbsEntry.ToString
        Catch ex As Exception
            MyLog.Log("Error creando deposito " & ex.Message)
            retstring = "Error creando deposito " & ex.Message
        End Try
        Return retstring
    End Function

    ''' <summary>
    ''' Looks up a seller's Cuenta in V_Vendedores and returns it as text. Any exception is caught
    ''' and yields "", so callers get an empty account instead of an error.
    ''' </summary>
    Private Function GetRouteAccount(ByVal theSalesPerson As String) As String
        Dim retAcct As String = ""
        Try
            Dim sqlstring As String
            sqlstring = " SELECT Cuenta " & _
                        " FROM " & ConfigurationManager.AppSettings("eSFAInterfaceDB") & ".dbo.V_Vendedores " & _
                        " WHERE vendedor_id = '" & SqlText(theSalesPerson) & "'"
            retAcct = GetSingleValue(sqlstring)
            MyLog.Log("GetRouteAccount|" & sqlstring & "|" & retAcct)
        Catch ex As Exception

        End Try
        Return retAcct
    End Function

    Public Overrides Function SyncDraftTransfers() As String
        Return MyBase.SyncDraftTransfers()
    End Function

    ''' <summary>
    ''' Does no work and returns "[0] Ok". In this class, deposits are posted only from
    ''' SyncPaymentsSubDep through DoDepositsubd.
    ''' </summary>
    Public Overrides Function SyncDeposits() As String
        Return "[0] Ok"
    End Function

    ''' <summary>
    ''' Posts a stock transfer from WAREHOUSE_ID to LOCATION_ID, with one line per detail row. It
    ''' returns "[0] Transferencia enviada |&lt;key&gt;", or "[1]" with the DI error or exception
    ''' text.
    ''' </summary>
    Public Overrides Function SendInventoryTransfer(theDt As DataRow, theDtDetail As DataTable) As String
        Dim retVal As String = ""
        _startTime = Now
        Try
            ' While disconnected nothing is attempted. retVal stays an empty string, which does
            ' not start with "[0]", and only the timing is written.
            If _erpConn.Connected Then
                Dim oBop As StockTransfer
                ' GetBusinessObject gives a new, empty document on each call, so nothing carries
                ' over from a previous transfer.
                oBop = _erpConn.GetBusinessObject(BoObjectTypes.oStockTransfer)
                oBop.DocObjectCode = BoObjectTypes.oStockTransfer
                oBop.DocDate = theDt.Item("DATE_")
                oBop.FromWarehouse = theDt.Item("WAREHOUSE_ID")
                oBop.ToWarehouse = theDt.Item("LOCATION_ID")
                ' The Lines collection starts with one line. The first row fills it, and each
                ' later row calls Lines.Add first, so three rows call Add twice. With no rows the
                ' transfer is sent without lines.
                If theDtDetail.Rows.Count > 0 Then
                    For i As Integer = 0 To theDtDetail.Rows.Count - 1
                        If i > 0 Then
                            oBop.Lines.Add()
                        End If
                        oBop.Lines.FromWarehouseCode = theDt.Item("WAREHOUSE_ID")
                        oBop.Lines.WarehouseCode = theDt.Item("LOCATION_ID")
                        oBop.Lines.ItemCode = theDtDetail.Rows(i).Item("ITEM_ID")
                        oBop.Lines.Quantity = theDtDetail.Rows(i).Item("QTY_PRODUCT")
                    Next
                End If

                ' Add returns 0 on success. GetNewObjectCode then gives the key of the document
                ' just added; on failure, GetLastError gives the code and text instead.
                _lRetCode = oBop.Add()
                If _lRetCode <> 0 Then
                    _erpConn.GetLastError(_lErrCode, _sErrMsg)
                    retVal = "[1] Error |" & _sErrMsg
                Else
                    Dim newEntry As String = ""
                    _erpConn.GetNewObjectCode(newEntry)
                    retVal = "[0] Transferencia enviada |" & newEntry
                End If
            End If
        Catch ex As Exception
            retVal = "[1] " & ex.Message
        End Try
        ' Measured on both success and failure, and written to the UI next to the status.
        _elapsedTime = Now.Subtract(_startTime)
        WriteToUi(retVal & " elapsed time: " & _elapsedTime.TotalSeconds.ToString & " sec")
        MyLog.Log(" elapsed time: " & _elapsedTime.TotalSeconds.ToString)

        Return retVal
    End Function

    ''' <summary>
    ''' Follows the flow of SendInventoryTransfer but saves a stock-transfer draft. The business
    ''' partner comes from CustomerForTransfers, and the header gets no source or target warehouse.
    ''' </summary>
    Public Overrides Function SendDraftTransfer(theDt As DataRow, theDtDetail As DataTable) As String
        Dim retVal As String = ""
        _startTime = Now
        Try
            If _erpConn.Connected Then
                Dim oBop As StockTransfer
                oBop = _erpConn.GetBusinessObject(BoObjectTypes.oStockTransferDraft)
                oBop.DocObjectCode = BoObjectTypes.oStockTransferDraft
                oBop.CardCode = ConfigurationManager.AppSettings("CustomerForTransfers")

                oBop.DocDate = theDt.Item("fecha")
                ' U_TipoPoliza "2" sets these drafts apart from the "3" drafts that SendSalesOrder
                ' creates.
                oBop.UserFields.Fields.Item("U_TipoPoliza").Value = "2"
                If theDtDetail.Rows.Count > 0 Then
                    For i As Integer = 0 To theDtDetail.Rows.Count - 1
                        If i > 0 Then
                            oBop.Lines.Add()
                        End If
                        ' Each line takes its warehouse from the detail row's sede.
                        oBop.Lines.WarehouseCode = theDtDetail.Rows(i).Item("sede")
                        oBop.Lines.ItemCode = theDtDetail.Rows(i).Item("part_id")
                        oBop.Lines.Quantity = theDtDetail.Rows(i).Item("req_qty")
                    Next
                End If

                _lRetCode = oBop.Add()
                If _lRetCode <> 0 Then
                    _erpConn.GetLastError(_lErrCode, _sErrMsg)
                    retVal = "[1] Error |" & _sErrMsg
                Else
                    Dim newEntry As String = ""
                    _erpConn.GetNewObjectCode(newEntry)
                    retVal = "[0] Transferencia enviada |" & newEntry
                End If
            End If
        Catch ex As Exception
            retVal = "[1] " & ex.Message
        End Try
        _elapsedTime = Now.Subtract(_startTime)
        WriteToUi(retVal & " elapsed time: " & _elapsedTime.TotalSeconds.ToString & " sec")
        MyLog.Log(" elapsed time: " & _elapsedTime.TotalSeconds.ToString)

        Return retVal
    End Function

    ''' <summary>
    ''' Posts a real sales order from an eSFA order row when SendSalesOrder is set to delegate here.
    ''' Series and number go into NumAtCard, U_serieESFA and U_codigoESFA, and into Comments with
    ''' doc_entry, so the ERP document can be traced back. A canceled order is still posted, with a
    ''' placeholder line.
    ''' </summary>
    Public Function SendPureSalesOrder(theSo As DataRow, theSoDetail As DataTable) As String
        Dim retVal As String = ""
        _startTime = Now
        Try
            If _erpConn.Connected Then
                Dim oBop As Documents
                oBop = _erpConn.GetBusinessObject(BoObjectTypes.oOrders)
                oBop.DocType = BoDocumentTypes.dDocument_Items
                ' Only "Y" marks the document as handwritten; any other value, including "N",
                ' gives tNO.
                If theSo.Item("hand_written") = "Y" Then
                    oBop.HandWritten = BoYesNoEnum.tYES
                Else
                    oBop.HandWritten = BoYesNoEnum.tNO
                End If
                oBop.DocDate = theSo.Item("doc_date")
                oBop.DocDueDate = theSo.Item("doc_due_date")
                oBop.TaxDate = theSo.Item("doc_date")
                oBop.SeriesString = ""
                ' NumAtCard is "series-doc_num": series A and number 15 give "A-15".
                oBop.NumAtCard = theSo.Item("series") & "-" & theSo.Item("doc_num")
                oBop.UserFields.Fields.Item("U_codigoESFA").Value = theSo.Item("doc_num").ToString
                oBop.UserFields.Fields.Item("U_serieESFA").Value = theSo.Item("series")

                oBop.Comments = theSo.Item("comments") & ", serie: " & theSo.Item("series") & ", numero: " & theSo.Item("doc_num") & ", doc eSFA: " & theSo.Item("doc_entry")
                oBop.CardCode = theSo.Item("card_code")
                oBop.SalesPersonCode = theSo.Item("slp_code")
                ' An empty detail table skips both branches, so the order is added with no lines
                ' filled.
                If theSoDetail.Rows.Count > 0 Then

                    ' Only "N" counts as active; any other canceled value takes the placeholder
                    ' branch.
                    If theSo.Item("canceled") = "N" Then
                        For i As Integer = 0 To theSoDetail.Rows.Count - 1
                            If i > 0 Then
                                oBop.Lines.Add()
                            End If
                            oBop.Lines.ItemCode = theSoDetail.Rows(i).Item("item_code")
                            oBop.Lines.Quantity = theSoDetail.Rows(i).Item("quantity")
                            ' The row's price is taken as tax-inclusive (PriceAfterVAT), and every
                            ' line uses the single erpTaxCode.
                            oBop.Lines.PriceAfterVAT = theSoDetail.Rows(i).Item("price")
                            oBop.Lines.TaxCode = ConfigurationManager.AppSettings("erpTaxCode")
                            oBop.Lines.TaxLiable = BoYesNoEnum.tYES
                            oBop.Lines.WTLiable = BoYesNoEnum.tYES
                            oBop.Lines.WarehouseCode = theSoDetail.Rows(i).Item("whs_code")
                        Next
                    Else
                        ' A canceled order becomes one CanceledItem line, quantity 1 at price 0,
                        ' in the first detail row's warehouse, so the document exists with zero
                        ' value.
                        MyLog.Log("Esta orden esta ANULADA")
                        oBop.Lines.ItemCode = ConfigurationManager.AppSettings("CanceledItem")
                        oBop.Lines.Quantity = 1
                        oBop.Lines.PriceAfterVAT = 0
                        oBop.Lines.TaxCode = ConfigurationManager.AppSettings("erpTaxCode")
                        oBop.Lines.TaxLiable = BoYesNoEnum.tYES
                        oBop.Lines.WTLiable = BoYesNoEnum.tYES
                        oBop.Lines.WarehouseCode = theSoDetail.Rows(0).Item("whs_code")
                    End If
                End If
                _lRetCode = oBop.Add()
                If _lRetCode <> 0 Then
                    _erpConn.GetLastError(_lErrCode, _sErrMsg)
                    retVal = "[1] Error |" & _sErrMsg
                Else
                    Dim newEntry As String = ""
                    _erpConn.GetNewObjectCode(newEntry)
                    retVal = "[0] Orden enviada |" & newEntry
                End If
                MyLog.Log(retVal)
            End If
        Catch ex As Exception
            MyLog.LogError(ex, "sendSalesOrder")
            retVal = "[1] " & ex.Message
        End Try
        _elapsedTime = Now.Subtract(_startTime)
        WriteToUi(retVal & " elapsed time: " & _elapsedTime.TotalSeconds.ToString & " sec")
        MyLog.Log(" elapsed time: " & _elapsedTime.TotalSeconds.ToString)

        Return retVal
    End Function

    ''' <summary>
    ''' With SendPureSalesOrder = "1" the order goes to SendPureSalesOrder. Otherwise it is saved as
    ''' a stock-transfer draft tagged U_TipoPoliza "3". The route's source warehouse comes from
    ''' GetSapWhs, and the route and dispatch date go into user fields. The customer's code and name
    ''' appear only in Comments. SomethingToDo follows the same setting to choose which table to
    ''' count.
    ''' </summary>
    Public Overrides Function SendSalesOrder(theSo As DataRow, theSoDetail As DataTable) As String
        If ConfigurationManager.AppSettings("SendPureSalesOrder") = "1" Then
            Return SendPureSalesOrder(theSo, theSoDetail)
        End If

        Dim retVal As String = ""
        _startTime = Now
        Try
            If _erpConn.Connected Then
                Dim oBop As Documents
                oBop = _erpConn.GetBusinessObject(BoObjectTypes.oDrafts)
                oBop.DocType = BoDocumentTypes.dDocument_Items
                ' The draft holds a stock transfer rather than an order. Its lines carry only
                ' warehouse, item and quantity, and its partner is the fixed CustomerForTransfers.
                oBop.DocObjectCode = BoObjectTypes.oStockTransfer
                oBop.CardCode = ConfigurationManager.AppSettings("CustomerForTransfers")
                oBop.DocDate = theSo.Item("fecha")
                oBop.UserFields.Fields.Item("U_serieESFA").Value = theSo.Item("esfa_series")
                oBop.UserFields.Fields.Item("U_codigoESFA").Value = theSo.Item("esfa_doc_num").ToString
                oBop.UserFields.Fields.Item("U_TipoPoliza").Value = "3"
                ' GetSapWhs has no Try, so a failed lookup throws into the Catch and the draft is
                ' not added.
                oBop.UserFields.Fields.Item("U_bodegaorigenESFA").Value = GetSapWhs(theSo.Item("route_id"), theSo.Item("system_company_id"))
                oBop.UserFields.Fields.Item("U_rutaESFA").Value = theSo.Item("route_id")
                oBop.UserFields.Fields.Item("U_fechadespachoESFA").Value = theSo.Item("doc_due_date")
                oBop.Comments = theSo.Item("card_code") & " " & theSo.Item("card_name")
                If theSoDetail.Rows.Count > 0 Then
                    For i As Integer = 0 To theSoDetail.Rows.Count - 1
                        If i > 0 Then
                            oBop.Lines.Add()
                        End If
                        oBop.Lines.WarehouseCode = theSoDetail.Rows(i).Item("sede")
                        oBop.Lines.ItemCode = theSoDetail.Rows(i).Item("part_id")
                        oBop.Lines.Quantity = theSoDetail.Rows(i).Item("req_qty")
                    Next
                End If

                _lRetCode = oBop.Add()
                If _lRetCode <> 0 Then
                    _erpConn.GetLastError(_lErrCode, _sErrMsg)
                    retVal = "[1] Error |" & _sErrMsg
                Else
                    Dim newEntry As String = ""
                    _erpConn.GetNewObjectCode(newEntry)
                    retVal = "[0] Orden enviada |" & newEntry
                End If
            End If
        Catch ex As Exception
            retVal = "[1] " & ex.Message
        End Try
        _elapsedTime = Now.Subtract(_startTime)
        WriteToUi(retVal & " elapsed time: " & _elapsedTime.TotalSeconds.ToString & " sec")
        MyLog.Log(" elapsed time: " & _elapsedTime.TotalSeconds.ToString)

        Return retVal
    End Function

    ''' <summary>
    ''' Posts an invoice, or a debit memo when object_type is -19, for an eSFA invoice row. The
    ''' project comes from the customer's u_codagencia through GetSapProject, and the series from
    ''' the route through GetSapSerie. Neither helper catches errors, so a failed lookup returns
    ''' "[1]" before anything is added. Serial numbers are attached per line when the eSFA line has
    ''' any.
    ''' </summary>
    Public Overrides Function SendInvoice(theInvoice As DataRow, theInvoiceDetail As DataTable) As String
        Dim retVal As String = ""
        _startTime = Now
        Try
            If _erpConn.Connected Then
                ' Read before the document is built because both the header and the lines use it.
                Dim sfaProject As String = GetSapProject(theInvoice.Item("card_code"))
                Dim serie As Long
                Dim oBop As Documents
                oBop = _erpConn.GetBusinessObject(BoObjectTypes.oInvoices)
                oBop.DocType = BoDocumentTypes.dDocument_Items
                If theInvoice.Item("hand_written") = "Y" Then
                    oBop.HandWritten = BoYesNoEnum.tYES
                Else
                    oBop.HandWritten = BoYesNoEnum.tNO
                End If
                oBop.DocDate = theInvoice.Item("doc_date")
                oBop.DocDueDate = theInvoice.Item("doc_due_date")
                oBop.TaxDate = theInvoice.Item("doc_date")
                ' CLng in GetSapSerie throws on a non-numeric result, which ends in the Catch
                ' below with "[1]".
                serie = GetSapSerie(theInvoice.Item("route_id"), theInvoice.Item("system_company_id"))
                oBop.Series = serie
                oBop.SeriesString = ""
                oBop.NumAtCard = theInvoice.Item("series") & "-" & theInvoice.Item("doc_num")
                oBop.UserFields.Fields.Item("U_codigoESFA").Value = theInvoice.Item("doc_num").ToString
                oBop.UserFields.Fields.Item("U_serieESFA").Value = theInvoice.Item("series")
                oBop.Comments = theInvoice.Item("comments") & ", serie: " & theInvoice.Item("series") & ", numero: " & theInvoice.Item("doc_num") & ", doc eSFA: " & theInvoice.Item("doc_entry")
                oBop.CardCode = theInvoice.Item("card_code")
                oBop.SalesPersonCode = theInvoice.Item("slp_code")
                ' object_type -19 posts a debit memo. Its series comes from DalreliaMSeries
                ' and replaces the route series set above. It gets no project, and its lines
                ' are not tax liable.
                If theInvoice.Item("object_type") = -19 Then
                    oBop.DocumentSubType = BoDocumentSubType.bod_DebitMemo
                    oBop.Series = ConfigurationManager.AppSettings("DalreliaMSeries")
                Else
                    If sfaProject <> "" Then oBop.Project = sfaProject
                End If
                If theInvoiceDetail.Rows.Count > 0 Then
                    If theInvoice.Item("canceled") = "N" Then
                        Dim ii As Integer = 0
                        Dim dtSerials As DataSet
                        Dim serialIndex As Integer
                        ' A counter loop, so ii also serves as the line index given to each serial
                        ' below.
                        Do While ii < theInvoiceDetail.Rows.Count
                            If ii > 0 Then
                                oBop.Lines.Add()
                            End If
                            oBop.Lines.ItemCode = theInvoiceDetail.Rows(ii).Item("item_code")
                            oBop.Lines.Quantity = theInvoiceDetail.Rows(ii).Item("quantity")
                            oBop.Lines.PriceAfterVAT = theInvoiceDetail.Rows(ii).Item("price")
                            oBop.Lines.TaxCode = ConfigurationManager.AppSettings("erpTaxCode")
                            If theInvoice.Item("object_type") = -19 Then
                                oBop.Lines.TaxLiable = BoYesNoEnum.tNO
                            Else
                                oBop.Lines.TaxLiable = BoYesNoEnum.tYES
                            End If
                            oBop.Lines.WTLiable = BoYesNoEnum.tYES
                            oBop.Lines.WarehouseCode = theInvoiceDetail.Rows(ii).Item("whs_code")
                            ' Set on every line whenever a project was found, debit memos
                            ' included, even though a debit memo's header gets none.
                            If sfaProject <> "" Then oBop.Lines.ProjectCode = sfaProject
                            'seriales
                            If CountLineSerials(theInvoice.Item("doc_entry"), theInvoiceDetail.Rows(ii).Item("line_num")).Trim <> "0" Then
                                ' On failure GetLineSerials returns Nothing. The Tables access
                                ' below then throws into the outer Catch, giving "[1]" with no
                                ' document added.
                                dtSerials = Me.GetLineSerials(theInvoice.Item("doc_entry"), theInvoiceDetail.Rows(ii).Item("line_num"), theInvoiceDetail.Rows(ii).Item("whs_code"), theInvoiceDetail.Rows(ii).Item("item_code"))
                                If dtSerials.Tables("t_serials").Rows.Count > 0 Then
                                    serialIndex = 0
                                    For Each drSerial As DataRow In dtSerials.Tables("t_serials").Rows
                                        ' Uses the same pattern as lines: the first serial fills
                                        ' the existing entry, and later ones call
                                        ' SerialNumbers.Add first. BaseLineNumber ties each serial
                                        ' to line ii.
                                        If serialIndex > 0 Then
                                            oBop.Lines.SerialNumbers.Add()
                                        End If
                                        oBop.Lines.SerialNumbers.BaseLineNumber = ii
                                        ' SERIE_NUM fills InternalSerialNumber and ERP_SERIAL
                                        ' fills SystemSerialNumber.
                                        oBop.Lines.SerialNumbers.InternalSerialNumber = drSerial.Item("SERIE_NUM")
                                        oBop.Lines.SerialNumbers.SystemSerialNumber = drSerial.Item("ERP_SERIAL")
                                        serialIndex += 1
                                    Next
                                End If
                            End If 'cuenta seriales
                            ii += 1
                        Loop
                    Else
                        ' A canceled invoice gets the same single CanceledItem line at price 0 as
                        ' a canceled order.
                        MyLog.Log("Esta Factura esta ANULADA")
                        oBop.Lines.ItemCode = ConfigurationManager.AppSettings("CanceledItem")
                        oBop.Lines.Quantity = 1
                        oBop.Lines.PriceAfterVAT = 0
                        oBop.Lines.TaxCode = ConfigurationManager.AppSettings("erpTaxCode")
                        oBop.Lines.TaxLiable = BoYesNoEnum.tYES
                        oBop.Lines.WTLiable = BoYesNoEnum.tYES
                        oBop.Lines.WarehouseCode = theInvoiceDetail.Rows(0).Item("whs_code")
                    End If
                End If
                _lRetCode = oBop.Add()
                If _lRetCode <> 0 Then
                    _erpConn.GetLastError(_lErrCode, _sErrMsg)
                    retVal = "[1] Error |" & _sErrMsg
                Else
                    Dim newEntry As String = ""
                    _erpConn.GetNewObjectCode(newEntry)
                    retVal = "[0] Factura enviada |" & newEntry
                End If
                MyLog.Log(retVal)
            End If
        Catch ex As Exception
            MyLog.LogError(ex, "sendInvoice")
            retVal = "[1] " & ex.Message
        End Try
        _elapsedTime = Now.Subtract(_startTime)
        WriteToUi(retVal & " elapsed time: " & _elapsedTime.TotalSeconds.ToString & " sec")
        MyLog.Log(" elapsed time: " & _elapsedTime.TotalSeconds.ToString)
        Return retVal
    End Function

    ''' <summary>
    ''' Posts one incoming payment that applies totaltopay to a single invoice, identified in the
    ''' ERP by the row's VM_REFERENCE. SyncPaymentsSubDep calls it for each share of a deposit and
    ''' splits its "[0] ...|&lt;key&gt;" result to get the payment key. Payment series, pay-to code
    ''' and rounding come from PymtInvSeries, PymtCode and PymtPrecision.
    ''' </summary>
    Public Overrides Function SendPaymentSubDep(oInvoice As DataRow, glAccount As String, comments As String, depositBol As String, totaltopay As Double)
        Dim retVal As String = ""
        _startTime = Now
        Dim pymtPrecision As Int32
        ' The number of decimals for Math.Round on payment amounts: at 2, 100.456 becomes 100.46.
        ' Math.Round rounds midpoints to even, so 0.125 becomes 0.12.
        pymtPrecision = ConfigurationManager.AppSettings("PymtPrecision")
        Try
            If _erpConn.Connected Then
                Dim oBop As Payments
                oBop = _erpConn.GetBusinessObject(BoObjectTypes.oIncomingPayments)
                ' rCustomer: the money comes from the customer in CardCode. Payment and due date
                ' both take the invoice's doc_date.
                oBop.DocType = BoRcptTypes.rCustomer
                oBop.HandWritten = BoYesNoEnum.tNO
                oBop.DocDate = oInvoice.Item("doc_date")
                oBop.DueDate = oInvoice.Item("doc_date")
                oBop.CardCode = oInvoice.Item("card_code").ToString.Trim
                oBop.PayToCode = ConfigurationManager.AppSettings("PymtCode")
                oBop.Series = ConfigurationManager.AppSettings("PymtInvSeries")
                ' With PostDeposit = "1", the cash lands in the seller's route account, from which
                ' DoDepositsubd later moves it. Otherwise it goes straight to the GL account
                ' passed in.
                If ConfigurationManager.AppSettings("PostDeposit") = "1" Then
                    oBop.CashAccount = GetRouteAccount(oInvoice.Item("vendedor_id").ToString.Trim)
                Else
                    oBop.CashAccount = glAccount
                End If
                ' CashSum and SumApplied use the same rounded figure, so the payment total equals
                ' the amount applied to the invoice.
                oBop.CashSum = Math.Round(totaltopay, pymtPrecision)
                'se aplica por factura
                oBop.Remarks = comments
                oBop.JournalRemarks = comments
                ' Mid keeps the first 8 characters, e.g. "1234567890" becomes "12345678"; shorter
                ' values stay whole.
                oBop.Reference1 = Mid(depositBol, 1, 8)
                oBop.CounterReference = Mid(depositBol, 1, 8)
                ' Convert.ToInt32 throws on a non-numeric VM_REFERENCE. The Catch turns that into
                ' "[1]", which SyncPaymentsSubDep treats as a failed attempt and retries.
                oBop.Invoices.DocEntry = Convert.ToInt32(oInvoice.Item("VM_REFERENCE"))
                oBop.Invoices.SumApplied = Math.Round(totaltopay, pymtPrecision)
                _lRetCode = oBop.Add()
                If _lRetCode <> 0 Then
                    _erpConn.GetLastError(_lErrCode, _sErrMsg)
                    retVal = "[1] Error |" & _sErrMsg
                Else
                    Dim newEntry As String = ""
                    _erpConn.GetNewObjectCode(newEntry)
                    retVal = "[0] Pago enviado |" & newEntry
                End If
                MyLog.Log(retVal)
            End If
        Catch ex As Exception
            MyLog.LogError(ex, "sendPayment")
            retVal = "[1] " & ex.Message
        End Try
        _elapsedTime = Now.Subtract(_startTime)
        WriteToUi(retVal & " | Tiempo Transcurrido (segundos) " & _elapsedTime.TotalSeconds.ToString)
        MyLog.Log(" elapsed time: " & _elapsedTime.TotalSeconds.ToString)
        Return retVal
    End Function


    ''' <summary>
    ''' Posts one incoming payment for an eSFA payment row, combining its cash, check and deposit
    ''' parts. Each part row applies its rounded sum_applied to one invoice given by VM_REFERENCE.
    ''' Any of the three tables may be Nothing or empty, and is then skipped. glAccount is the cash
    ''' account for cash and deposit rows, and depositBol supplies the references.
    ''' </summary>
    Public Overrides Function SendPayment(thePayment As DataRow, thePaymentCash As DataTable, thePaymentChecks As DataTable, thePaymentDeposits As DataTable, glAccount As String, comments As String, depositBol As String) As String
        Dim retVal As String = ""
        _startTime = Now
        Dim pymtPrecision As Int32
        pymtPrecision = ConfigurationManager.AppSettings("PymtPrecision")
        Try
            If _erpConn.Connected Then
                Dim oBop As Payments
                oBop = _erpConn.GetBusinessObject(BoObjectTypes.oIncomingPayments)
                oBop.DocType = BoRcptTypes.rCustomer
                If thePayment.Item("hand_written") = "Y" Then
                    oBop.HandWritten = BoYesNoEnum.tYES
                Else
                    oBop.HandWritten = BoYesNoEnum.tNO
                End If
                oBop.DocDate = thePayment.Item("doc_date")
                oBop.DueDate = thePayment.Item("doc_date")
                oBop.CardCode = thePayment.Item("card_code").ToString.Trim
                ' Fixed to "FACTURACION" here, while SendPaymentSubDep reads the pay-to code from
                ' PymtCode.
                oBop.PayToCode = "FACTURACION"
                ' Cash, check and deposit rows each apply one invoice line, numbered across the three.
                Dim invoiceLine As Integer = 0
                If Not thePaymentCash Is Nothing Then
                    If thePaymentCash.Rows.Count > 0 Then
                        MyLog.Log("CashPayments " & thePaymentCash.Rows.Count.ToString)
                        Dim rowIndex As Integer = 0
                        oBop.CashAccount = glAccount
                        ' CashSum starts at 0 and grows by each rounded sum_applied, so it equals
                        ' the sum of the cash and deposit invoice lines. For example, 100.004 and
                        ' 50.006 at precision 2 give 100.00 + 50.01 = 150.01.
                        oBop.CashSum = 0
                        ' Remarks take DEP_SERIE and DEP_DOC_NUM from the first cash row, since
                        ' rowIndex is still 0. A deposit part below overwrites them with its own
                        ' first row.
                        oBop.Remarks = thePaymentCash.Rows(0).Item("DEP_SERIE") & "|" & thePaymentCash.Rows(rowIndex).Item("DEP_DOC_NUM")
                        oBop.JournalRemarks = comments
                        oBop.Reference1 = Mid(depositBol, 1, 8)
                        oBop.CounterReference = Mid(depositBol, 1, 8)
                        Do While rowIndex <= thePaymentCash.Rows.Count - 1
                            If invoiceLine > 0 Then
                                ' Add() appends an invoice line, and SetCurrentLine(invoiceLine)
                                ' moves to it.
                                oBop.Invoices.Add()
                                oBop.Invoices.SetCurrentLine(invoiceLine)
                            End If
                            oBop.CashSum += Math.Round(thePaymentCash.Rows(rowIndex).Item("sum_applied"), pymtPrecision)
                            oBop.Invoices.DocEntry = CInt(thePaymentCash.Rows(rowIndex).Item("VM_REFERENCE"))
                            oBop.Invoices.SumApplied = Math.Round(thePaymentCash.Rows(rowIndex).Item("sum_applied"), pymtPrecision)
                            invoiceLine += 1
                            rowIndex = rowIndex + 1
                        Loop
                    End If
                End If
                If Not thePaymentChecks Is Nothing Then
                    If thePaymentChecks.Rows.Count > 0 Then
                        MyLog.Log("CheckPayments " & thePaymentChecks.Rows.Count.ToString)
                        Dim rowIndex As Integer = 0
                        ' Checks have their own collection, indexed by rowIndex. Each check row
                        ' adds one check and, separately, one invoice line at invoiceLine.
                        Do While rowIndex <= thePaymentChecks.Rows.Count - 1
                            If rowIndex > 0 Then
                                oBop.Checks.Add()
                                oBop.Checks.SetCurrentLine(rowIndex)
                            End If
                            ' Check amounts go to CheckSum and are not added to CashSum.
                            oBop.Checks.CheckSum = Math.Round(thePaymentChecks.Rows(rowIndex).Item("sum_applied"), pymtPrecision)
                            If invoiceLine > 0 Then
                                oBop.Invoices.Add()
                                oBop.Invoices.SetCurrentLine(invoiceLine)
                            End If
                            oBop.Invoices.DocEntry = CInt(thePaymentChecks.Rows(rowIndex).Item("VM_REFERENCE"))
                            oBop.Invoices.SumApplied = Math.Round(thePaymentChecks.Rows(rowIndex).Item("sum_applied"), pymtPrecision)
                            invoiceLine += 1
                            rowIndex = rowIndex + 1
                        Loop
                    End If
                End If
                If Not thePaymentDeposits Is Nothing Then
                    If thePaymentDeposits.Rows.Count > 0 Then
                        MyLog.Log("DepositPayments " & thePaymentDeposits.Rows.Count.ToString)
                        Dim rowIndex As Integer = 0
                        ' Deposit rows reuse the cash fields. CashAccount is the same glAccount,
                        ' and their amounts add onto whatever CashSum the cash rows left, e.g.
                        ' cash 100 plus deposit 50 gives 150.
                        oBop.CashAccount = glAccount
                        oBop.Remarks = thePaymentDeposits.Rows(rowIndex).Item("DEP_SERIE") & "|" & thePaymentDeposits.Rows(rowIndex).Item("DEP_DOC_NUM")
                        oBop.JournalRemarks = comments
                        oBop.Reference1 = Mid(depositBol, 1, 8)
                        oBop.CounterReference = Mid(depositBol, 1, 8)
                        Do While rowIndex <= thePaymentDeposits.Rows.Count - 1
                            If invoiceLine > 0 Then
                                oBop.Invoices.Add()
                                oBop.Invoices.SetCurrentLine(invoiceLine)
                            End If
                            oBop.CashSum += Math.Round(thePaymentDeposits.Rows(rowIndex).Item("sum_applied"), pymtPrecision)
                            oBop.Invoices.DocEntry = CInt(thePaymentDeposits.Rows(rowIndex).Item("VM_REFERENCE"))
                            oBop.Invoices.SumApplied = Math.Round(thePaymentDeposits.Rows(rowIndex).Item("sum_applied"), pymtPrecision)
                            invoiceLine += 1
                            rowIndex = rowIndex + 1
                        Loop
                    End If
                End If
                ' With all three tables empty or Nothing, the payment is added with no invoice
                ' lines or amounts, and the result of Add decides the status.
                _lRetCode = oBop.Add()
                If _lRetCode <> 0 Then
                    _erpConn.GetLastError(_lErrCode, _sErrMsg)
                    retVal = "[1] Error |" & _sErrMsg
                Else
                    Dim newEntry As String = ""
                    _erpConn.GetNewObjectCode(newEntry)
                    retVal = "[0] Pago enviado |" & newEntry
                End If
                MyLog.Log(retVal)
            End If
        Catch ex As Exception
            MyLog.LogError(ex, "sendPayment")
            retVal = "[1] " & ex.Message
        End Try
        _elapsedTime = Now.Subtract(_startTime)
        WriteToUi(retVal & " | Tiempo Transcurrido (segundos) " & _elapsedTime.TotalSeconds.ToString)
        MyLog.Log(" elapsed time: " & _elapsedTime.TotalSeconds.ToString)
        Return retVal
    End Function

    Public Function SendDeposit(thePayment As DataRow, thePaymentCash As DataTable, thePaymentChecks As DataTable) As String
        Dim retVal As String = ""
        Try
            If _erpConn.Connected Then
                Dim oBop As JournalEntries
                oBop = _erpConn.GetBusinessObject(BoObjectTypes.oJournalEntries)
                oBop.TaxDate = Now
                oBop.Lines.AccountCode = "110000"
                oBop.Lines.ContraAccount = "10110"
                oBop.Lines.Credit = 0
                oBop.Lines.Debit = 150
                oBop.Lines.DueDate = "11/13/ 2012"
                oBop.Lines.ReferenceDate1 = Now
                oBop.Lines.ShortName = "110000"
                oBop.Lines.TaxDate = Now
                oBop.Lines.Add()
                oBop.Lines.SetCurrentLine(1)
                oBop.Lines.AccountCode = "10110"
                oBop.Lines.ContraAccount = "110000"
                oBop.Lines.Credit = 150
                oBop.Lines.Debit = 0
                oBop.Lines.DueDate = "11/13/ 2012"
                oBop.Lines.ReferenceDate1 = Now
                oBop.Lines.ShortName = "10110"
                oBop.Lines.TaxDate = Now
                retVal = "[0] Deposito enviado"
            End If
        Catch ex As Exception
            retVal = "[1] " & ex.Message
        End Try
        WriteToUi(retVal & "")
        Return retVal
    End Function

    ''' <summary>
    ''' Maps DIlanguage, compared case-insensitively, to a DI language; "ln_spanish_la" gives
    ''' ln_Spanish_La. Any other value, an empty one included, falls back to English.
    ''' </summary>
    Private Function GetLanguage(ByVal lang As String) As Integer
        Select Case UCase(lang)
            Case "LN_ENGLISH"
                Return BoSuppLangs.ln_English
            Case "LN_SPANISH"
                Return BoSuppLangs.ln_Spanish
            Case "LN_SPANISH_LA"
                Return BoSuppLangs.ln_Spanish_La
            Case Else
                Return BoSuppLangs.ln_English
        End Select
    End Function

    ''' <summary>
    ''' Maps DIdbTypeStr the same way. Four SQL Server versions are recognised, e.g. "dst_mssql2012"
    ''' gives dst_MSSQL2012, and anything else becomes dst_MSSQL2008.
    ''' </summary>
    Private Function GetDbType(ByVal dbtype As String) As Integer
        Select Case UCase(dbtype)
            Case "DST_MSSQL2014"
                Return BoDataServerTypes.dst_MSSQL2014
            Case "DST_MSSQL2012"
                Return BoDataServerTypes.dst_MSSQL2012
            Case "DST_MSSQL2008"
                Return BoDataServerTypes.dst_MSSQL2008
            Case "DST_MSSQL2005"
                Return BoDataServerTypes.dst_MSSQL2005
            Case Else
                Return BoDataServerTypes.dst_MSSQL2008
        End Select
    End Function

    ''' <summary>
    ''' Loads the DI settings, copies them onto _erpConn and connects. Run it before any Send
    ''' method, since those do nothing while Connected is false. The result is "[0] Conectado", or
    ''' "[1] NO Conectado" with the DI error or exception text, and Finally writes it to the UI in
    ''' every case.
    ''' </summary>
    Public Overrides Function ConnectErp() As String
        Dim retVal As String
        retVal = "[1] NO Conectado "

        ' Re-reads the settings on every call, so a reconnect uses whatever ConfigurationManager
        ' returns at that moment.
        GetConnectionInfo()

        'property of the instance of the Company object
        _erpConn.LicenseServer = _licServer
        _erpConn.CompanyDB = _dbName
        _erpConn.UserName = _userName
        _erpConn.Password = _userPwd
        _erpConn.language = GetLanguage(_language)
        _erpConn.Server = _dbServer
        _erpConn.DbServerType = GetDbType(_dbTypeStr)
        _erpConn.DbUserName = _dbUserName
        _erpConn.DbPassword = _dbUserPwd
        Try
            _erpConn.Connect()
            ' The return value of Connect is not read. Connected decides the result, and
            ' GetLastError supplies the reason when it is false.
            If _erpConn.Connected Then
                retVal = "[0] Conectado"
                MyLog.Log("CONECTADO ")
            Else
                _erpConn.GetLastError(_lErrCode, _sErrMsg)
                retVal = "[1] NO Conectado " & _sErrMsg
                MyLog.Log("ERROR CONECTANDO -" & _sErrMsg)
            End If
        Catch ex As Exception
            retVal = "[1] NO Conectado " & ex.Message
        Finally
            WriteToUi(retVal)
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Disconnects only an open connection, so a second call just skips Disconnect. The result is
    ''' "[0] Sap Disconnected" either way.
    ''' </summary>
    Public Overrides Function DisconnectErp() As String
        If _erpConn.Connected Then
            _erpConn.Disconnect()
        End If
        Dim retVal As String = "[0] Sap Disconnected"
        WriteToUi(retVal)
        Return retVal
    End Function

    ''' <summary>
    ''' Probes the live connection by loading the CustomerForTransfers business partner, and returns
    ''' True only when GetByKey finds it. A missing partner and any exception both give False, so
    ''' the setting must name an existing partner for this check to pass.
    ''' </summary>
    Public Overrides Function CheckConnection() As Boolean
        Dim retValbool As Boolean = False
        Try
            Dim BP As BusinessPartners = _erpConn.GetBusinessObject(BoObjectTypes.oBusinessPartners)
            Dim checkCustomer As String = ConfigurationManager.AppSettings("CustomerForTransfers")
            If BP.GetByKey(checkCustomer) Then
                retValbool = True
            End If
        Catch ex As Exception

        End Try
        Return retValbool
    End Function

    ''' <summary>
    ''' Copies the DI connection settings into the private fields that ConnectErp reads. A DIdbName
    ''' with dots keeps only the part after the last dot, e.g. "SRV01.COMPANYDB" becomes
    ''' "COMPANYDB". GetSapProject still uses the full setting as its SQL prefix.
    ''' </summary>
    Private Sub GetConnectionInfo()
        _dbServer = ConfigurationManager.AppSettings("DIdbServer")
        If ConfigurationManager.AppSettings("DIdbName").Contains(".") Then
            _dbName = ConfigurationManager.AppSettings("DIdbName").Substring(ConfigurationManager.AppSettings("DIdbName").LastIndexOf(".") + 1)
        Else
            _dbName = ConfigurationManager.AppSettings("DIdbName")
        End If
        _dbTypeStr = ConfigurationManager.AppSettings("DIdbTypeStr")
        _dbUserName = ConfigurationManager.AppSettings("DIdbUserName")
        _dbUserPwd = ConfigurationManager.AppSettings("DIdbUserPwd")
        _userName = ConfigurationManager.AppSettings("DIuserName")
        _userPwd = ConfigurationManager.AppSettings("DIuserPwd")
        _language = ConfigurationManager.AppSettings("DIlanguage")
        _licServer = ConfigurationManager.AppSettings("DIlicServer")
    End Sub

    ''' <summary>
    ''' Returns, in a table named t_serials, the serials of one item in one warehouse that have
    ''' Status 'F' and appear in T_INV_SERIE_X_ROW for the given document and line. Any exception,
    ''' including SqlInteger rejecting a non-integer docEntry or lineNum, makes the result Nothing.
    ''' </summary>
    Friend Function GetLineSerials(ByVal docEntry As String, ByVal lineNum As String, ByVal whscode As String, ByVal itemcode As String) As DataSet
        Dim sbMsg As New StringBuilder
        Dim dats As New DataSet

        Try
            sbMsg.Append("  SELECT  SERIE_NUM,  ERP_SERIAL  ")
            sbMsg.Append("  from " & ConfigurationManager.AppSettings("eSFAInterfaceDB") & ".dbo.t_series_x_item  ")
            sbMsg.Append("  where ITEM_ID='" & SqlText(itemcode) & "'  ")
            sbMsg.Append("  and WAREHOUSE_ID='" & SqlText(whscode) & "'and  Status='F' ")
            sbMsg.Append("  AND  SERIE_NUM IN  ")
            sbMsg.Append("  (SELECT  SERIE_NUM from " & ConfigurationManager.AppSettings("eSFADB") & ".dbo.T_INV_SERIE_X_ROW ")
            sbMsg.Append("  where DOC_ENTRY = " & SqlInteger(docEntry))
            sbMsg.Append("  and LINE_NUM = " & SqlInteger(lineNum) & ") ")
            Dim startTime As Date = Now
            ' The table name must stay "t_serials", because SendInvoice reads Tables("t_serials").
            dats.Tables.Add(Me.DBManager.GetDatatable(sbMsg.ToString, False, "t_serials"))
            _elapsedTime = Now.Subtract(startTime)
            MyLog.Log("getLineSerials|" & _elapsedTime.TotalSeconds.ToString & "|" & sbMsg.ToString)
        Catch ex As Exception
            dats = Nothing
        End Try
        Return dats
    End Function

    ''' <summary>
    ''' Reads the ERP document series set for a route and company in t_route_interface. There is no
    ''' Try, so a failed query or a value CLng cannot convert throws to the caller.
    ''' </summary>
    Friend Function GetSapSerie(ByVal theRouteId As String, ByVal theCompanyId As String) As Long
        Dim sqlstring As String
        Dim gSerie As Long
        sqlstring = "SELECT sap_series_id  " & _
                    " from " & ConfigurationManager.AppSettings("eSFAInterfaceDB") & ".dbo.t_route_interface " & _
                    " where route_id = '" & SqlText(theRouteId) & "'  " & _
                    " and system_company_id = '" & SqlText(theCompanyId) & "' "
        gSerie = CLng(GetSingleValue(sqlstring))
        Return gSerie
    End Function

    ''' <summary>
    ''' _erpConn is ReadOnly and created with the instance, so the Nothing check does not fire, and
    ''' the result is simply Connected.
    ''' </summary>
    Public Overrides Function IsErpConnected() As Boolean
        If Not _erpConn Is Nothing Then
            Return _erpConn.Connected
        End If
        Return False
    End Function

    ''' <summary>
    ''' Tells whether pending work exists for the areas named in whatToSync, matched by substring.
    ''' "INV,PYM" checks invoices and payments and returns True if either count is not "0". The
    ''' invoice and sales-order status lists come from settings and are placed inside IN (...) as
    ''' written.
    ''' </summary>
    Public Overrides Function SomethingToDo(ByVal whatToSync As String) As Boolean
        Dim retValue As Boolean = False
        Dim sqlstring As String
        If whatToSync.Contains("INV") Then
            sqlstring = "select count(*) as total from " & ConfigurationManager.AppSettings("eSFADB") & ".dbo.t_invoice where esfa_status in (" & ConfigurationManager.AppSettings("PendingInvoices") & ") "
            ' GetSingleValue's result is compared as text, against the string "0".
            If GetSingleValue(sqlstring) <> "0" Then
                retValue = True
            End If
        End If
        If whatToSync.Contains("PYM") Then
            ' Payments count only status '7', a value fixed here rather than read from settings.
            sqlstring = "select count(*) as total from " & ConfigurationManager.AppSettings("eSFADB") & ".dbo.t_payment where esfa_status in ('7') "
            If GetSingleValue(sqlstring) <> "0" Then
                retValue = True
            End If
        End If
        If whatToSync.Contains("TI") Then
            sqlstring = "select count(*) as total from " & ConfigurationManager.AppSettings("eSFADB") & ".dbo.T_INVENTORY_LIST where ESFA_STATUS in ('0') "
            If GetSingleValue(sqlstring) <> "0" Then
                retValue = True
            End If
            retValue = True
        End If
        If whatToSync.Contains("DEP") Then
            ' SubDeposits selects the sub-deposit view or T_BANK_DEPOSIT; both count status '1'.
            If ConfigurationManager.AppSettings("SubDeposits") = "1" Then
                sqlstring = "select count(*) as total from " & ConfigurationManager.AppSettings("eSFADB") & ".dbo.vista_consola_subdepositos where esfa_status = '1' "
            Else
                sqlstring = "select count(*) as total from " & ConfigurationManager.AppSettings("eSFADB") & ".dbo.T_BANK_DEPOSIT where esfa_status = '1' "
            End If
            If GetSingleValue(sqlstring) <> "0" Then
                retValue = True
            End If
        End If
        If whatToSync.Contains("ORD") Then
            ' Follows SendSalesOrder. With SendPureSalesOrder = "1" the pending rows of
            ' t_sale_order are counted; otherwise the t_movbode rows with status '0'.
            If ConfigurationManager.AppSettings("SendPureSalesOrder") = "1" Then
                sqlstring = "select COUNT(*) from " & ConfigurationManager.AppSettings("eSFADB") & ".dbo.t_sale_order where esfa_status in (" & ConfigurationManager.AppSettings("PendingSalesOrders") & ") "
                MyLog.Log("SomethingToDo|" & sqlstring)
                If GetSingleValue(sqlstring) <> "0" Then
                    retValue = True
                End If
            Else
                sqlstring = "select COUNT(*) from " & ConfigurationManager.AppSettings("eSFADB") & ".dbo.t_movbode where esfa_status = '0' "
                If GetSingleValue(sqlstring) <> "0" Then
                    retValue = True
                End If
            End If
        End If
        Return retValue
    End Function

    ''' <summary>
    ''' Returns the customer's u_codagencia from the company database's ocrd table. SendInvoice uses
    ''' it as the project, and an empty result leaves the project unset. The prefix is the raw
    ''' DIdbName setting, not the name trimmed by GetConnectionInfo.
    ''' </summary>
    Friend Function GetSapProject(ByVal cardcode As String) As String
        Dim sqlstring As String
        Dim proyecto As String
        sqlstring = "SELECT u_codagencia  " & _
                    " from " & ConfigurationManager.AppSettings("DIdbName") & ".dbo.ocrd " & _
                    " where cardcode = '" & SqlText(cardcode) & "'"
        Dim startTime As Date = Now
        proyecto = GetSingleValue(sqlstring)
        _elapsedTime = Now.Subtract(startTime)
        MyLog.Log("getSapProject|" & _elapsedTime.TotalSeconds.ToString & "|" & sqlstring)
        Return proyecto
    End Function

    ''' <summary>
    ''' Reads the route's sede_warehouse_id from the same t_route_interface row that GetSapSerie
    ''' uses, for the U_bodegaorigenESFA field of a transfer draft.
    ''' </summary>
    Friend Function GetSapWhs(ByVal theRouteId As String, ByVal theCompanyId As String) As String
        Dim sqlstring As String
        Dim wh As String
        sqlstring = "SELECT sede_warehouse_id  " & _
                    " from " & ConfigurationManager.AppSettings("eSFAInterfaceDB") & ".dbo.t_route_interface " & _
                    " where route_id = '" & SqlText(theRouteId) & "'  " & _
                    " and system_company_id = '" & SqlText(theCompanyId) & "' "
        wh = GetSingleValue(sqlstring)
        Return wh
    End Function

    ''' <summary>
    ''' Counts the serial rows of one invoice line and returns the count as text. The table has no
    ''' database prefix, so it resolves in whatever database GetSingleValue queries. Any error,
    ''' including a non-integer docEntry or lineNum rejected by SqlInteger, returns "0", and
    ''' SendInvoice then skips serials for that line.
    ''' </summary>
    Friend Function CountLineSerials(ByVal docEntry As String, ByVal lineNum As String) As String
        Dim sbMsg As StringBuilder
        sbMsg = New StringBuilder
        Dim retcount As String
        Try
            sbMsg.Append("  select COUNT(*) ")
            sbMsg.Append("  from dbo.t_inv_serie_x_row A ")
            sbMsg.Append("  where A.DOC_ENTRY = ")
            sbMsg.Append(SqlInteger(docEntry) & " ")
            sbMsg.Append("  and A.LINE_NUM = " & SqlInteger(lineNum))

            retcount = GetSingleValue(sbMsg.ToString)
            MyLog.Log("getLineSerials|" & sbMsg.ToString)
        Catch ex As Exception
            retcount = "0"
        End Try
        Return retcount
    End Function

    ''' <summary>
    ''' Turns any value into text for a single-quoted SQL literal by doubling each single quote, so
    ''' it's becomes it''s. Convert.ToString turns Nothing and DBNull into an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Lets only an integer into the SQL text: the value is parsed as a Long in invariant culture
    ''' and printed back. " 42 " becomes "42" and "-7" stays "-7". "4a", a decimal point or a value
    ''' beyond Long throws FormatException or OverflowException to the caller.
    ''' </summary>
    Private Shared Function SqlInteger(ByVal value As String) As String
        Return Long.Parse(value, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function


End Class
