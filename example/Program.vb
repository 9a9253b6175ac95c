''' <summary>
''' Does the back-office program's part: opens the database named by INVENTORY_DB and runs one job.
'''   list|approve ShopID Month Year CalculateCost OrderBy KeyID StaffID Remark
'''   report ShopID Month Year ViewType
''' </summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        Dim cnnString As String = Environment.GetEnvironmentVariable("INVENTORY_DB")
        If cnnString = "" Then cnnString = "Server=127.0.0.1;Port=3307;User ID=root;Database=inventory;SslMode=None"
        Using objCnn As New MySqlConnection(cnnString)
            objCnn.Open()
            Dim inv As New InvClass
            Dim ResponseText As String = ""
            Dim dtTable As DataTable = Nothing
            Dim result As Boolean
            If args(0) = "report" Then
                result = inv.MonthlyStockReport(ResponseText, dtTable, args(1), args(2), args(3), "", args(4), objCnn)
            Else
                result = inv.MonthlyStock(ResponseText, dtTable, If(args(0) = "approve", 1, 0), args(1), args(2), args(3), _
                    CBool(args(4)), args(5), args(6), args(7), args(8), objCnn)
            End If
            Console.WriteLine(result & " " & ResponseText)
            If dtTable IsNot Nothing Then
                Console.WriteLine(String.Join(vbTab, dtTable.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                For Each row As DataRow In dtTable.Rows
                    Console.WriteLine(String.Join(vbTab, row.ItemArray))
                Next
            End If
            Return If(result, 0, 1)
        End Using
    End Function

End Module
