' Stand-in for the Access database engine (Microsoft.ACE.OLEDB.12.0), which Mono has not:
' only the OleDb members that MailToDB.vb calls, handing the work on to SQLite (Mono.Data.Sqlite).
' "Data Source" is the SQLite file; Access's #date# literals and & joins become SQLite's.

Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        [Integer] = 3
    End Enum

    Public Class OleDbConnection
        Public ConnectionString As String
        Friend Db As New Mono.Data.Sqlite.SqliteConnection

        Public Sub Open()
            Dim builder As New Common.DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            ' Only the Data Source key is used, and Provider and every other key are ignored,
            ' while the real OleDbConnection loads the named provider and passes those keys to it.
            Db.ConnectionString = "Data Source=" & CStr(builder("Data Source"))
            Db.Open()
        End Sub

        Public Sub Close()
            Db.Close()
        End Sub
    End Class

    Public Class OleDbParameter
        Public Value As Object
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of OleDbParameter)

        ''' <summary>
        ''' Name and type are ignored and the value starts as Nothing; the real collection keeps the
        ''' parameter name and OleDbType, though both bind values in order.
        ''' </summary>
        Public Overloads Function Add(ByVal name As String, ByVal type As OleDbType) As OleDbParameter
            Return AddWithValue(name, Nothing)
        End Function

        Public Function AddWithValue(ByVal name As String, ByVal value As Object) As OleDbParameter
            Dim p As New OleDbParameter With {.Value = value}
            Add(p)
            Return p
        End Function
    End Class

    Public Class OleDbCommand
        Public Connection As OleDbConnection
        Public CommandText As String
        Public ReadOnly Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal sql As String, ByVal con As OleDbConnection)
            CommandText = sql
            Connection = con
        End Sub

        'Access SQL -> SQLite: #date# -> 'yyyy-MM-dd HH:mm:ss' (date or time alone as given), & -> ||
        Private Function ToSqlite() As Mono.Data.Sqlite.SqliteCommand
            Dim cmd As Mono.Data.Sqlite.SqliteCommand = Connection.Db.CreateCommand()
            ' The real OleDbCommand passes CommandText to the provider unchanged, while this one
            ' rewrites date literals and & outside quoted strings.
            cmd.CommandText = Text.RegularExpressions.Regex.Replace(CommandText, "'[^']*'|#[^#]*#|&", AddressOf Translate)
            For Each p As OleDbParameter In Parameters
                cmd.Parameters.Add(New Mono.Data.Sqlite.SqliteParameter With {.Value = p.Value})
            Next
            Return cmd
        End Function

        Private Shared Function Translate(ByVal m As Text.RegularExpressions.Match) As String
            If m.Value = "&" Then Return "||"
            If m.Value.StartsWith("'") Then Return m.Value
            Dim d As Date = CDate(m.Value.Trim("#"c))
            If d.Ticks = d.TimeOfDay.Ticks Then Return d.ToString("\'HH:mm:ss\'")
            If d.TimeOfDay.Ticks = 0 Then Return d.ToString("\'yyyy-MM-dd\'")
            Return d.ToString("\'yyyy-MM-dd HH:mm:ss\'")
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return ToSqlite().ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return ToSqlite().ExecuteScalar()
        End Function

        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Return New OleDbDataReader(ToSqlite().ExecuteReader(behavior))
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly Rows As Mono.Data.Sqlite.SqliteDataReader

        Friend Sub New(ByVal rows As Mono.Data.Sqlite.SqliteDataReader)
            Me.Rows = rows
        End Sub

        Public Function Read() As Boolean
            Return Rows.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Rows(name)
            End Get
        End Property

        Public Sub Close()
            Rows.Close()
        End Sub
    End Class

End Namespace
