Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the stand-ins and AuditorNET under mono-service, as the README's start command does, with
''' the settings a test class gives; sends framed messages and reads what the service wrote.
''' </summary>
Public Class ServiceHost
    Implements IDisposable

    ''' <summary>
    ''' Every framed message starts with bytes 1,2 and ends with bytes 3,4; the AudResp reply uses
    ''' the same frame.
    ''' </summary>
    Public Const BOF As String = ChrW(1) & ChrW(2)
    Public Const EOF As String = ChrW(3) & ChrW(4)
    ''' <summary>
    ''' Each test process starts in its own block of 40 ports chosen by its process ID. For example,
    ''' process 1234 starts at 20000 + 234 × 40 = 29360.
    ''' </summary>
    Private Shared nextPort As Integer = 20000 + (Process.GetCurrentProcess().Id Mod 500) * 40

    Public ReadOnly Folder As String
    Public ReadOnly Port As Integer
    Public ReadOnly ConnectionString As String
    Public ReadOnly JournalFile As String
    Private ReadOnly processes As New List(Of Process)

    ''' <param name="settings">Registry values that replace or add to the sample settings.</param>
    ''' <param name="seedSql">Rows the database holds before the service starts.</param>
    Public Sub New(ByVal settings As Dictionary(Of String, String), Optional ByVal seedSql As String = Nothing)
        ' Interlocked.Add returns the new value, so the first host in that process gets 29363.
        ' Port is the service, Port + 1 the SQL server and Port + 2 the web service.
        Port = Threading.Interlocked.Add(nextPort, 3)
        Folder = Path.Combine(Path.GetTempPath(), "auditornet-tests", Port.ToString())
        ' A folder left from an earlier run on the same port is removed so no old database,
        ' journal or event log is read.
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Directory.CreateDirectory(Path.Combine(Folder, "signatures"))
        ' With pooling off, each Query and Execute opens and closes its own connection.
        ConnectionString = String.Format("Data Source=127.0.0.1,{0};Initial Catalog=Store;User ID=test;Password=test;Pooling=false", Port + 1)
        JournalFile = Path.Combine(Folder, "cashierlive.txt")

        Dim values As New Dictionary(Of String, String) From {
            {"AuditorPort", Port.ToString()}, {"LogPriorityLevel", "LOW"}, {"SSEnabled", "RNA"},
            {"POSSystem", "RMS"}, {"MessageFormat", "v1"}, {"SQLConnString", ConnectionString},
            {"SignaturePath", Path.Combine(Folder, "signatures")}, {"POSStoreID", "7"}, {"POSStoreKey", "store-key"},
            {"POSWebServiceURL", String.Format("http://127.0.0.1:{0}/Auditor.svc", Port + 2)}}
        ' Keys the test class gives replace the sample values above or add new ones.
        For Each setting As KeyValuePair(Of String, String) In settings
            values(setting.Key) = setting.Value
        Next
        ' The folder layout and values.xml are where Mono's file-based registry, pointed at by
        ' MONO_REGISTRY_PATH, looks for HKLM\software\nlauditor.
        Dim registry As String = Path.Combine(Folder, "registry", "LocalMachine", "software", "nlauditor")
        Directory.CreateDirectory(registry)
        ' Values are XML-escaped because some, like the connection string, may contain characters
        ' that would otherwise break the file.
        File.WriteAllText(Path.Combine(registry, "values.xml"), "<values>" & String.Concat(values.Select(Function(v) String.Format("<value name=""{0}"" type=""string"">{1}</value>", v.Key, Security.SecurityElement.Escape(v.Value)))) & "</values>")

        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        ' Order matters: the SQL server is created from Schema.sql and must accept connections
        ' before the seed rows are written. Seeding happens before the service starts, so the
        ' service sees those rows.
        Start("mono", String.Format("""{0}"" {1} ""{2}"" ""{3}""", Path.Combine(bin, "SqlServer.exe"), Port + 1, Path.Combine(Folder, "store.db"), Path.Combine(RepositoryRoot(), "src", "Database", "Schema.sql")))
        WaitForPort(Port + 1)
        If seedSql IsNot Nothing Then Execute(seedSql)
        Start("mono", String.Format("""{0}"" {1} ""{2}""", Path.Combine(bin, "CashierLive.exe"), Port + 2, JournalFile))
        ' The service waits last, after the web service it posts to has started.
        Start("mono-service", String.Format("--no-daemon -l:""{0}"" -d:""{1}"" ""{2}""", Path.Combine(Folder, "auditor.lock"), Folder, Path.Combine(bin, "AuditorNET.exe")))
        WaitForPort(Port + 2)
        WaitForPort(Port)
    End Sub

    ''' <summary>
    ''' Walks up from the test binaries one folder at a time until the folder holding
    ''' AuditorNET.slnx is found.
    ''' </summary>
    Private Shared Function RepositoryRoot() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(folder, "AuditorNET.slnx"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return folder
    End Function

    Private Sub Start(ByVal program As String, ByVal arguments As String)
        ' Each child runs in the host's folder with its own registry and a local event log under
        ' Folder/eventlog; EventLog reads that log back.
        Dim info As New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .WorkingDirectory = Folder}
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Folder, "registry")
        info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Path.Combine(Folder, "eventlog")
        processes.Add(Process.Start(info))
    End Sub

    ''' <summary>
    ''' Tries a connection every 200 ms and rethrows the last SocketException once 30 seconds have
    ''' passed.
    ''' </summary>
    Private Shared Sub WaitForPort(ByVal port As Integer)
        Dim deadline As Date = Date.Now.AddSeconds(30)
        Do
            Try
                Using probe As New TcpClient("127.0.0.1", port)
                End Using
                Return
            Catch ex As SocketException
                If Date.Now > deadline Then Throw
                Threading.Thread.Sleep(200)
            End Try
        Loop
    End Sub

    ''' <summary>Sends one message in one piece; returns what the service answers on that socket.</summary>
    Public Function SendRaw(ByVal text As String, Optional ByVal waitForReply As Boolean = True) As String
        ' Each call opens a new connection, so the service sees one message per connection.
        Using client As New TcpClient("127.0.0.1", Port)
            Dim data As Byte() = Encoding.ASCII.GetBytes(text)
            client.GetStream().Write(data, 0, data.Length)
            If Not waitForReply Then Return ""
            client.ReceiveTimeout = 30000
            Using reader As New StreamReader(client.GetStream(), Encoding.ASCII)
                ' ReadToEnd returns only when the service closes the connection, or fails after
                ' the 30-second receive timeout.
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Sends a framed message and returns once the service has handled it: the service takes one
    ''' connection at a time, so the reply to a message it ignores comes after the first is done.
    ''' </summary>
    Public Function Handle(ByVal message As String) As String
        ' The reply returned is the one to the message itself; the Ping sent by Sync is only
        ' awaited.
        Dim reply As String = SendRaw(BOF & message & EOF)
        Sync()
        Return reply
    End Function

    Public Sub Sync()
        SendRaw(BOF & "Ping|0|" & EOF)
    End Sub

    Public Function Query(ByVal sql As String) As DataTable
        ' Fill opens and closes the connection itself, so no explicit Open is needed.
        Using connection As New SqlConnection(ConnectionString), adapter As New SqlDataAdapter(sql, connection)
            Dim table As New DataTable()
            adapter.Fill(table)
            Return table
        End Using
    End Function

    ''' <summary>
    ''' Takes the first column of the first row. A query with no rows throws instead of returning
    ''' Nothing.
    ''' </summary>
    Public Function Scalar(ByVal sql As String) As Object
        Return Query(sql).Rows(0)(0)
    End Function

    Public Sub Execute(ByVal sql As String)
        ' The SQL may hold several statements separated by ';', as AddHistory sends.
        Using connection As New SqlConnection(ConnectionString), command As New SqlCommand(sql, connection)
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The event log entries the service wrote, oldest first, as (entry type, message).</summary>
    Public Function EventLog() As List(Of Tuple(Of EventLogEntryType, String))
        Dim entries As New List(Of Tuple(Of EventLogEntryType, String))
        ' Before the service has logged anything the folder is missing, and the list is empty.
        Dim logFolder As String = Path.Combine(Folder, "eventlog", "Application")
        If Not Directory.Exists(logFolder) Then Return entries
        ' Files are named by number and sorted as integers, so 10.log comes after 9.log rather
        ' than after 1.log.
        For Each file As String In Directory.GetFiles(logFolder, "*.log").OrderBy(Function(f) CInt(Path.GetFileNameWithoutExtension(f)))
            Dim lines As String() = IO.File.ReadAllLines(file)
            ' The entry type follows the 10-character "EntryType:" prefix. The message is every
            ' line after the first six, joined with LF.
            Dim type As EventLogEntryType = CType(CInt(lines.First(Function(l) l.StartsWith("EntryType:")).Substring(10)), EventLogEntryType)
            entries.Add(Tuple.Create(type, String.Join(vbLf, lines.Skip(6))))
        Next
        Return entries
    End Function

    ''' <summary>The CashierLive stand-in's journal: one line a submission.</summary>
    Public Function Journal() As String()
        ' Before any submission the journal file does not exist, and an empty array is returned.
        Return If(File.Exists(JournalFile), File.ReadAllLines(JournalFile), New String() {})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Each process is killed and given up to 5 seconds to exit. One that has already exited
        ' throws InvalidOperationException, which is ignored so the rest are still stopped.
        For Each running As Process In processes
            Try
                running.Kill()
                running.WaitForExit(5000)
            Catch ex As InvalidOperationException
            End Try
        Next
    End Sub

End Class
