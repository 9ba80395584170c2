Imports System.Configuration
Imports Mono.Data.Sqlite

Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>Runs SQL on the SQLite database of the connection string "CAS" in web.config; the values are bound as @p0, @p1, ...</summary>
    Public Class DataHelper
        Public Shared Function Connect() As SqliteConnection
            Dim cn As New SqliteConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
            cn.Open()
            Return cn
        End Function

        Private Shared Function Command(cn As SqliteConnection, sql As String, values() As Object) As SqliteCommand
            Dim cmd As New SqliteCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd
        End Function

        Public Shared Function GetTable(sql As String, ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using cn = Connect(), da As New SqliteDataAdapter(Command(cn, sql, values))
                da.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>Runs the SQL in the transaction and returns the first value that it selects, if any.</summary>
        Public Shared Function Execute(trans As SqliteTransaction, sql As String, ParamArray values() As Object) As Object
            Using cmd = Command(trans.Connection, sql, values)
                cmd.Transaction = trans
                Return cmd.ExecuteScalar()
            End Using
        End Function
    End Class
End Namespace
