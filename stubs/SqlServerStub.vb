' Stand-in for the POS's SQL Server: an ADO.NET provider whose connections are SQLite connections
' and whose commands rewrite the POS's T-SQL (SELECT TOP n, ISNULL) into SQLite's before it runs.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class SqlServerStub
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New SqlServerStub

    Public Overrides Function CreateConnection() As DbConnection
        Return New StubConnection()
    End Function

    Private Class StubConnection
        Inherits SqliteConnection

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New StubCommand With {.Connection = Me}
        End Function
    End Class

    Private Class StubCommand
        Inherits SqliteCommand

        Public Overrides Property CommandText As String
            Get
                Return MyBase.CommandText
            End Get
            Set(value As String)
                value = Regex.Replace(value, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                MyBase.CommandText = Regex.Replace(value, "\bISNULL\(", "IFNULL(", RegexOptions.IgnoreCase)
            End Set
        End Property
    End Class
End Class
