' Stand-in for the Jet OLE DB provider, a Windows DLL that Mono's System.Data.OleDb cannot reach: the classes
' and members that WebApp2 calls, handing on to SQLite through Mono.Data.Sqlite. Compiled only off Windows.
Imports Mono.Data.Sqlite

Public Class OleDbConnection
    Public Property ConnectionString As String
    Friend Connection As SqliteConnection
    Friend ReadOnly Commands As New List(Of SqliteCommand)

    Public Sub Open()
        Connection = New SqliteConnection(ConnectionString)
        Connection.Open()
    End Sub

    ' SQLite keeps the file open while a command's statements are left; the provider's Close lets go of both.
    Public Sub Close()
        For Each command As SqliteCommand In Commands
            command.Dispose()
        Next
        Connection.Close()
    End Sub
End Class

Public Class OleDbCommand
    Friend ReadOnly Command As SqliteCommand

    Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
        Command = New SqliteCommand(sql, connection.Connection)
        connection.Commands.Add(Command)
    End Sub
End Class

Public Class OleDbDataAdapter
    Public Property SelectCommand As OleDbCommand

    Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
        Return New SqliteDataAdapter(SelectCommand.Command).Fill(dataSet, srcTable)
    End Function
End Class
