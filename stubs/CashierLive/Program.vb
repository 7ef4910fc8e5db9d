' Stand-in for the CashierLive web service, which can't be had here: a SOAP 1.1 endpoint on
' 127.0.0.1 for the four operations AuditorNET calls. It keeps each submission, with its
' operation, storeID, auth and the fields of mess, as one tab-separated line of the journal file,
' and answers with the operation's response, sStatus SUCCESS.
' Usage: CashierLive.exe <port> <journal file>
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml.Linq

Module Program

    Private ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly Service As XNamespace = "http://tempuri.org/"
    Private ReadOnly Contract As XNamespace = "http://schemas.datacontract.org/2004/07/CashRegister2"
    Private ReadOnly Operations As String() = {"SubmitSendRx", "SubmitDeleteRx", "SubmitSendCust", "SubmitSendCharge"}
    Private journal As String

    Sub Main(ByVal args As String())
        journal = args(1)
        Dim listener As New HttpListener()
        listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", args(0)))
        listener.Start()
        Console.WriteLine("CashierLive stand-in listening on 127.0.0.1:{0}, journal {1}", args(0), journal)
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Answer(context)
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
                context.Response.StatusCode = 500
                context.Response.Close()
            End Try
        Loop
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim request As XDocument
        Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
            request = XDocument.Parse(reader.ReadToEnd())
        End Using
        Dim operationCall As XElement = request.Root.Element(Soap + "Body").Elements().First()
        Dim operation As String = operationCall.Name.LocalName
        Dim reply As XElement
        If Array.IndexOf(Operations, operation) < 0 Then
            context.Response.StatusCode = 500
            reply = New XElement(Soap + "Fault", New XElement("faultcode", "soap:Client"), New XElement("faultstring", "Unknown operation " & operation))
        Else
            Dim mess As XElement = operationCall.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "mess")
            Dim fields As New List(Of String) From {operation, "storeID=" & FieldText(operationCall, "storeID"), "auth=" & FieldText(operationCall, "auth")}
            If mess IsNot Nothing Then
                fields.AddRange(mess.Elements().Select(Function(e) e.Name.LocalName & "=" & If(e.HasElements, String.Join(",", e.Elements().Select(Function(item) item.Value)), e.Value)))
            End If
            File.AppendAllText(journal, String.Join(vbTab, fields) & vbLf)
            Dim result As New XElement(Service + (operation & "Result"), New XElement(Contract + "sStatus", "SUCCESS"))
            If operation = "SubmitSendCust" Then
                result.Add(New XElement(Contract + "sCustAcctNum", FieldText(mess, "sAccount")),
                           New XElement(Contract + "sFirstName", FieldText(mess, "sFirstName")),
                           New XElement(Contract + "sLastName", FieldText(mess, "sLastName")),
                           New XElement(Contract + "sMasterAccount", FieldText(mess, "sMasterAccount")),
                           New XElement(Contract + "sRowID", FieldText(mess, "sRowID")))
            End If
            reply = New XElement(Service + (operation & "Response"), result)
        End If
        Dim envelope As New XDocument(New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap), New XElement(Soap + "Body", reply)))
        Dim body As Byte() = Encoding.UTF8.GetBytes(envelope.ToString())
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.ContentLength64 = body.Length
        context.Response.OutputStream.Write(body, 0, body.Length)
        context.Response.Close()
    End Sub

    Private Function FieldText(ByVal parent As XElement, ByVal name As String) As String
        Dim field As XElement = parent.Elements().FirstOrDefault(Function(e) e.Name.LocalName = name)
        Return If(field Is Nothing, "", field.Value)
    End Function

End Module
