Imports LiveDBLayer

Public Class LiveDBLayerTests
    <Fact>
    Public Sub AStatementTheDatabaseRefusesReturnsFalseWithTheError()
        Dim objDBLayer As New DBLayer

        ' Run catches the refused statement, and the server's message, which names the table, ends
        ' up in ADOErrors.
        Assert.False(objDBLayer.ExecuteQuery("UPDATE NoSuchTable SET Status = 'Finished'"))
        Assert.Contains("NoSuchTable", objDBLayer.ADOErrors)
        ' The first query opened the connection, so the test disposes of it itself.
        objDBLayer.Connection.Dispose()
    End Sub

    <Fact>
    Public Sub AValueWithQuotesGoesThroughGetValueStringUnchanged()
        Dim strGUID As String = Guid.NewGuid().ToString()
        ' The value mixes a single quote, double quotes and a backslash.
        Dim strValue As String = "it's ""C:\x\"""
        Dim objDBLayer As New DBLayer

        Assert.True(objDBLayer.ExecuteQuery("INSERT INTO Jobs (GUID, Status) VALUES (" & LiveServerADO.GetValueString(strGUID) & ", " & LiveServerADO.GetValueString(strValue) & ")"), objDBLayer.ADOErrors)
        objDBLayer.Connection.Dispose()
        ' The value is read back through a parameter, so the check doesn't go through
        ' GetValueString again.
        Assert.Equal(strValue, Query("SELECT Status FROM Jobs WHERE GUID = @p0", strGUID).Rows(0)("Status"))
    End Sub
End Class
