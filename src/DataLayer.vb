Imports System.Data.Common

''' <summary>
''' A single shared instance that runs SQL on the POS database: the provider named by
''' POS_DB_PROVIDER (System.Data.SqlClient when unset) and the connection string POS_DB. Each call
''' opens and closes its own connection. None throws: an error is logged with the SQL and the
''' default comes back.
''' </summary>
Public Class DataLayer
    Public Shared ReadOnly Property GetInstance As New DataLayer

    Private Sub New()
        DbProviderFactories.RegisterFactory("System.Data.SqlClient", System.Data.SqlClient.SqlClientFactory.Instance)
    End Sub

    Public Sub SaveRow(ByVal sql As String)
        Run(sql, Nothing)
    End Sub

    Public Function GetInt(ByVal sql As String) As Integer
        Return Run(sql, 0)
    End Function

    Public Function GetBoolen(ByVal sql As String) As Boolean
        Return Run(sql, False)
    End Function

    ''' <summary>
    ''' Without a default the statement is only executed; with one, the first column of the first
    ''' row comes back as the default's type, or the default when there is no row or it is NULL.
    ''' </summary>
    Private Function Run(ByVal sql As String, ByVal defaultValue As Object) As Object
        Try
            Dim factory = DbProviderFactories.GetFactory(If(Environment.GetEnvironmentVariable("POS_DB_PROVIDER"), "System.Data.SqlClient"))
            Using connection = factory.CreateConnection()
                connection.ConnectionString = Environment.GetEnvironmentVariable("POS_DB")
                connection.Open()
                Using command = connection.CreateCommand()
                    command.CommandText = sql
                    If IsNothing(defaultValue) Then
                        Return command.ExecuteNonQuery()
                    End If

                    Dim value = command.ExecuteScalar()
                    Return If(IsNothing(value) OrElse IsDBNull(value), defaultValue, Convert.ChangeType(value, defaultValue.GetType()))
                End Using
            End Using
        Catch ex As Exception
            LogFile.GetInstance.Log(ex.Message, sql)
            Return defaultValue
        End Try
    End Function
End Class
