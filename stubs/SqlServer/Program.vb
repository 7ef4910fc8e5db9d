' Stand-in for Microsoft SQL Server, which can't be had here: a plain TDS 7.4 listener on
' 127.0.0.1 that answers what Mono's managed SqlClient sends and hands each statement, translated
' from T-SQL only as far as AuditorNET's own SQL needs, to SQLite through Mono.Data.Sqlite.
' Usage: SqlServer.exe <port> <database file> [<T-SQL schema applied when the file is new>]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Mono.Data.Sqlite

Module Program

    Sub Main(ByVal args As String())
        Dim port As Integer = CInt(args(0))
        Dim dbFile As String = Path.GetFullPath(args(1))
        If Not File.Exists(dbFile) AndAlso args.Length > 2 Then
            ApplySchema(dbFile, File.ReadAllText(args(2)))
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}, database {1}", port, dbFile)
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), dbFile)
            Dim worker As New Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Creates the database file from the T-SQL schema: an int IDENTITY column becomes SQLite's
    ''' row id, text columns compare without case, and datetime columns keep a type name that
    ''' Mono.Data.Sqlite reads back as stored, so the session converts them as SQL Server would.
    ''' </summary>
    Private Sub ApplySchema(ByVal dbFile As String, ByVal schema As String)
        Dim sql As String = Regex.Replace(schema, "\bint\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bnvarchar\s*\(\s*max\s*\)", "nvarchar COLLATE NOCASE", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bnvarchar\s*\(\s*(\d+)\s*\)", "nvarchar($1) COLLATE NOCASE", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bdatetime\b", TSql.DateTimeType, RegexOptions.IgnoreCase)
        Using db As New SqliteConnection("Data Source=" & dbFile)
            db.Open()
            Using cmd As SqliteCommand = db.CreateCommand()
                cmd.CommandText = "PRAGMA journal_mode=WAL; " & sql
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Module
