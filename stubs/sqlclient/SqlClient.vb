' STAND-IN, not Microsoft's SqlClient: the few System.Data.SqlClient members that SendFile.Scrivi_DB
' calls (mode D), compiled into ZPORTAL in place of the framework's classes when it is built with
' -p:SqlStub=true. No SQL Server runs here: the SQL is handed on unchanged to SQLite (Microsoft.Data.Sqlite)
' in the file that the connection string's Data Source names; that same file is attached as "easy", so
' easy.Timbrature and [easy].[Timbrature] are its tables. schema.sql beside this file creates them.
Namespace Global.System.Data.SqlClient

    Public Class SqlConnection
        Friend Connessione As Microsoft.Data.Sqlite.SqliteConnection
        Private File_DB As String

        Public Sub New(ByVal connectionString As String)
            Dim Builder As New Global.System.Data.Common.DbConnectionStringBuilder
            Builder.ConnectionString = connectionString
            File_DB = Builder("Data Source")
            Connessione = New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & File_DB & ";Mode=ReadWrite;Pooling=False")
        End Sub

        Public Sub Open()
            Connessione.Open()
            Dim Comando As Microsoft.Data.Sqlite.SqliteCommand = Connessione.CreateCommand()
            Comando.CommandText = "ATTACH DATABASE @file AS easy"
            Comando.Parameters.AddWithValue("@file", File_DB)
            Comando.ExecuteNonQuery()
        End Sub

        Public Sub Close()
            Connessione.Close()
        End Sub
    End Class

    Public Class SqlParameterCollection
        Friend Valori As New Dictionary(Of String, Object)

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Valori(parameterName) = value
        End Sub
    End Class

    Public Class SqlCommand
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New SqlParameterCollection
        Private Connessione As SqlConnection

        Public Sub New(ByVal cmdText As String, ByVal connection As SqlConnection)
            CommandText = cmdText
            Connessione = connection
        End Sub

        Private Function Comando() As Microsoft.Data.Sqlite.SqliteCommand
            Dim Sqlite As Microsoft.Data.Sqlite.SqliteCommand = Connessione.Connessione.CreateCommand()
            Sqlite.CommandText = CommandText
            For Each Valore In Parameters.Valori
                Sqlite.Parameters.AddWithValue(Valore.Key, Valore.Value)
            Next
            Return Sqlite
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Comando().ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return Comando().ExecuteScalar()
        End Function

        Public Function ExecuteReader() As SqlDataReader
            Return New SqlDataReader(Comando().ExecuteReader())
        End Function
    End Class

    Public Class SqlDataReader
        Private Lettore As Microsoft.Data.Sqlite.SqliteDataReader

        Friend Sub New(ByVal reader As Microsoft.Data.Sqlite.SqliteDataReader)
            Lettore = reader
        End Sub

        Public Function Read() As Boolean
            Return Lettore.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal i As Integer) As Object
            Get
                Return Lettore(i)
            End Get
        End Property

        Public Sub Close()
            Lettore.Close()
        End Sub
    End Class
End Namespace
