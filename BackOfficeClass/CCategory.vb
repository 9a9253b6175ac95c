Namespace Configuration

    ''' <summary>
    ''' Shop settings.
    ''' </summary>
    Public Class CCategory

        ''' <summary>
        ''' The ProductLevel row of a shop, with its settings such as ListMaterialSetByMonthlyStock.
        ''' </summary>
        Public Function GetProductLevel(ByVal ShopID As Integer, ByVal objCnn As MySqlConnection) As DataTable
            Dim cmd As New MySqlCommand("select * from ProductLevel where ProductLevelID=@ShopID", objCnn)
            cmd.Parameters.AddWithValue("@ShopID", ShopID)
            Dim dt As New DataTable
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Function

    End Class

End Namespace
