' Wraps a remote SOAP service as a .NET client that sends customer, prescription, charge,
' point-of-sale and poll messages for a store and returns the service's typed replies. Every
' operation comes in two forms. The blocking form calls Invoke and casts the first result. The
' non-blocking form calls InvokeAsync with a lazily created callback, and that callback raises a
' matching Completed event. The Url and UseDefaultCredentials properties share one flag, so
' default Windows credentials are turned on automatically only for a localhost endpoint and are
' switched off again when the URL moves elsewhere, unless a caller set them explicitly.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace AuditorWS
    
    ''' <summary>
    ''' The binding name and namespace on this class must match the service description, because the
    ''' SOAP layer uses them to build each request envelope.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="BasicHttpBinding_IAuditor", [Namespace]:="http://tempuri.org/")>  _
    Public Class Auditor
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each of these callback fields is created on the first asynchronous call of its operation
        ''' and reused afterwards, so repeated calls do not allocate a new delegate.
        ''' </summary>
        Private DoWorkOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SubmitSendCustOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SubmitSendRxOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SubmitDeleteRxOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SubmitSendChargeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SubmitPOSRequestOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SubmitPollRequestOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Records whether UseDefaultCredentials was chosen on purpose (true) or only switched on
        ''' because the endpoint was local (false). The Url setter reads it to decide whether it may
        ''' switch credentials off again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The endpoint starts from the application settings value, and assigning it through
            ' the shadowed Url property is what runs the local-endpoint check below.
            Me.Url = My.MySettings.Default.AuditorNET_AuditorWS1_Auditor
            ' A local endpoint gets default credentials, but the flag stays false so that a later
            ' move to a remote URL undoes it. Any other endpoint marks the credentials choice as
            ' already made, which leaves the base class default untouched.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Clears default credentials only when all three conditions hold: the current URL
                ' is local, nobody set credentials explicitly, and the new URL is not local. For
                ' example, moving from localhost on port 8080 to a remote host drops them, but
                ' moving from one local port to another keeps them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This assigns the base property directly, so the explicit-choice flag is not
                    ' set and later URL changes still follow the automatic rule.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The old URL must be tested before this assignment, because after it MyBase.Url
                ' already holds the new value.
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Any assignment through this property, even one that repeats the current value,
                ' marks the choice as explicit and stops the Url setter from changing it later.
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event DoWorkCompleted As DoWorkCompletedEventHandler
        
        '''<remarks/>
        Public Event SubmitSendCustCompleted As SubmitSendCustCompletedEventHandler
        
        '''<remarks/>
        Public Event SubmitSendRxCompleted As SubmitSendRxCompletedEventHandler
        
        '''<remarks/>
        Public Event SubmitDeleteRxCompleted As SubmitDeleteRxCompletedEventHandler
        
        '''<remarks/>
        Public Event SubmitSendChargeCompleted As SubmitSendChargeCompletedEventHandler
        
        '''<remarks/>
        Public Event SubmitPOSRequestCompleted As SubmitPOSRequestCompletedEventHandler
        
        '''<remarks/>
        Public Event SubmitPollRequestCompleted As SubmitPollRequestCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IAuditor/DoWork", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub DoWork()
            ' An empty object array means the operation takes no parameters. Any SOAP fault or
            ' transport error is thrown to the caller from Invoke.
            Me.Invoke("DoWork", New Object(-1) {})
        End Sub
        
        '''<remarks/>
        Public Overloads Sub DoWorkAsync()
            ' Passing Nothing as userState leaves the call anonymous, so it cannot later be
            ' targeted individually by CancelAsync.
            Me.DoWorkAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub DoWorkAsync(ByVal userState As Object)
            If (Me.DoWorkOperationCompleted Is Nothing) Then
                Me.DoWorkOperationCompleted = AddressOf Me.OnDoWorkOperationCompleted
            End If
            ' Returns at once. The outcome, including any error or cancellation, arrives only
            ' through DoWorkCompleted, because this operation has no return value.
            Me.InvokeAsync("DoWork", New Object(-1) {}, Me.DoWorkOperationCompleted, userState)
        End Sub
        
        Private Sub OnDoWorkOperationCompleted(ByVal arg As Object)
            ' Checks the event's hidden backing delegate. With no subscribers the completion is
            ' silently dropped, including any error it carried.
            If (Not (Me.DoWorkCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The Error, Cancelled and UserState values are copied into plain
                ' AsyncCompletedEventArgs, so handlers must inspect Error themselves, since
                ' nothing is thrown here.
                RaiseEvent DoWorkCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IAuditor/SubmitSendCust", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SubmitSendCust(ByVal storeID As Integer, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal storeIDSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal auth As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal mess As SendCust) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> SendCust_Response
            ' The argument order must match the parameter order the serializer expects.
            ' storeIDSpecified follows the XmlSerializer "Specified" convention: when it is False,
            ' storeID is left out of the request instead of being sent as 0.
            Dim results() As Object = Me.Invoke("SubmitSendCust", New Object() {storeID, storeIDSpecified, auth, mess})
            ' The first element of the results array is the deserialized response body. Because
            ' the result element is nullable, a nil reply comes back as Nothing instead of raising
            ' an error.
            Return CType(results(0),SendCust_Response)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SubmitSendCustAsync(ByVal storeID As Integer, ByVal storeIDSpecified As Boolean, ByVal auth As String, ByVal mess As SendCust)
            ' Delegates to the full overload with no user state. All four message arguments are
            ' forwarded unchanged.
            Me.SubmitSendCustAsync(storeID, storeIDSpecified, auth, mess, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SubmitSendCustAsync(ByVal storeID As Integer, ByVal storeIDSpecified As Boolean, ByVal auth As String, ByVal mess As SendCust, ByVal userState As Object)
            ' The callback delegate is assigned only once per proxy instance. Every pending
            ' SubmitSendCust call shares it and is told apart by its userState.
            If (Me.SubmitSendCustOperationCompleted Is Nothing) Then
                Me.SubmitSendCustOperationCompleted = AddressOf Me.OnSubmitSendCustOperationCompleted
            End If
            ' Uses the same argument array as the blocking call, so both forms produce the same
            ' request.
            Me.InvokeAsync("SubmitSendCust", New Object() {storeID, storeIDSpecified, auth, mess}, Me.SubmitSendCustOperationCompleted, userState)
        End Sub
        
        Private Sub OnSubmitSendCustOperationCompleted(ByVal arg As Object)
            ' As with DoWork, completions with no subscribers are discarded.
            If (Not (Me.SubmitSendCustCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The raw Results array is passed through, and the event-args type is expected to
                ' expose its first element as the typed SendCust_Response.
                RaiseEvent SubmitSendCustCompleted(Me, New SubmitSendCustCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IAuditor/SubmitSendRx", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SubmitSendRx(ByVal storeID As Integer, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal storeIDSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal auth As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal mess As SendRx) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> SendRx_Response
            ' Follows the same request shape as SubmitSendCust, with a SendRx message in place of
            ' the customer message.
            Dim results() As Object = Me.Invoke("SubmitSendRx", New Object() {storeID, storeIDSpecified, auth, mess})
            Return CType(results(0),SendRx_Response)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SubmitSendRxAsync(ByVal storeID As Integer, ByVal storeIDSpecified As Boolean, ByVal auth As String, ByVal mess As SendRx)
            Me.SubmitSendRxAsync(storeID, storeIDSpecified, auth, mess, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SubmitSendRxAsync(ByVal storeID As Integer, ByVal storeIDSpecified As Boolean, ByVal auth As String, ByVal mess As SendRx, ByVal userState As Object)
            If (Me.SubmitSendRxOperationCompleted Is Nothing) Then
                Me.SubmitSendRxOperationCompleted = AddressOf Me.OnSubmitSendRxOperationCompleted
            End If
            ' Several SubmitSendRx calls may be pending at once. When they need to be cancelled or
            ' matched separately, callers should give each one a distinct userState.
            Me.InvokeAsync("SubmitSendRx", New Object() {storeID, storeIDSpecified, auth, mess}, Me.SubmitSendRxOperationCompleted, userState)
        End Sub
        
        Private Sub OnSubmitSendRxOperationCompleted(ByVal arg As Object)
            If (Not (Me.SubmitSendRxCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results is forwarded as is, so a failed call still raises the event, with Error
                ' set.
                RaiseEvent SubmitSendRxCompleted(Me, New SubmitSendRxCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IAuditor/SubmitDeleteRx", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SubmitDeleteRx(ByVal storeID As Integer, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal storeIDSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal auth As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal mess As SendRx) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> SendRx_Response
            ' The delete operation reuses the SendRx message and SendRx_Response reply types. Only
            ' the SOAP action and operation name tell it apart from SubmitSendRx.
            Dim results() As Object = Me.Invoke("SubmitDeleteRx", New Object() {storeID, storeIDSpecified, auth, mess})
            Return CType(results(0),SendRx_Response)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SubmitDeleteRxAsync(ByVal storeID As Integer, ByVal storeIDSpecified As Boolean, ByVal auth As String, ByVal mess As SendRx)
            Me.SubmitDeleteRxAsync(storeID, storeIDSpecified, auth, mess, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SubmitDeleteRxAsync(ByVal storeID As Integer, ByVal storeIDSpecified As Boolean, ByVal auth As String, ByVal mess As SendRx, ByVal userState As Object)
            If (Me.SubmitDeleteRxOperationCompleted Is Nothing) Then
                Me.SubmitDeleteRxOperationCompleted = AddressOf Me.OnSubmitDeleteRxOperationCompleted
            End If
            Me.InvokeAsync("SubmitDeleteRx", New Object() {storeID, storeIDSpecified, auth, mess}, Me.SubmitDeleteRxOperationCompleted, userState)
        End Sub
        
        Private Sub OnSubmitDeleteRxOperationCompleted(ByVal arg As Object)
            If (Not (Me.SubmitDeleteRxCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises its own event, separate from SubmitSendRxCompleted, so handlers for the
                ' two operations never see each other's replies.
                RaiseEvent SubmitDeleteRxCompleted(Me, New SubmitDeleteRxCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IAuditor/SubmitSendCharge", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SubmitSendCharge(ByVal storeID As Integer, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal storeIDSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal auth As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal mess As SendCharge) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> SendCharge_Response
            ' The charge message uses its own request and response types but the same storeID,
            ' storeIDSpecified and auth framing as the other submissions.
            Dim results() As Object = Me.Invoke("SubmitSendCharge", New Object() {storeID, storeIDSpecified, auth, mess})
            Return CType(results(0),SendCharge_Response)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SubmitSendChargeAsync(ByVal storeID As Integer, ByVal storeIDSpecified As Boolean, ByVal auth As String, ByVal mess As SendCharge)
            Me.SubmitSendChargeAsync(storeID, storeIDSpecified, auth, mess, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SubmitSendChargeAsync(ByVal storeID As Integer, ByVal storeIDSpecified As Boolean, ByVal auth As String, ByVal mess As SendCharge, ByVal userState As Object)
            If (Me.SubmitSendChargeOperationCompleted Is Nothing) Then
                Me.SubmitSendChargeOperationCompleted = AddressOf Me.OnSubmitSendChargeOperationCompleted
            End If
            ' Like the other operations, this needs no setup beyond construction. The callback is
            ' created just before the first use.
            Me.InvokeAsync("SubmitSendCharge", New Object() {storeID, storeIDSpecified, auth, mess}, Me.SubmitSendChargeOperationCompleted, userState)
        End Sub
        
        Private Sub OnSubmitSendChargeOperationCompleted(ByVal arg As Object)
            If (Not (Me.SubmitSendChargeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' SubmitSendChargeCompletedEventArgs receives the untyped results array and the
                ' completion status from the base class.
                RaiseEvent SubmitSendChargeCompleted(Me, New SubmitSendChargeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IAuditor/SubmitPOSRequest", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SubmitPOSRequest(ByVal storeID As Integer, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal storeIDSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal auth As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal mess As POSRequest) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> String
            ' Unlike the other submissions, the reply here is deserialized as a plain string
            ' rather than a response object.
            Dim results() As Object = Me.Invoke("SubmitPOSRequest", New Object() {storeID, storeIDSpecified, auth, mess})
            ' A nil string element in the reply yields Nothing, so callers should allow for it.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SubmitPOSRequestAsync(ByVal storeID As Integer, ByVal storeIDSpecified As Boolean, ByVal auth As String, ByVal mess As POSRequest)
            Me.SubmitPOSRequestAsync(storeID, storeIDSpecified, auth, mess, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SubmitPOSRequestAsync(ByVal storeID As Integer, ByVal storeIDSpecified As Boolean, ByVal auth As String, ByVal mess As POSRequest, ByVal userState As Object)
            If (Me.SubmitPOSRequestOperationCompleted Is Nothing) Then
                Me.SubmitPOSRequestOperationCompleted = AddressOf Me.OnSubmitPOSRequestOperationCompleted
            End If
            ' Completion is reported through SubmitPOSRequestCompleted, whose arguments wrap the
            ' string result.
            Me.InvokeAsync("SubmitPOSRequest", New Object() {storeID, storeIDSpecified, auth, mess}, Me.SubmitPOSRequestOperationCompleted, userState)
        End Sub
        
        Private Sub OnSubmitPOSRequestOperationCompleted(ByVal arg As Object)
            If (Not (Me.SubmitPOSRequestCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SubmitPOSRequestCompleted(Me, New SubmitPOSRequestCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IAuditor/SubmitPollRequest", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SubmitPollRequest(ByVal storeID As Integer, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal storeIDSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal auth As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal itemLookupCode As String) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> Poll_Response
            ' The poll request sends a plain item lookup code string instead of a message object.
            ' The reply is deserialized into Poll_Response.
            Dim results() As Object = Me.Invoke("SubmitPollRequest", New Object() {storeID, storeIDSpecified, auth, itemLookupCode})
            ' As with the other typed replies, a nil result element becomes Nothing.
            Return CType(results(0),Poll_Response)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SubmitPollRequestAsync(ByVal storeID As Integer, ByVal storeIDSpecified As Boolean, ByVal auth As String, ByVal itemLookupCode As String)
            Me.SubmitPollRequestAsync(storeID, storeIDSpecified, auth, itemLookupCode, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SubmitPollRequestAsync(ByVal storeID As Integer, ByVal storeIDSpecified As Boolean, ByVal auth As String, ByVal itemLookupCode As String, ByVal userState As Object)
            If (Me.SubmitPollRequestOperationCompleted Is Nothing) Then
                Me.SubmitPollRequestOperationCompleted = AddressOf Me.OnSubmitPollRequestOperationCompleted
            End If
            ' Builds the same four-element argument array as the blocking SubmitPollRequest.
            Me.InvokeAsync("SubmitPollRequest", New Object() {storeID, storeIDSpecified, auth, itemLookupCode}, Me.SubmitPollRequestOperationCompleted, userState)
        End Sub
        
        Private Sub OnSubmitPollRequestOperationCompleted(ByVal arg As Object)
            If (Not (Me.SubmitPollRequestCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raised whether the call succeeded, failed or was cancelled; handlers tell these
                ' apart by the Error and Cancelled properties.
                RaiseEvent SubmitPollRequestCompleted(Me, New SubmitPollRequestCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending asynchronous call whose userState matches. Calls started through
            ' an overload that passed Nothing have no state to match on.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats a URL as local only when it names the host "localhost" (the case of the letters
        ''' is ignored) on a port of 1024 or higher.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing and empty input return false before any Uri is built.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL makes the Uri constructor throw. That exception reaches
            ' the constructor or the Url setter, which call this method.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' For example, a localhost address on port 8080 passes, but one with no port gets the
            ' default port 80 and fails. A loopback IP address fails the host test even on a high
            ' port.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' Any non-local endpoint falls through to false, so only a localhost address on a port
            ' of 1024 or higher gets default credentials turned on automatically.
            Return false
        End Function
    End Class
    
End Namespace
