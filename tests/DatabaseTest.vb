<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts from the settings of App.config and empty tables, but for the ERP's customer
''' for transfers in ocrd, so that CheckConnection passes.
''' </summary>
Public MustInherit Class DatabaseTest
    Protected Sub New()
        ConfigurationManager.RefreshSection("appSettings")
        Execute("TRUNCATE dbo.t_invoice, dbo.t_invoice_row, dbo.t_inv_serie_x_row, dbo.t_sale_order, dbo.t_sale_order_row, " &
                "dbo.t_movbode, dbo.t_movbode_row, dbo.t_inventory_list, dbo.t_inventory_list_row, dbo.t_payment, dbo.t_payment_row, " &
                "dbo.t_bank_deposit, dbo.t_bank_deposit_row, dbo.t_route_interface, dbo.t_series_x_item, dbo.v_vendedores, dbo.ocrd;" &
                "INSERT INTO dbo.ocrd VALUES ('C-TRASLADOS', NULL)")
    End Sub

    Protected Shared Sub Execute(ByVal sql As String)
        Using connection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("eSFA").ConnectionString)
            connection.Open()
            Using command As New NpgsqlCommand(sql, connection)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>The rows of a query, one line each, columns joined by "|".</summary>
    Protected Shared Function Query(ByVal sql As String) As String
        Dim lines As New List(Of String)
        Using connection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("eSFA").ConnectionString)
            connection.Open()
            Using command As New NpgsqlCommand(sql, connection), reader = command.ExecuteReader()
                While reader.Read()
                    lines.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) Convert.ToString(reader.GetValue(i)))))
                End While
            End Using
        End Using
        Return String.Join(vbLf, lines)
    End Function

    Protected Shared Sub SetSetting(ByVal key As String, ByVal value As String)
        ConfigurationManager.AppSettings.Set(key, value)
    End Sub

    ''' <summary>What the action writes to the console: the UI lines and what reached the ERP.</summary>
    Protected Shared Function Console(ByVal action As Action) As String
        Dim previous = System.Console.Out
        Dim writer As New IO.StringWriter()
        System.Console.SetOut(writer)
        Try
            action()
        Finally
            System.Console.SetOut(previous)
        End Try
        Return writer.ToString()
    End Function

    ''' <summary>The one line of the output that starts with prefix, such as "oInvoices 1 ".</summary>
    Protected Shared Function Posted(ByVal output As String, ByVal prefix As String) As String
        Return output.Split(vbLf).Single(Function(line) line.StartsWith(prefix))
    End Function

    Protected Shared Function ConnectedErp() As Sapb1
        Dim erp As New Sapb1()
        erp.ConnectErp()
        Return erp
    End Function
End Class
