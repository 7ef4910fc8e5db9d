' Part of the SQL Server stand-in: one client connection, spoken in TDS 7.4 (MS-TDS), with its own
' SQLite connection. A transaction takes SQLite's write lock at its first write, so that its
' reads, like SQL Server's READ COMMITTED reads, block no other connection's writes.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Mono.Data.Sqlite

Public Class TdsSession

    Private Const TypeSqlBatch As Byte = &H1
    Private Const TypeRpc As Byte = &H3
    Private Const TypeReply As Byte = &H4
    Private Const TypeTransaction As Byte = &HE
    Private Const TypeLogin As Byte = &H10
    Private Const TypePrelogin As Byte = &H12
    Private Const DoneMore As Short = &H1
    Private Const DoneError As Short = &H2
    Private Const DoneCount As Short = &H10
    Private Const CmdSelect As Short = &HC1
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly db As SqliteConnection
    Private packetSize As Integer = 4096
    Private packetId As Byte = 0
    Private inTransaction As Boolean
    Private writeBegun As Boolean
    Private transactionId As Long

    Public Sub New(ByVal client As TcpClient, ByVal dbFile As String)
        Me.client = client
        stream = client.GetStream()
        db = New SqliteConnection("Data Source=" & dbFile)
        db.Open()
        Using cmd As SqliteCommand = db.CreateCommand()
            cmd.CommandText = "PRAGMA busy_timeout=30000"
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim payload As Byte() = ReadMessage(type, status)
                If payload Is Nothing Then Exit Do
                ' RESETCONNECTION(SKIPTRAN): a pooled connection is being handed to a new user.
                If (status And &H18) <> 0 Then EndTransaction("ROLLBACK")
                Select Case type
                    Case TypePrelogin : SendPrelogin()
                    Case TypeLogin : SendLoginAck(payload)
                    Case TypeSqlBatch
                        Dim skip As Integer = BitConverter.ToInt32(payload, 0)
                        Execute(Encoding.Unicode.GetString(payload, skip, payload.Length - skip), New Dictionary(Of String, Object), False)
                    Case TypeRpc : Rpc(payload)
                    Case TypeTransaction : TransactionRequest(payload)
                    ' SQL Server also takes other message types, such as an attention that cancels
                    ' a running request; here any of them ends the session.
                    Case Else : Throw New InvalidDataException("TDS message type " & type & " is not supported")
                End Select
            Loop
        Catch ex As Exception
            Console.WriteLine("session ended: " & ex.Message)
        Finally
            EndTransaction("ROLLBACK")
            db.Close()
            client.Close()
        End Try
    End Sub

#Region "Packets"

    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Dim first As Boolean = True
        Do
            If Not ReadExactly(header) Then Return Nothing
            If first Then type = header(0) : status = header(1) : first = False
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadExactly(body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadExactly(ByVal buffer As Byte()) As Boolean
        Dim offset As Integer = 0
        While offset < buffer.Length
            Dim count As Integer = stream.Read(buffer, offset, buffer.Length - offset)
            If count = 0 Then Return False
            offset += count
        End While
        Return True
    End Function

    Private Sub SendMessage(ByVal payload As Byte())
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(packetSize - 8, payload.Length - offset)
            Dim last As Boolean = offset + size = payload.Length
            packetId = CByte((packetId + 1) Mod 256)
            Dim header As Byte() = {TypeReply, CByte(If(last, 1, 0)), CByte((size + 8) \ 256), CByte((size + 8) Mod 256), 0, 0, packetId, 0}
            stream.Write(header, 0, 8)
            stream.Write(payload, offset, size)
            offset += size
        Loop Until offset = payload.Length
    End Sub

#End Region

#Region "Login"

    Private Sub SendPrelogin()
        ' VERSION, ENCRYPTION (2 = not supported, so no TLS follows), INSTOPT, THREADID, MARS.
        Dim options As Byte()() = {New Byte() {15, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim reply As New MemoryStream()
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            reply.Write(New Byte() {CByte(i), CByte(offset \ 256), CByte(offset Mod 256), 0, CByte(options(i).Length)}, 0, 5)
            offset += options(i).Length
        Next
        reply.WriteByte(&HFF)
        For Each value As Byte() In options
            reply.Write(value, 0, value.Length)
        Next
        SendMessage(reply.ToArray())
    End Sub

    ''' <summary>
    ''' Any login is accepted here. The user name and password are never read, whereas SQL Server
    ''' checks them and answers a bad login with an error. The database named in the login is only
    ''' echoed back, and every name reaches the same SQLite file.
    ''' </summary>
    Private Sub SendLoginAck(ByVal login As Byte())
        Dim requested As Integer = BitConverter.ToInt32(login, 8)
        If requested >= 512 AndAlso requested <= 32767 Then packetSize = requested
        Dim database As String = Encoding.Unicode.GetString(login, BitConverter.ToUInt16(login, 68), BitConverter.ToUInt16(login, 70) * 2)
        Dim reply As New TokenWriter()
        reply.EnvChange(1, BVarChar(If(database = "", "master", database)), BVarChar("master"))
        reply.EnvChange(7, BVarByte(Collation), BVarByte(New Byte() {}))
        reply.EnvChange(4, BVarChar(CStr(packetSize)), BVarChar("4096"))
        Dim name As Byte() = BVarChar("Microsoft SQL Server")
        reply.Token(&HAD)
        reply.Write(CShort(1 + 4 + name.Length + 4))
        reply.Write(New Byte() {1, &H74, 0, 0, 4})
        reply.Write(name)
        reply.Write(New Byte() {15, 0, 7, 208})
        reply.Done(&HFD, 0, 0, 0)
        SendMessage(reply.ToArray())
    End Sub

#End Region

#Region "Requests"

    Private Sub Rpc(ByVal payload As Byte())
        Dim reader As New BinaryReader(New MemoryStream(payload), Encoding.Unicode)
        reader.ReadBytes(reader.ReadInt32() - 4)
        Dim nameLength As UShort = reader.ReadUInt16()
        Dim procedure As String = If(nameLength = &HFFFF, CStr(reader.ReadUInt16()), New String(reader.ReadChars(nameLength)))
        reader.ReadUInt16()
        Dim values As New List(Of Object)
        Dim parameters As New Dictionary(Of String, Object)
        While reader.BaseStream.Position < reader.BaseStream.Length
            Dim name As String = New String(reader.ReadChars(reader.ReadByte()))
            reader.ReadByte()
            Dim value As Object = ReadValue(reader)
            values.Add(value)
            ' The first two values are sp_executesql's statement and its parameter declarations.
            ' The declarations are ignored, so each value reaches SQLite with the type read from
            ' its own TYPE_INFO.
            If values.Count > 2 Then parameters(name) = value
        End While
        ' SQL Server runs any procedure sent by name or id; here anything but sp_executesql ends
        ' the session.
        If (procedure <> "10" AndAlso procedure.ToLower() <> "sp_executesql") OrElse values.Count = 0 Then
            Throw New InvalidDataException("Only sp_executesql is supported, not " & procedure)
        End If
        Execute(CStr(values(0)), parameters, True)
    End Sub

    ''' <summary>One parameter's TYPE_INFO and value, as SQLite will store it.</summary>
    Private Function ReadValue(ByVal reader As BinaryReader) As Object
        Dim type As Byte = reader.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D, &H6F
                reader.ReadByte()
                Dim data As Byte() = reader.ReadBytes(reader.ReadByte())
                If data.Length = 0 Then Return DBNull.Value
                Select Case type
                    Case &H26
                        Select Case data.Length
                            Case 1 : Return CLng(data(0))
                            Case 2 : Return CLng(BitConverter.ToInt16(data, 0))
                            Case 4 : Return CLng(BitConverter.ToInt32(data, 0))
                        End Select
                        Return BitConverter.ToInt64(data, 0)
                    Case &H68 : Return CLng(data(0))
                    Case &H6D : Return BitConverter.ToDouble(data, 0)
                    Case Else : Return DateText(FromDays(BitConverter.ToInt32(data, 0), BitConverter.ToUInt32(data, 4)))
                End Select
            Case &HE7, &HA5
                Dim maxLength As UShort = reader.ReadUInt16()
                If type = &HE7 Then reader.ReadBytes(5)
                Dim data As Byte() = If(maxLength = &HFFFF, ReadPlp(reader), ReadShortData(reader))
                If data Is Nothing Then Return DBNull.Value
                Return If(type = &HE7, CObj(Encoding.Unicode.GetString(data)), data)
        End Select
        Throw New InvalidDataException("Parameter type " & type & " is not supported")
    End Function

    Private Function ReadShortData(ByVal reader As BinaryReader) As Byte()
        Dim length As UShort = reader.ReadUInt16()
        Return If(length = &HFFFF, Nothing, reader.ReadBytes(length))
    End Function

    Private Function ReadPlp(ByVal reader As BinaryReader) As Byte()
        If reader.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim data As New MemoryStream()
        Do
            Dim chunk As Integer = reader.ReadInt32()
            If chunk = 0 Then Return data.ToArray()
            data.Write(reader.ReadBytes(chunk), 0, chunk)
        Loop
    End Function

    Private Sub TransactionRequest(ByVal payload As Byte())
        Dim request As UShort = BitConverter.ToUInt16(payload, BitConverter.ToInt32(payload, 0))
        Dim reply As New TokenWriter()
        Dim descriptor As Byte() = BVarByte(BitConverter.GetBytes(transactionId))
        Select Case request
            ' Only begin, commit and rollback act. Any other request, such as a save point, gets a
            ' bare DONE with nothing done.
            Case 5
                transactionId += 1
                inTransaction = True
                reply.EnvChange(8, BVarByte(BitConverter.GetBytes(transactionId)), BVarByte(New Byte() {}))
            Case 7
                EndTransaction("COMMIT")
                reply.EnvChange(9, BVarByte(New Byte() {}), descriptor)
            Case 8
                EndTransaction("ROLLBACK")
                reply.EnvChange(10, BVarByte(New Byte() {}), descriptor)
        End Select
        reply.Done(&HFD, 0, 0, 0)
        SendMessage(reply.ToArray())
    End Sub

    Private Sub EndTransaction(ByVal verb As String)
        If writeBegun Then RunStatement(verb, New Dictionary(Of String, Object), Nothing)
        inTransaction = False
        writeBegun = False
    End Sub

#End Region

#Region "Statements"

    ''' <summary>
    ''' Runs each statement of the batch in turn and answers with its rows and its DONE token; the
    ''' first failing statement ends the batch with an ERROR token.
    ''' </summary>
    Private Sub Execute(ByVal sql As String, ByVal parameters As Dictionary(Of String, Object), ByVal isRpc As Boolean)
        Dim reply As New TokenWriter()
        Dim statements As List(Of String) = SplitStatements(Translate(sql))
        Dim doneToken As Byte = If(isRpc, CByte(&HFF), CByte(&HFD))
        Dim failed As Boolean = False
        For i As Integer = 0 To statements.Count - 1
            Dim more As Short = If(isRpc OrElse i < statements.Count - 1, DoneMore, 0S)
            Dim statement As String = statements(i)
            ' Only statements that begin with SELECT send rows here, whereas SQL Server also
            ' returns rows from others, such as one that begins with WITH or an INSERT with
            ' OUTPUT.
            Dim isQuery As Boolean = statement.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase)
            Try
                If isQuery Then
                    Dim count As Integer = RunStatement(statement, parameters, reply)
                    reply.Done(doneToken, more Or DoneCount, CmdSelect, count)
                Else
                    If inTransaction AndAlso Not writeBegun Then
                        RunStatement("BEGIN IMMEDIATE", parameters, Nothing)
                        writeBegun = True
                    End If
                    Dim count As Integer = RunStatement(statement, parameters, Nothing)
                    reply.Done(doneToken, more Or DoneCount, 0, count)
                End If
            Catch ex As Exception
                reply.ErrorToken(ex.Message)
                reply.Done(doneToken, If(isRpc, DoneMore, 0S) Or DoneError, 0, 0)
                failed = True
                Exit For
            End Try
        Next
        If statements.Count = 0 AndAlso Not isRpc Then reply.Done(&HFD, 0, 0, 0)
        If isRpc Then
            ' The return status is always 0 and no RETURNVALUE tokens follow, so OUTPUT parameters
            ' never come back, as SQL Server would send them.
            reply.Token(&H79)
            reply.Write(0)
            reply.Done(&HFE, If(failed, DoneError, 0S), 0, 0)
        End If
        SendMessage(reply.ToArray())
    End Sub

    ''' <summary>
    ''' Runs one SQLite statement. With a writer, its rows go out as COLMETADATA and ROW tokens and
    ''' the row count is returned; without, the count of changed rows is returned.
    ''' </summary>
    Private Function RunStatement(ByVal statement As String, ByVal parameters As Dictionary(Of String, Object), ByVal reply As TokenWriter) As Integer
        Using cmd As SqliteCommand = db.CreateCommand()
            cmd.CommandText = statement
            For Each parameter As KeyValuePair(Of String, Object) In parameters
                cmd.Parameters.Add(New SqliteParameter(parameter.Key, parameter.Value))
            Next
            If reply Is Nothing Then Return cmd.ExecuteNonQuery()
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                Dim rows As New List(Of Object())
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    For c As Integer = 0 To reader.FieldCount - 1
                        row(c) = ReadColumn(reader, c)
                    Next
                    rows.Add(row)
                End While
                Dim types(reader.FieldCount - 1) As Char
                For c As Integer = 0 To reader.FieldCount - 1
                    types(c) = ColumnType(reader.GetDataTypeName(c), rows, c)
                Next
                reply.Columns(reader, types)
                For Each row As Object() In rows
                    reply.Row(row, types)
                Next
                Return rows.Count
            End Using
        End Using
    End Function

    Private Function ReadColumn(ByVal reader As SqliteDataReader, ByVal c As Integer) As Object
        Dim value As Object
        Try
            value = reader.GetValue(c)
        Catch ex As Exception
            Try
                value = reader.GetString(c)
            Catch ex2 As Exception
                value = DBNull.Value
            End Try
        End Try
        If String.Equals(reader.GetDataTypeName(c), DateTimeType, StringComparison.OrdinalIgnoreCase) Then value = ToDate(value)
        Return value
    End Function

    ''' <summary>
    ''' The TDS type of a column: from its first value that is not null, else from its declared type.
    ''' i = INTN 4, l = INTN 8, f = FLTN 8, b = BITN, d = DATETIMN, s = NVARCHAR(MAX), x = VARBINARY(MAX).
    ''' </summary>
    Private Function ColumnType(ByVal declared As String, ByVal rows As List(Of Object()), ByVal c As Integer) As Char
        ' SQL Server describes a column by its declared type. Here the first value that is not
        ' null decides, so a column of mixed values is described by that one value. Every text
        ' column goes out as nvarchar(max).
        For Each row As Object() In rows
            Dim value As Object = row(c)
            If TypeOf value Is Integer OrElse TypeOf value Is Short OrElse TypeOf value Is Byte Then Return "i"c
            If TypeOf value Is Long Then Return "l"c
            If TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal Then Return "f"c
            If TypeOf value Is Boolean Then Return "b"c
            If TypeOf value Is Date Then Return "d"c
            If TypeOf value Is Byte() Then Return "x"c
            If TypeOf value Is String Then Return "s"c
        Next
        Select Case declared.ToLowerInvariant()
            Case DateTimeType : Return "d"c
            Case "int" : Return "i"c
            Case "integer" : Return "l"c
            Case "money", "float", "real" : Return "f"c
            Case "bit" : Return "b"c
            Case "image", "blob" : Return "x"c
        End Select
        Return "s"c
    End Function

#End Region

#Region "Tokens"

    Private Shared Function BVarChar(ByVal text As String) As Byte()
        Dim data As Byte() = Encoding.Unicode.GetBytes(text)
        Dim result(data.Length) As Byte
        result(0) = CByte(text.Length)
        data.CopyTo(result, 1)
        Return result
    End Function

    Private Shared Function BVarByte(ByVal data As Byte()) As Byte()
        Dim result(data.Length) As Byte
        result(0) = CByte(data.Length)
        data.CopyTo(result, 1)
        Return result
    End Function

    ''' <summary>Builds the tokens of one reply.</summary>
    Private Class TokenWriter
        Inherits BinaryWriter

        Public Sub New()
            MyBase.New(New MemoryStream(), Encoding.Unicode)
        End Sub

        Public Function ToArray() As Byte()
            Flush()
            Return CType(BaseStream, MemoryStream).ToArray()
        End Function

        Public Sub Token(ByVal type As Byte)
            Write(type)
        End Sub

        Public Sub EnvChange(ByVal type As Byte, ByVal newValue As Byte(), ByVal oldValue As Byte())
            Token(&HE3)
            Write(CShort(1 + newValue.Length + oldValue.Length))
            Write(type)
            Write(newValue)
            Write(oldValue)
        End Sub

        Public Sub Done(ByVal type As Byte, ByVal status As Short, ByVal command As Short, ByVal count As Long)
            Token(type)
            Write(status)
            Write(command)
            Write(count)
        End Sub

        ''' <summary>
        ''' Every failure goes out as error number 50000, state 1, class 16, carrying SQLite's
        ''' message, whereas SQL Server sends the number and class of the actual error.
        ''' </summary>
        Public Sub ErrorToken(ByVal message As String)
            Dim server As Byte() = BVarChar("SqlServerStandIn")
            If message.Length > 2000 Then message = message.Substring(0, 2000)
            Token(&HAA)
            Write(CShort(4 + 1 + 1 + 2 + message.Length * 2 + server.Length + 1 + 4))
            Write(50000)
            Write(CByte(1))
            Write(CByte(16))
            Write(CShort(message.Length))
            Write(Encoding.Unicode.GetBytes(message))
            Write(server)
            Write(CByte(0))
            Write(1)
        End Sub

        Public Sub Columns(ByVal reader As SqliteDataReader, ByVal types As Char())
            Token(&H81)
            Write(CShort(types.Length))
            For c As Integer = 0 To types.Length - 1
                ' Every column is sent with user type 0, flags 1 (nullable), no table name and,
                ' for text, one fixed collation. SQL Server reports each column's own nullability
                ' and collation.
                Write(0)
                Write(CShort(1))
                Select Case types(c)
                    Case "i"c : Write(New Byte() {&H26, 4})
                    Case "l"c : Write(New Byte() {&H26, 8})
                    Case "f"c : Write(New Byte() {&H6D, 8})
                    Case "b"c : Write(New Byte() {&H68, 1})
                    Case "d"c : Write(New Byte() {&H6F, 8})
                    Case "x"c : Write(New Byte() {&HA5, &HFF, &HFF})
                    Case Else
                        Write(New Byte() {&HE7, &HFF, &HFF})
                        Write(Collation)
                End Select
                Write(BVarChar(reader.GetName(c)))
            Next
        End Sub

        Public Sub Row(ByVal values As Object(), ByVal types As Char())
            Token(&HD1)
            For c As Integer = 0 To types.Length - 1
                Dim value As Object = values(c)
                Dim isNull As Boolean = value Is Nothing OrElse value Is DBNull.Value
                Select Case types(c)
                    Case "s"c, "x"c
                        If isNull Then
                            Write(&HFFFFFFFFFFFFFFFFUL)
                        Else
                            Dim data As Byte() = If(types(c) = "x"c AndAlso TypeOf value Is Byte(), CType(value, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)))
                            Write(CLng(data.Length))
                            If data.Length > 0 Then
                                Write(data.Length)
                                Write(data)
                            End If
                            Write(0)
                        End If
                    Case Else
                        If isNull Then
                            Write(CByte(0))
                        Else
                            WriteFixed(value, types(c))
                        End If
                End Select
            Next
        End Sub

        Private Sub WriteFixed(ByVal value As Object, ByVal type As Char)
            Select Case type
                Case "i"c : Write(CByte(4)) : Write(Convert.ToInt32(value))
                Case "l"c : Write(CByte(8)) : Write(Convert.ToInt64(value))
                Case "f"c : Write(CByte(8)) : Write(Convert.ToDouble(value))
                Case "b"c : Write(CByte(1)) : Write(CByte(If(Convert.ToBoolean(value), 1, 0)))
                Case "d"c
                    Dim moment As Date = CDate(value)
                    Write(CByte(8))
                    Write(DaysSince1900(moment))
                    Write(CUInt(Math.Round(moment.TimeOfDay.TotalMilliseconds * 0.3)))
            End Select
        End Sub
    End Class

#End Region

End Class
