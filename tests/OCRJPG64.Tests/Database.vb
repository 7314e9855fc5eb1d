Imports LiveDBLayer
Imports MySqlConnector

''' <summary>
''' Parameterised SQL on the program's own database, for making and reading the rows a test needs.
''' </summary>
Friend Module Database
    Function Query(ByVal SQL As String, ByVal ParamArray Values As Object()) As DataTable
        Dim objDBLayer As New DBLayer
        Dim objTable As New DataTable

        Assert.True(objDBLayer.ExecuteQuery("SELECT 1"), objDBLayer.ADOErrors)
        Using objCommand As New MySqlCommand(SQL, objDBLayer.Connection)
            For i As Integer = 0 To Values.Length - 1
                objCommand.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            Dim objAdapter As New MySqlDataAdapter(objCommand)
            objAdapter.Fill(objTable)
        End Using
        objDBLayer.Connection.Dispose()
        Return objTable
    End Function
End Module
