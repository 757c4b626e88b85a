' Stand-in for System.Data.SqlServerCe (Microsoft SQL Server Compact, the .sdf database engine), with only
' the members the program uses. It hands the work on to SQLite through Mono.Data.Sqlite: each .sdf file is a
' SQLite file. The password in the connection string is ignored. A Windows path such as
' \SDMemory\PRILATEC\Databases\CONFIG.SDF is used with the system's separator, and a file of the same name in
' another case (config.sdf) is taken as the same file. A missing file is created, with its folder, and filled by
' the scripts <file name>.sql, then <file name>.*.sql, from the Databases folder next to the program.
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Global.System.Data.SqlServerCe
    Public Class SqlCeConnection
        Friend connection As New SqliteConnection
        Public Property ConnectionString As String = ""

        Public ReadOnly Property State As ConnectionState
            Get
                Return connection.State
            End Get
        End Property

        Public Sub Open()
            Dim builder As New Common.DbConnectionStringBuilder
            builder.ConnectionString = ConnectionString
            Dim file As String = CStr(builder("Data Source")).Replace("\"c, Path.DirectorySeparatorChar)
            Dim folder As String = Path.GetDirectoryName(file)
            Directory.CreateDirectory(folder)
            If Not IO.File.Exists(file) Then
                For Each existing As String In Directory.GetFiles(folder)
                    If String.Compare(Path.GetFileName(existing), Path.GetFileName(file), True) = 0 Then file = existing
                Next
            End If
            Dim created As Boolean = Not IO.File.Exists(file)
            connection.ConnectionString = "Data Source=" & file
            connection.Open()
            If created Then runscripts(Path.GetFileName(file))
        End Sub

        Public Sub Close()
            connection.Close()
        End Sub

        Private Sub runscripts(ByVal name As String)
            Dim folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Databases")
            If Not Directory.Exists(folder) Then Return
            Dim scripts As New List(Of String)
            For Each script As String In Directory.GetFiles(folder)
                Dim scriptname As String = Path.GetFileName(script)
                If scriptname.StartsWith(name & ".", StringComparison.OrdinalIgnoreCase) And scriptname.EndsWith(".sql", StringComparison.OrdinalIgnoreCase) Then scripts.Add(scriptname.Substring(0, scriptname.Length - 4))
            Next
            ' Names are compared without ".sql" and case, so <file name>.sql comes before <file name>.scales.sql.
            scripts.Sort(StringComparer.OrdinalIgnoreCase)
            Using transaction As SqliteTransaction = connection.BeginTransaction
                For Each script As String In scripts
                    Using command As New SqliteCommand(IO.File.ReadAllText(Path.Combine(folder, script & ".sql")), connection, transaction)
                        command.ExecuteNonQuery()
                    End Using
                Next
                transaction.Commit()
            End Using
        End Sub
    End Class

    Public Class SqlCeCommand
        Private command As New SqliteCommand
        Private _connection As SqlCeConnection

        Public Property CommandText As String
            Get
                Return command.CommandText
            End Get
            Set(ByVal value As String)
                command.CommandText = value
            End Set
        End Property

        Public Property Connection As SqlCeConnection
            Get
                Return _connection
            End Get
            Set(ByVal value As SqlCeConnection)
                _connection = value
                command.Connection = value.connection
            End Set
        End Property

        Public ReadOnly Property Parameters As SqliteParameterCollection
            Get
                Return command.Parameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return command.ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return command.ExecuteScalar()
        End Function

        Public Function ExecuteReader() As Common.DbDataReader
            Return command.ExecuteReader()
        End Function
    End Class
End Namespace
