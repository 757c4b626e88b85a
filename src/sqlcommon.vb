Imports System.Data.SqlServerCe

''' <summary>
''' The same operations as SQL on a connection and command the caller owns, so that a second database can be
''' written while SQL holds another one open. A closed connection is opened again on file.
''' A class, not a module, so that its names do not clash with those of SQL when called unqualified.
''' </summary>
Public NotInheritable Class sqlcommon
    Public Shared Function DB_Open(ByRef conn As SqlCeConnection, ByVal open As Boolean, ByVal file As String, ByVal password As String) As Boolean
        Try
            conn.Close()
            If open Then
                conn.ConnectionString = "Data Source=" & file & ";Password=" & password
                conn.Open()
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function Count(ByVal conn As SqlCeConnection, ByVal cmd As SqlCeCommand, ByVal file As String, ByVal password As String, ByVal table As String, ByVal column As String, ByVal where As String) As Long
        use(conn, cmd, file, password)
        Return SQL.scalar(cmd, "SELECT COUNT(" & column & ") FROM " & table & SQL.wherepart(where), 0)
    End Function

    Public Shared Function Get_Text_Generic(ByVal conn As SqlCeConnection, ByVal cmd As SqlCeCommand, ByVal file As String, ByVal password As String, ByVal columns As String, ByVal table As String, ByVal where As String, ByRef result As String) As Boolean
        use(conn, cmd, file, password)
        Return SQL.readtext(cmd, "SELECT " & columns & " FROM " & table & SQL.wherepart(where), result, False) > 0
    End Function

    Public Shared Function Delete(ByVal conn As SqlCeConnection, ByVal cmd As SqlCeCommand, ByVal file As String, ByVal password As String, ByVal table As String, ByVal where As String) As Boolean
        use(conn, cmd, file, password)
        Return SQL.execute(cmd, "DELETE FROM " & table & SQL.wherepart(where))
    End Function

    Public Shared Function Add_To_Table(ByVal conn As SqlCeConnection, ByVal cmd As SqlCeCommand, ByVal file As String, ByVal password As String, ByVal table As String, ByVal columns As String, ByVal values As String) As Boolean
        use(conn, cmd, file, password)
        Return SQL.execute(cmd, "INSERT INTO " & table & " (" & columns & ") VALUES (" & values & ")")
    End Function

    Private Shared Sub use(ByVal conn As SqlCeConnection, ByVal cmd As SqlCeCommand, ByVal file As String, ByVal password As String)
        If conn.State <> ConnectionState.Open Then DB_Open(conn, True, file, password)
        cmd.Connection = conn
    End Sub
End Class
