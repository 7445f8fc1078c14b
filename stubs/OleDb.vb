' Stand-in for the Jet OLE DB engine behind System.Data.OleDb, which can't be had here (and
' Mono's own System.Data.OleDb throws NotImplementedException in every member). It hands on
' to SQLite through Mono.Data.Sqlite: a code library (.mdb) is then an SQLite file, named by
' "Data Source=" in the connection string. Only the members the add-in calls are here.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly SqliteConn As SqliteConnection

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(JetLike))
        End Sub

        ''' <summary>
        ''' Takes the file after "Data Source=" up to the next ";"; the other Jet keys are
        ''' not needed by SQLite.
        ''' </summary>
        Public Sub New(ByVal connectionString As String)
            Dim strSource As String = Regex.Match(connectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            ' As in Jet, a file that doesn't exist fails to open instead of being created.
            SqliteConn = New SqliteConnection("Data Source=" & strSource & ";FailIfMissing=True")
        End Sub

        Public Sub Open()
            SqliteConn.Open()
        End Sub

        Public Sub Close()
            SqliteConn.Close()
        End Sub

        Public Shared Sub ReleaseObjectPool()
            SqliteConnection.ClearAllPools()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Private ReadOnly _command As SqliteCommand
        Public ReadOnly Parameters As New OleDbParameterCollection

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            _command = New SqliteCommand(sql, connection.SqliteConn)
        End Sub

        ''' <summary>
        ''' Binds the added values in order to the ? marks; their names are ignored, as in
        ''' OLE DB.
        ''' </summary>
        Private Sub BindParameters()
            _command.Parameters.Clear()
            For Each objValue As Object In Parameters.Values
                _command.Parameters.Add(New SqliteParameter With {.Value = objValue})
            Next
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            BindParameters()
            Return New OleDbDataReader(_command.ExecuteReader())
        End Function

        Public Function ExecuteScalar() As Object
            BindParameters()
            Return _command.ExecuteScalar()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _command.Dispose()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New Collections.Generic.List(Of Object)

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub
    End Class

    Public Class OleDbDataReader
        Private ReadOnly _reader As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            _reader = reader
        End Sub

        Public Function Read() As Boolean
            Return _reader.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return _reader(name)
            End Get
        End Property

        Public Sub Close()
            _reader.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Jet's LIKE in place of SQLite's: % any run, _ one character, [...] one character of
    ''' the set (so [%] [_] [[] match literally), case-insensitive.
    ''' </summary>
    <SqliteFunction(Name:="like", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class JetLike
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            ' SQLite calls like(pattern, text) for "text LIKE pattern".
            If IsDBNull(args(0)) OrElse IsDBNull(args(1)) Then Return DBNull.Value
            Return Regex.IsMatch(CStr(args(1)), PatternToRegex(CStr(args(0))), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End Function

        Private Shared Function PatternToRegex(ByVal strPattern As String) As String
            Dim sbRegex As New StringBuilder("^")
            Dim intPos As Integer = 0
            While intPos < strPattern.Length
                Dim chrCurrent As Char = strPattern(intPos)
                Dim intClose As Integer = -1
                If intPos + 2 <= strPattern.Length Then intClose = strPattern.IndexOf("]"c, intPos + 2)
                If chrCurrent = "%"c Then
                    sbRegex.Append(".*")
                ElseIf chrCurrent = "_"c Then
                    sbRegex.Append(".")
                ElseIf chrCurrent = "["c AndAlso intClose > -1 Then
                    sbRegex.Append("[")
                    For Each chrSet As Char In strPattern.Substring(intPos + 1, intClose - intPos - 1)
                        sbRegex.Append(If(chrSet = "-"c, "-", Regex.Escape(chrSet).Replace("]", "\]")))
                    Next
                    sbRegex.Append("]")
                    intPos = intClose
                Else
                    sbRegex.Append(Regex.Escape(chrCurrent))
                End If
                intPos += 1
            End While
            Return sbRegex.Append("$").ToString()
        End Function
    End Class

End Namespace
