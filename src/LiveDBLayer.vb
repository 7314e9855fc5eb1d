Imports System.Configuration
Imports System.Globalization
Imports MySqlConnector

Namespace Global.LiveDBLayer
    ''' <summary>
    ''' The data layer. A new instance takes its connection settings from the app settings
    ''' DataSource, Catalog, Username and Password; a caller may set other ones before its first
    ''' query, which opens the connection.
    ''' </summary>
    Public Class DBLayer
        Public Property DataSource As String = ConfigurationManager.AppSettings.Item("DataSource")
        Public Property CatalogName As String = ConfigurationManager.AppSettings.Item("Catalog")
        Public Property UserName As String = ConfigurationManager.AppSettings.Item("Username")
        Public Property Password As String = ConfigurationManager.AppSettings.Item("Password")
        Public Property Connection As MySqlConnection
        Public Property ADOErrors As String = ""

        ''' <summary>
        ''' Runs a statement. On failure returns False and leaves the error in ADOErrors.
        ''' </summary>
        Public Function ExecuteQuery(ByVal SQL As String) As Boolean
            Return Run(Sub() Command(SQL).ExecuteNonQuery())
        End Function

        ''' <summary>
        ''' Fills the DataSet's first table with the rows of a select, after any rows it already
        ''' holds. On failure returns False and leaves the error in ADOErrors.
        ''' </summary>
        Public Function CreateDataSet(ByVal SQL As String, ByVal Data As DataSet) As Boolean
            Return Run(Sub() Call New MySqlDataAdapter(Command(SQL)).Fill(Data))
        End Function

        Private Function Run(ByVal Work As Action) As Boolean
            Try
                Work()
                Return True
            Catch ex As Exception
                ADOErrors = ex.Message
                Return False
            End Try
        End Function

        Private Function Command(ByVal SQL As String) As MySqlCommand
            If Connection Is Nothing Then
                Connection = New MySqlConnection(New MySqlConnectionStringBuilder With {.Server = DataSource, .Database = CatalogName, .UserID = UserName, .Password = Password}.ConnectionString)
                Connection.Open()
            End If
            Return New MySqlCommand(SQL, Connection)
        End Function
    End Class

    Public Class LiveServerADO
        ''' <summary>
        ''' The SQL literal of a string or a date: quoted, with a single quote inside doubled, and a
        ''' date written as 'yyyy-MM-dd HH:mm:ss'.
        ''' </summary>
        Public Shared Function GetValueString(ByVal Value As Object) As String
            If TypeOf Value Is Date Then
                Return "'" & CDate(Value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            End If
            Return "'" & CStr(Value).Replace("'", "''") & "'"
        End Function
    End Class
End Namespace
