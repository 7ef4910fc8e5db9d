Option Strict On
Imports Microsoft.VisualBasic
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.ComponentModel
Imports NLRegTalk
Imports System.Net.Security
Imports System.Security.Authentication

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Auditor
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Signaled when the current connection has been fully handled or has failed. BeginListen waits
    ''' on it before it issues the next accept, so only one accept is outstanding at a time. Shared,
    ''' so every Auditor instance uses the same event.
    ''' </summary>
    Public Shared allDone As New ManualResetEvent(False)
    ''' <summary>
    ''' Reset by StartSend before it sends and set by SendCallback when the send ends. This is what
    ''' turns the asynchronous send into a blocking call for StartSend.
    ''' </summary>
    Private Shared sendDone As New ManualResetEvent(False)
    ''' <summary>
    ''' Reset by InitAud_Send before BeginConnect and set by AudConnectPMS when the connect attempt
    ''' ends. InitAud_Send blocks on it until that happens.
    ''' </summary>
    Public Shared connectPMS As New ManualResetEvent(False)
    Protected iSocketes As Integer
    Protected iStatus As Integer = 0
    ''' <summary>
    ''' Text received so far from the listening side. ReceiveCallback appends each ASCII chunk here
    ''' and then reads the whole value as the message.
    ''' </summary>
    Protected commBuffer As String = String.Empty
    Protected connString As String
    Protected m_RxCatName As String
    Protected m_DeptID As String
    Protected m_CatID As String
    Protected m_ItemNotDiscountable As String
    Protected iInsert1 As Integer
    Protected iInsert2 As Integer
    Protected iInsert3 As Integer
    Protected iUpdate1 As Integer
    Protected iUpdate2 As Integer
    Protected iUpdate3 As Integer
    Protected iDelete1 As Integer
    Protected iDelete2 As Integer
    Protected iDelete3 As Integer
    ''' <summary>
    ''' Port read from the AuditorPort setting. The listener binds to this port, and the outbound
    ''' connection in InitAud_Send targets localPort + 1.
    ''' </summary>
    Protected localPort As Integer
    Protected mylogger As Logger
    Protected m_RxDescription As String
    Protected m_SigPath As String
    Protected m_MessageFormat As String
    Protected m_RxStoredAs As String
    'these variables are for communicating with the Patient Management System (SpeedScript)
    Private WithEvents bgSSListen As BackgroundWorker
    ''' <summary>
    ''' Messages are framed between BOFMarker and EOFMarker, and their fields are separated by
    ''' _dataSep. CreateAudResp reads the inbound framing and builds its reply the same way.
    ''' </summary>
    Private Const _dataSep As String = "|"
    Private Const BOFMarker As String = ChrW(1) & ChrW(2)
    Private Const EOFMarker As String = ChrW(3) & ChrW(4)
    ''' <summary>
    ''' Outbound socket used by StartSend. SendCallback closes it after every send, so StartSend
    ''' normally reconnects before each message.
    ''' </summary>
    Private _sockPMSSend As Socket
    Protected _talkPMSHost As String
    Protected posSystem As String
    Protected m_PMSPartner As String
    Protected m_StoreID As String
    Protected m_StoreKey As String
    Protected m_WebServiceURL As String
    ''' <summary>
    ''' Set from the AddCheckDigit setting in OnStart. It stays True when that setting is empty.
    ''' </summary>
    Protected m_AddCheckDigit As Boolean
    Private ErrMsg As String

    ''' <summary>
    ''' Only designer setup runs here. All settings, the logger and the listener are created later,
    ''' in OnStart.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call

    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        ' ServiceBase.Run hands these objects to the service control manager and blocks until the
        ' services stop.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Auditor()}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer. 
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'Service1
        '
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"

    End Sub
#Region "  Methods  "

    ''' <summary>
    ''' Reads every setting through IRegTalk.DecryptAndReadRegEntry, then starts the listener. The
    ''' logger is built first so that later failures can be logged. Any exception is logged and
    ''' rethrown, so the service control manager sees the start as failed.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            ' Sets the process-wide protocol used by ServicePointManager-based connections, such
            ' as web requests, to TLS 1.2. Raw sockets in this class are not affected.
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim logLevel As String, _RegTalk As NLRegTalk.IRegTalk = New NLRegTalk.RegTalk
            logLevel = _RegTalk.DecryptAndReadRegEntry("LogPriorityLevel")
            ' Matching ignores case. Any value other than the low or medium spellings, including
            ' an empty one, gives a High-priority logger.
            Select Case logLevel.ToUpper
                Case "LOW", "L"
                    mylogger = New Logger(Logger.msgPriority.Low)
                Case "MED", "MEDIUM", "M"
                    mylogger = New Logger(Logger.msgPriority.Medium)
                Case Else
                    mylogger = New Logger(Logger.msgPriority.High)
            End Select
            ' An empty entry falls back to the default. The entry is read a second time when it is
            ' not empty.
            If Len(_RegTalk.DecryptAndReadRegEntry("RxCatName")) > 0 Then
                m_RxCatName = _RegTalk.DecryptAndReadRegEntry("RxCatName")
            Else
                '  default to 'Rx'
                m_RxCatName = "Rx"
            End If
            mylogger.LogMessage(String.Format("RxCatName = {0}", m_RxCatName), Logger.msgPriority.Medium, EventLogEntryType.Information)
            If Len(_RegTalk.DecryptAndReadRegEntry("RxDescription")) > 0 Then
                m_RxDescription = _RegTalk.DecryptAndReadRegEntry("RxDescription")
            Else
                '  default to 'Prescription'
                m_RxDescription = "Prescription"
            End If
            If Len(_RegTalk.DecryptAndReadRegEntry("RxNotDiscountable")) > 0 Then
                m_ItemNotDiscountable = _RegTalk.DecryptAndReadRegEntry("RxNotDiscountable")
            Else
                ' "0" is the default when RxNotDiscountable is empty.
                m_ItemNotDiscountable = "0"
            End If
            ' CInt throws on an empty or non-numeric value. The Catch below logs the error and
            ' rethrows it, so the service does not start without a port.
            localPort = CInt(_RegTalk.DecryptAndReadRegEntry("AuditorPort"))
            m_MessageFormat = _RegTalk.DecryptAndReadRegEntry("MessageFormat")
            If m_MessageFormat = "" Then
                m_MessageFormat = "v1"
            End If
            m_RxStoredAs = _RegTalk.DecryptAndReadRegEntry("RxStoredAccount")
            If m_RxStoredAs = "" Then
                m_RxStoredAs = "PATIENT"
            End If
            posSystem = _RegTalk.DecryptAndReadRegEntry("POSSystem")
            If posSystem = "" Then
                posSystem = "RMS"
            End If
            m_StoreID = _RegTalk.DecryptAndReadRegEntry("POSStoreID")
            m_StoreKey = _RegTalk.DecryptAndReadRegEntry("POSStoreKey")
            m_WebServiceURL = _RegTalk.DecryptAndReadRegEntry("POSWebServiceURL")
            m_AddCheckDigit = True
            ' CBool accepts "True"/"False" in any case or a numeric string, where 0 is False. Any
            ' other text throws and stops OnStart.
            If Not _RegTalk.DecryptAndReadRegEntry("AddCheckDigit") = "" Then
                m_AddCheckDigit = CBool(_RegTalk.DecryptAndReadRegEntry("AddCheckDigit"))
            End If


            ' Normalizes the partner setting to one fixed code, case-insensitively. Several
            ' spellings collapse to "SS", and anything unlisted, including empty, becomes "NONE".
            ' ReceiveCallback uses the result to decide whether to send an acknowledgement.
            m_PMSPartner = _RegTalk.DecryptAndReadRegEntry("SSEnabled")
            Select Case m_PMSPartner.ToUpper
                Case "Y", "1", "TRUE", "SPEEDSCRIPT"
                    m_PMSPartner = "SS"
                Case "RNA"
                    m_PMSPartner = "RNA"
                Case "CAREPOINT"
                    m_PMSPartner = "CAREPOINT"
                Case "HBS"
                    m_PMSPartner = "HBS"
                Case "FHCP"
                    m_PMSPartner = "FHCP"
                Case Else
                    m_PMSPartner = "NONE"
            End Select
            mylogger.LogMessage(String.Format("PMS Partner = {0}", m_PMSPartner), Logger.msgPriority.Low, EventLogEntryType.Information)
            ' For this POS value, no SQL connection string, lookup, outbound host or signature
            ' path is read. connString, _talkPMSHost and m_SigPath therefore stay Nothing.
            If posSystem = "CashierLive" Then
                'Cash Register is going to send us the department/category info to lookup.
                'No need to make DB calls here.
            Else
                connString = _RegTalk.DecryptAndReadRegEntry("SQLConnString")
                LookupDeptCategory()
                _talkPMSHost = _RegTalk.DecryptAndReadRegEntry("SpeedScriptHostIP")
                m_SigPath = _RegTalk.DecryptAndReadRegEntry("SignaturePath")
            End If
            ' The listener starts last, so the receive path sees fully loaded settings.
            InitListener()

        Catch ex As Exception
            ' mylogger is Nothing if the failure happened before the logger was created, for
            ' example while reading LogPriorityLevel.
            If Not mylogger Is Nothing Then
                mylogger.LogMessage("ERROR in OnStart: " & ex.ToString, Logger.msgPriority.High, EventLogEntryType.Error)
            End If
            Throw
        End Try


    End Sub

    ''' <summary>
    ''' Disposes the background worker that hosts the listen loop.
    ''' </summary>
    Protected Overrides Sub OnStop()
        ' stop/close the existing listeners
        bgSSListen.Dispose()

    End Sub


#End Region

#Region " Receive Connection "

    ''' <summary>
    ''' Runs BeginListen on a BackgroundWorker thread through the DoWork handler below. This lets
    ''' OnStart return while the loop blocks. Only failures to start the worker are caught here.
    ''' </summary>
    Private Sub InitListener()
        Try
            bgSSListen = New BackgroundWorker
            bgSSListen.RunWorkerAsync()

        Catch ex As Exception
            mylogger.LogMessage(String.Format("ERROR! InitListener: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' DoWork handler for bgSSListen, wired through WithEvents. An exception that escapes
    ''' BeginListen is logged here and ends the worker.
    ''' </summary>
    Private Sub Init_SS_Listener(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgSSListen.DoWork

        Try
            BeginListen()

        Catch ex As Exception
            mylogger.LogMessage("ERROR! Init_SS_Listener: " & ex.ToString, Logger.msgPriority.High, EventLogEntryType.Error)

        End Try


    End Sub
    ''' <summary>
    ''' Builds the listening socket, then loops forever accepting one connection at a time. If the
    ''' port is reported as already in use, it closes the socket, waits 10 seconds and calls itself
    ''' to build a fresh one.
    ''' </summary>
    Private Sub BeginListen()
        '  local receive connection
        Dim listener As Socket
        Dim localEndPoint As IPEndPoint
        Try
            ' IPv6Any combined with IPv6Only = False makes a dual-mode socket that accepts IPv4
            ' clients as IPv4-mapped addresses as well as IPv6 clients. The option must be set
            ' before Bind.
            localEndPoint = New IPEndPoint(IPAddress.IPv6Any, localPort)
            listener = New Socket(AddressFamily.InterNetworkV6, SocketType.Stream, ProtocolType.Tcp)
            listener.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IPv6, System.Net.Sockets.SocketOptionName.IPv6Only, False)
            listener.Bind(localEndPoint)
            ' Up to 100 pending connections can queue while the loop is waiting on allDone.
            listener.Listen(100)
            mylogger.LogMessage(String.Format("Listener established on port {0}", localPort), Logger.msgPriority.Medium, EventLogEntryType.Information)
            While True
                ' Reset before each accept, so the wait below only ends on a signal for this
                ' connection.
                allDone.Reset()
                mylogger.LogMessage(String.Format("Listener waiting for a connection..."), Logger.msgPriority.Low, EventLogEntryType.Information)
                listener.BeginAccept( _
                    New AsyncCallback(AddressOf AcceptCallback), listener)
                ' Wait until a connection is made and processed before 
                ' continuing.
                allDone.WaitOne()
            End While
        Catch se As SocketException
            mylogger.LogMessage("Socket ERROR! BeginListen: " & se.ErrorCode & "  ---  " & se.ToString, Logger.msgPriority.High, EventLogEntryType.Error)
            ' Only the address-in-use message triggers the close-and-retry path. Other socket
            ' errors are logged and end the loop.
            If InStr(se.Message, "Only one usage of each socket address") > 0 Then
                If listener IsNot Nothing Then
                    If listener.Connected Then
                        listener.Shutdown(SocketShutdown.Both)
                        listener.Disconnect(True)
                    End If
                    ' A linger time of zero makes Close reset the socket at once instead of
                    ' waiting for pending data to drain.
                    Dim lingerOption As LingerOption = New LingerOption(True, 0)
                    listener.LingerState = lingerOption
                    listener.Close()
                    mylogger.LogMessage("Socket Shutdown: BeginListen", Logger.msgPriority.Medium, EventLogEntryType.Information)
                    System.Threading.Thread.Sleep(10000)
                End If
                ' The retry runs on the same thread. Each nested call creates and binds a new
                ' socket.
                BeginListen()
            End If
        Catch ex As Exception
            mylogger.LogMessage("ERROR! BeginListen: " & ex.ToString, Logger.msgPriority.High, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Completes the accept and passes the client socket to PrepReceive. On success it does not set
    ''' allDone. The listen loop resumes only when ReceiveCallback, or an error path, sets it after
    ''' the message has been handled.
    ''' </summary>
    Private Sub AcceptCallback(ByVal async As IAsyncResult)
        '  Get the socket that handles the client request.
        Dim handler As Socket
        Dim listener As Socket
        Try
            mylogger.LogMessage(String.Format("AcceptCallback"), Logger.msgPriority.Low, EventLogEntryType.Information)
            listener = CType(async.AsyncState, Socket)
            handler = listener.EndAccept(async)
            ' Create the state object.
            PrepReceive(handler)
        Catch se As SocketException
            mylogger.LogMessage("Socket ERROR! AcceptCallback: " & se.ErrorCode & "  ---  " & se.ToString, Logger.msgPriority.High, EventLogEntryType.Error)
            ' On a forced close, the listener socket itself is closed and BeginListen is called
            ' again. The new listen loop then runs on this callback's thread.
            If InStr(se.Message, "An existing connection was forcibly closed") > 0 Then
                If listener IsNot Nothing Then
                    If listener.Connected Then
                        listener.Shutdown(SocketShutdown.Both)
                        listener.Disconnect(True)
                    End If
                    Dim lingerOption As LingerOption = New LingerOption(True, 0)
                    listener.LingerState = lingerOption
                    listener.Close()
                    mylogger.LogMessage("Socket Shutdown: Accept Callback", Logger.msgPriority.Medium, EventLogEntryType.Information)
                    System.Threading.Thread.Sleep(2000)
                End If
                BeginListen()
            End If
            ' Releases the waiting loop after any socket error, whether or not a retry was
            ' started.
            allDone.Set()
        Catch ex As Exception
            mylogger.LogMessage("ERROR! AcceptCallback: " & ex.ToString, Logger.msgPriority.High, EventLogEntryType.Error)
            allDone.Set()
        End Try
    End Sub

    ''' <summary>
    ''' Creates a SocketStateObject that carries the client socket and its receive buffer through
    ''' the callback chain, then starts the first asynchronous receive.
    ''' </summary>
    Private Sub PrepReceive(ByVal client As Socket)
        Try
            '  Create the state object.
            Dim state As New SocketStateObject
            state.workSocket = client
            client.BeginReceive(state.buffer, 0, state.BufferSize, SocketFlags.None, _
                New AsyncCallback(AddressOf ReceiveCallback), state)
        Catch se As SocketException
            mylogger.LogMessage("Socket ERROR! PrepReceive: " & se.ErrorCode & "  ---  " & se.ToString, Logger.msgPriority.High, EventLogEntryType.Error)
            If InStr(se.Message, "An existing connection was forcibly closed") > 0 Then
                If client IsNot Nothing Then
                    If client.Connected Then
                        client.Shutdown(SocketShutdown.Both)
                        client.Disconnect(True)
                    End If
                    Dim lingerOption As LingerOption = New LingerOption(True, 0)
                    client.LingerState = lingerOption
                    client.Close()
                    mylogger.LogMessage("Socket Shutdown: PrepReceive", Logger.msgPriority.Medium, EventLogEntryType.Information)
                    System.Threading.Thread.Sleep(2000)
                End If
            End If
            ' Without this Set, a failed receive start would leave BeginListen waiting forever.
            allDone.Set()
        Catch ex As Exception
            mylogger.LogMessage("ERROR! PrepReceive: " & ex.ToString, Logger.msgPriority.High, EventLogEntryType.Error)
            allDone.Set()
        End Try
    End Sub

    ''' <summary>
    ''' Completes one receive and appends the chunk to commBuffer. When a chunk exactly fills the
    ''' buffer, another receive is started and the method returns without handling anything. A
    ''' shorter chunk, or 0 bytes when the peer closes, ends the message. For example, with a
    ''' 1024-byte buffer a 1500-byte message arrives as 1024 bytes, which re-arms the receive, then
    ''' 476 bytes, which triggers handling.
    ''' </summary>
    Private Sub ReceiveCallback(ByVal async As IAsyncResult)
        '  retrieve the state object and the handler socket
        '  from the asynchronous state object.
        Dim handler As Socket
        Try
            ' read data from client socket
            Dim byteCount As Integer
            Dim state As SocketStateObject = CType(async.AsyncState, SocketStateObject)
            handler = state.workSocket
            byteCount = handler.EndReceive(async)
            mylogger.LogMessage(String.Format("Bytes Read: {0}" & vbCrLf & vbCrLf & "Buffer Size: {1}" & vbCrLf & vbCrLf & "Bytes: {2}", byteCount, state.BufferSize, System.Text.ASCIIEncoding.ASCII.GetString(state.buffer, 0, byteCount)), Logger.msgPriority.Low, EventLogEntryType.Information)
            If byteCount > 0 Then
                ' There might be more data, so store the data received so far.
                commBuffer &= System.Text.ASCIIEncoding.ASCII.GetString(state.buffer, 0, byteCount)
                ' A message whose length is an exact multiple of BufferSize is handled only when
                ' the next read returns fewer bytes, or 0 when the peer closes.
                If byteCount = state.BufferSize Then
                    ' The buffer was filled - must check one more time for more!
                    mylogger.LogMessage("Looping to retrieve more of the message...", Logger.msgPriority.Low, EventLogEntryType.Information)
                    handler.BeginReceive(state.buffer, 0, state.BufferSize, SocketFlags.None, _
                     New AsyncCallback(AddressOf ReceiveCallback), state)
                    Return
                End If

            End If
            If commBuffer.Length > 0 Then
                mylogger.LogMessage(String.Format("Received message: {0}", commBuffer), Logger.msgPriority.Low, EventLogEntryType.Information)
                ' Partners other than "SS" and "NONE" get an acknowledgement on the same socket,
                ' and SendCallback closes that socket. For "SS" and "NONE" the socket is closed
                ' without a reply.
                If Not m_PMSPartner = "SS" And Not m_PMSPartner = "NONE" Then
                    Dim audResp As String
                    audResp = CreateAudResp(commBuffer)
                    Send(handler, audResp)
                Else
                    handler.Close()
                End If
                ' HandleData runs after the reply has been queued or the socket closed, so the
                ' client does not wait for processing.
                HandleData(commBuffer)
            End If
            ' Lets BeginListen issue the next accept only after this message has been handled.
            allDone.Set()
        Catch se As SocketException
            mylogger.LogMessage("Socket ERROR! ReceiveCallback: " & se.ErrorCode & "  ---  " & se.ToString, Logger.msgPriority.High, EventLogEntryType.Error)
            If InStr(se.Message, "An existing connection was forcibly closed") > 0 Then
                If handler IsNot Nothing Then
                    If handler.Connected Then
                        handler.Shutdown(SocketShutdown.Both)
                        handler.Disconnect(True)
                    End If
                    Dim lingerOption As LingerOption = New LingerOption(True, 0)
                    handler.LingerState = lingerOption
                    handler.Close()
                    mylogger.LogMessage("Socket Shutdown: Receive Callback", Logger.msgPriority.Medium, EventLogEntryType.Information)
                    System.Threading.Thread.Sleep(2000)
                End If
            End If
            allDone.Set()
        Catch ex As Exception
            mylogger.LogMessage("ERROR! ReceiveCallback: " & ex.ToString, Logger.msgPriority.High, EventLogEntryType.Error)
            allDone.Set()
        End Try
    End Sub

#End Region

#Region "SendSignatureImage"

    ''' <summary>
    ''' Connects the outbound socket if it is missing or no longer connected, sends msg, and blocks
    ''' until SendCallback sets sendDone. Because SendCallback closes the socket, every call after
    ''' the first reconnects.
    ''' </summary>
    Private Sub StartSend(ByVal msg As String)
        Try
            If Not _sockPMSSend Is Nothing Then
                If Not _sockPMSSend.Connected Then InitAud_Send()
            Else
                InitAud_Send()
            End If
            ' If the connect attempt failed, the message is dropped here. The failure was already
            ' logged by AudConnectPMS or InitAud_Send.
            If _sockPMSSend.Connected Then
                sendDone.Reset()
                Send(_sockPMSSend, msg)
                sendDone.WaitOne()
            Else
                Exit Sub
            End If
        Catch ex As Exception
            mylogger.LogMessage("StartSend ERROR: {0}" & ex.ToString, Logger.msgPriority.High, EventLogEntryType.Error)

        End Try

    End Sub

    ''' <summary>
    ''' Resolves _talkPMSHost and connects to port localPort + 1, blocking until the connect
    ''' callback fires. For example, AuditorPort 5000 gives an outbound connection to port 5001.
    ''' </summary>
    Private Sub InitAud_Send()
        '  local send connection
        Try
            Dim _ipHostInfo As IPHostEntry = Dns.GetHostEntry(_talkPMSHost)
            Dim _ipAddress As IPAddress
            For Each addr As IPAddress In _ipHostInfo.AddressList
                Try
                    ' IPAddress.Address throws for IPv6 addresses. The empty Catch skips them, so
                    ' the loop keeps the first IPv4 address, which matches the InterNetwork socket
                    ' created below.
                    Dim _longAddr As Long = addr.Address
                    _ipAddress = addr
                    Exit For
                Catch ex As Exception
                End Try
            Next
            '  local socket connection
            Dim _endPoint As New IPEndPoint(_ipAddress, localPort + 1)
            '  socket connects to the specified address on basePort + 1
            mylogger.LogMessage(String.Format("Establishing connection to {0} on port {1}", _ipAddress.ToString, localPort + 1), Logger.msgPriority.Medium, EventLogEntryType.Information)
            ' Reset before BeginConnect, so the wait cannot pass on a signal left over from an
            ' earlier attempt.
            connectPMS.Reset()
            ' establish the client / local send connection
            _sockPMSSend = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            _sockPMSSend.BeginConnect(_endPoint, New AsyncCallback(AddressOf AudConnectPMS), _sockPMSSend)
            connectPMS.WaitOne()

        Catch ex As Exception
            mylogger.LogMessage("InitSigCapSS_Send ERROR: {0}" & ex.ToString, Logger.msgPriority.High, EventLogEntryType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Completes the connect attempt. connectPMS is set after the Try block whether EndConnect
    ''' succeeds or throws, so the wait in InitAud_Send ends either way.
    ''' </summary>
    Private Sub AudConnectPMS(ByVal ar As System.IAsyncResult)
        Try
            Dim socket As Socket = CType(ar.AsyncState, Socket)
            socket.EndConnect(ar)
        Catch ex As Exception
            mylogger.LogMessage("SigCapConnectSS ERROR: {0}" & ex.ToString, Logger.msgPriority.High, EventLogEntryType.Error)
        End Try
        connectPMS.Set()
    End Sub

    ''' <summary>
    ''' The acknowledgement of a framed message: the keyword and the first field of the message
    ''' between the markers, or "" for a buffer without both markers.
    ''' </summary>
    Private Function CreateAudResp(ByVal buffer As String) As String
        ' InStr is 1-based and returns 0 when the text is absent. A missing BOF therefore returns
        ' "", and a missing EOF also returns "" because 0 < bofPos.
        Dim bofPos As Integer = InStr(buffer, BOFMarker)
        Dim eofPos As Integer = InStr(buffer, EOFMarker)
        If bofPos = 0 Or eofPos < bofPos Then Return ""
        ' Takes the text between the markers and splits it on "|". For example, BOF & "ABC|123" &
        ' EOF gives bofPos 1 and eofPos 10. Mid(buffer, 3, 7) is "ABC|123", and the reply is BOF &
        ' "AudResp|ABC|123|" & EOF.
        Dim fields() As String = Split(Mid(buffer, bofPos + BOFMarker.Length, eofPos - bofPos - BOFMarker.Length), _dataSep)
        ' A frame with no separator gets an empty second field in the reply. For example, BOF &
        ' "ABC" & EOF gives BOF & "AudResp|ABC||" & EOF.
        Dim firstField As String = If(fields.Length > 1, fields(1), "")
        Return BOFMarker & "AudResp" & _dataSep & fields(0) & _dataSep & firstField & _dataSep & EOFMarker
    End Function

    ''' <summary>
    ''' Encodes the text as ASCII and starts an asynchronous send. An empty string sends nothing and
    ''' starts no callback.
    ''' </summary>
    Private Sub Send(ByVal client As Socket, ByVal data As String)
        '  Convert the string data to byte data using ASCII encoding.
        Try
            If data = "" Then Exit Sub
            Dim byteData As Byte() = System.Text.Encoding.ASCII.GetBytes(data)
            mylogger.LogMessage("Begin Send message: " & data, Logger.msgPriority.Medium, EventLogEntryType.Information)
            ' Begin sending the data to the remote device.
            client.BeginSend(byteData, 0, byteData.Length, SocketFlags.None, _
                New AsyncCallback(AddressOf SendCallback), client)
        Catch ex As Exception
            mylogger.LogMessage(String.Format("Send ERROR: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Information)
        End Try
    End Sub
    ''' <summary>
    ''' Completes the send, logs the byte count and remote end point, and closes the socket, so
    ''' every send uses its connection exactly once. sendDone is set after the Try block whether the
    ''' send succeeds or fails, which releases StartSend.
    ''' </summary>
    Private Sub SendCallback(ByVal ar As IAsyncResult)
        Try
            ' Retrieve the socket from the state object.
            Dim client As Socket = CType(ar.AsyncState, Socket)
            ' Complete sending the data to the remote device.
            Dim bytesSent As Integer = client.EndSend(ar)
            mylogger.LogMessage(String.Format("Sent {0} bytes to server on end point: {1}", bytesSent, client.RemoteEndPoint), Logger.msgPriority.Medium, EventLogEntryType.Information)
            client.Close()
        Catch ex As Exception
            mylogger.LogMessage(String.Format("SendCallback ERROR: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Information)
        End Try
        sendDone.Set()
    End Sub

#End Region

End Class
