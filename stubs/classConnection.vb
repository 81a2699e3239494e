' Stand-in for the maker's shared connection library and its SQL Server: the same calls, handed on
' to a MariaDB server through MySqlConnector.

''' <summary>Application set-up: takes the product's connection settings from the running program's config file.</summary>
Public Module ApplicationPrep
    Friend product_settings As ConnectionStringSettings

    Public Sub InitApplicationPrep(ByVal product_name As String)
        product_settings = ConfigurationManager.ConnectionStrings(product_name)
        If product_settings Is Nothing Then
            Throw New ConfigurationErrorsException("The config file has no connectionStrings entry named " & product_name)
        End If
    End Sub
End Module

''' <summary>Keeps the server, user and password that every classConnection uses.</summary>
Public Module common_connection
    Friend server_settings As MySqlConnectionStringBuilder

    Public Sub initializeConnectionObject(ByVal product_name As String)
        If product_settings Is Nothing OrElse product_settings.Name <> product_name Then
            Throw New InvalidOperationException("InitApplicationPrep has not been run for " & product_name)
        End If
        server_settings = New MySqlConnectionStringBuilder(product_settings.ConnectionString)
    End Sub
End Module

''' <summary>One open connection to a database on the server that the settings name.</summary>
Public Class classConnection
    Private ReadOnly connection As MySqlConnection

    Public Sub New(ByVal databasename As String)
        Dim settings As New MySqlConnectionStringBuilder(server_settings.ConnectionString)
        settings.Database = databasename
        connection = New MySqlConnection(settings.ConnectionString)
        connection.Open()
    End Sub

    ' SQL Server's database..table becomes database.table and its "with (nolock)" is dropped;
    ' quoted literals are left as they are.
    Private Shared ReadOnly SqlServerOnly As New Regex("N?'(?:[^']|'')*'|\.\.|\s+with\s*\(\s*nolock\s*\)", RegexOptions.IgnoreCase)

    Private Function NewCommand(ByVal sql As String, ByVal transaction As MySqlTransaction, Optional ByVal timeout As Integer = 30) As MySqlCommand
        sql = SqlServerOnly.Replace(sql, Function(m) If(m.Value.EndsWith("'"), m.Value, If(m.Value = "..", ".", "")))
        Return New MySqlCommand(sql, connection, transaction) With {.CommandTimeout = timeout}
    End Function

    Public Function GetDataTable(ByVal sql As String, ByVal transaction As MySqlTransaction) As DataTable
        Dim table As New DataTable
        Using reader = NewCommand(sql, transaction).ExecuteReader()
            table.Load(reader)
        End Using
        Return table
    End Function

    Public Function GetValueFromTbl(ByVal sql As String, ByVal showError As Boolean, ByVal transaction As MySqlTransaction, ByVal timeout As Integer) As String
        Dim value = NewCommand(sql, transaction, timeout).ExecuteScalar()
        Return If(value Is Nothing OrElse IsDBNull(value), "", value.ToString)
    End Function

    Public Sub ExecuteQry(ByVal sql As String, ByVal showError As Boolean, ByVal transaction As MySqlTransaction, ByVal timeout As Integer)
        NewCommand(sql, transaction, timeout).ExecuteNonQuery()
    End Sub

    Public Function BeginTransaction() As MySqlTransaction
        Return connection.BeginTransaction()
    End Function

    Public Sub CommitTransaction(ByVal transaction As MySqlTransaction)
        transaction.Commit()
    End Sub

    Public Sub RollbackTransaction(ByVal transaction As MySqlTransaction)
        transaction.Rollback()
    End Sub

    Public Sub closeConnection()
        connection.Close()
    End Sub
End Class
