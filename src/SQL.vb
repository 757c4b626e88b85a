Imports System.Data.SqlServerCe

''' <summary>
''' The program's database layer: one shared connection, opened on one database file at a time. The SQL text
''' comes from the callers; table rows come back as text, NULL as "", fields joined by a tab.
''' </summary>
Module SQL
    Public SQL_Connection As New SqlCeConnection
    ' The file as the caller named it when it was opened; "" when closed.
    Public SQL_Database_Filename As String = ""
    Dim SQL_Command As New SqlCeCommand

    ' Opening the file that is already open keeps the connection; any other file is opened in its place.
    Public Function DB_Open(ByVal open As Boolean, ByVal file As String, ByVal password As String) As Boolean
        If open And file = SQL_Database_Filename And SQL_Connection.State = ConnectionState.Open Then Return True
        SQL_Database_Filename = ""
        DB_Open = sqlcommon.DB_Open(SQL_Connection, open, file, password)
        If open And DB_Open Then SQL_Database_Filename = file
        SQL_Command.Connection = SQL_Connection
    End Function

    ' Fills data(column, row); False on an error or when there is no row.
    Public Function Get_Table(ByVal table As String, ByRef data(,) As String, ByRef columns As Integer, ByRef records As Integer, ByVal orderby As String, ByVal selectcols As String, ByVal where As String) As Boolean
        Dim query As String = "SELECT " & selectcols & " FROM " & table & wherepart(where)
        If orderby <> "" Then query &= " ORDER BY " & orderby
        records = 0
        Try
            SQL_Command.CommandText = query
            Using reader = SQL_Command.ExecuteReader()
                columns = reader.FieldCount
                While reader.Read()
                    If records > data.GetUpperBound(1) Then ReDim Preserve data(data.GetUpperBound(0), records)
                    For column As Integer = 0 To columns - 1
                        data(column, records) = fieldtext(reader, column)
                    Next
                    records += 1
                End While
            End Using
        Catch ex As Exception
            Return False
        End Try
        Return records > 0
    End Function

    ' The first row; False when there is none or all its fields are NULL (as min(i) of no rows).
    Public Function Get_Text_Generic(ByVal columns As String, ByVal table As String, ByVal where As String, ByRef result As String) As Boolean
        Return readtext(SQL_Command, "SELECT " & columns & " FROM " & table & wherepart(where), result, False) > 0
    End Function

    ' Every row, each ended by Chr(4); returns the number of rows.
    Public Function Get_Text_GenericMulti(ByVal columns As String, ByVal table As String, ByVal where As String, ByRef result As String) As Integer
        Return readtext(SQL_Command, "SELECT " & columns & " FROM " & table & wherepart(where), result, True)
    End Function

    ' value is put in as given: a number, or text the caller has quoted.
    Public Function Set_Text_Generic(ByVal column As String, ByVal table As String, ByVal where As String, ByVal value As String) As Boolean
        Return execute(SQL_Command, "UPDATE " & table & " SET " & column & "=" & value & wherepart(where))
    End Function

    Public Function Edit_Table(ByVal table As String, ByVal setlist As String, ByVal where As String) As Boolean
        Return execute(SQL_Command, "UPDATE " & table & " SET " & setlist & wherepart(where))
    End Function

    Public Function Add_To_Table(ByVal table As String, ByVal columns As String, ByVal values As String) As Boolean
        Return execute(SQL_Command, "INSERT INTO " & table & " (" & columns & ") VALUES (" & values & ")")
    End Function

    Public Function Count(ByVal table As String, ByVal column As String, ByVal where As String) As Long
        Return scalar(SQL_Command, "SELECT COUNT(" & column & ") FROM " & table & wherepart(where), 0)
    End Function

    ' -1 when no row matches.
    Public Function Max(ByVal table As String, ByVal column As String, ByVal where As String) As Long
        Return scalar(SQL_Command, "SELECT MAX(" & column & ") FROM " & table & wherepart(where), -1)
    End Function

    ' -1 when no row matches.
    Public Function Min(ByVal table As String, ByVal column As String, ByVal where As String) As Long
        Return scalar(SQL_Command, "SELECT MIN(" & column & ") FROM " & table & wherepart(where), -1)
    End Function

    Public Function Delete(ByVal table As String, ByVal where As String) As Boolean
        Return execute(SQL_Command, "DELETE FROM " & table & wherepart(where))
    End Function

    Public Function Delete_All(ByVal table As String) As Boolean
        Return execute(SQL_Command, "DELETE FROM " & table)
    End Function

    Public Function Remove_From_Table(ByVal table As String, ByVal column As String, ByVal value As String) As Boolean
        SQL_Command.Parameters.AddWithValue("@value", value)
        Remove_From_Table = execute(SQL_Command, "DELETE FROM " & table & " WHERE " & column & "=@value")
        SQL_Command.Parameters.Clear()
    End Function

    Public Function Create_Table(ByVal table As String, ByVal coldefs As String) As Boolean
        Return execute(SQL_Command, "CREATE TABLE " & table & " (" & coldefs & ")")
    End Function

    ' Text for a '...' literal.
    Public Function FormatString(ByVal text As String) As String
        Return (text & "").Replace("'", "''")
    End Function

    ' Read back with CType(text, Date) in any culture.
    Public Function FormatDateAsString(ByVal d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    Friend Function wherepart(ByVal where As String) As String
        If where = "" Then Return ""
        Return " WHERE " & where
    End Function

    Private Function fieldtext(ByVal reader As Common.DbDataReader, ByVal column As Integer) As String
        If reader.IsDBNull(column) Then Return ""
        Return Convert.ToString(reader.GetValue(column))
    End Function

    ' The commands below are shared with sqlcommon, which passes its own command.
    Friend Function execute(ByVal command As SqlCeCommand, ByVal query As String) As Boolean
        Try
            command.CommandText = query
            command.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Friend Function scalar(ByVal command As SqlCeCommand, ByVal query As String, ByVal none As Long) As Long
        Try
            command.CommandText = query
            Dim value As Object = command.ExecuteScalar()
            If IsDBNull(value) Then Return none
            Return Convert.ToInt64(value)
        Catch ex As Exception
            Return none
        End Try
    End Function

    ' result gets the first row only, or with multi every row ended by Chr(4). Returns the rows read; a single
    ' row whose fields are all NULL counts as none.
    Friend Function readtext(ByVal command As SqlCeCommand, ByVal query As String, ByRef result As String, ByVal multi As Boolean) As Integer
        Dim rows As Integer = 0
        Dim allnull As Boolean = True
        result = ""
        Try
            command.CommandText = query
            Using reader = command.ExecuteReader()
                While reader.Read()
                    Dim fields(reader.FieldCount - 1) As String
                    For column As Integer = 0 To reader.FieldCount - 1
                        fields(column) = fieldtext(reader, column)
                        If Not reader.IsDBNull(column) Then allnull = False
                    Next
                    rows += 1
                    If Not multi Then
                        result = String.Join(vbTab, fields)
                        If allnull Then rows = 0
                        Exit While
                    End If
                    result &= String.Join(vbTab, fields) & Chr(4)
                End While
            End Using
        Catch ex As Exception
        End Try
        Return rows
    End Function
End Module
