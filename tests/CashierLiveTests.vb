''' <summary>The service on the CashierLive stand-in, posSystem CashierLive.</summary>
Public Class CashierLiveStore
    Inherits ServiceHost

    ''' <summary>
    ''' Every other setting keeps its sample value, so submissions carry store ID 7 and the key
    ''' "store-key".
    ''' </summary>
    Public Sub New()
        MyBase.New(New Dictionary(Of String, String) From {{"POSSystem", "CashierLive"}})
    End Sub

    ''' <summary>Handles the message and returns the submission it left in the journal.</summary>
    Public Function Submit(ByVal message As String) As Dictionary(Of String, String)
        ' The journal only grows, so the line at the old length is the first one this message
        ' added. A message that posts nothing makes the index run past the end and throw.
        Dim before As Integer = Journal().Length
        Handle(message)
        ' A journal line is the operation name followed by tab-separated key=value pairs.
        Dim fields As String() = Journal()(before).Split(ControlChars.Tab)
        Dim submission As New Dictionary(Of String, String) From {{"operation", fields(0)}}
        For Each field As String In fields.Skip(1)
            ' The line is split at the first '=', so a value may itself contain '='. For a
            ' repeated key, the last value wins.
            submission(field.Substring(0, field.IndexOf("="c))) = field.Substring(field.IndexOf("="c) + 1)
        Next
        Return submission
    End Function
End Class

''' <summary>
''' IClassFixture gives all tests in this class one store, so the journal keeps lines from earlier
''' tests; Submit depends on that ordering.
''' </summary>
Public Class CashierLiveTests
    Implements IClassFixture(Of CashierLiveStore)

    Private ReadOnly store As CashierLiveStore

    Public Sub New(ByVal store As CashierLiveStore)
        Me.store = store
    End Sub

    <Fact>
    Public Sub SendRxPostsTheFillWithCostOnlyWhenFieldTwentySixIsThere()
        Dim fill = store.Submit(RxMessage("SendRx", 19, "y", 20, " "))
        Assert.Equal("SubmitSendRx", fill("operation"))
        Assert.Equal("7", fill("storeID"))
        Assert.Equal("store-key", fill("auth"))
        Assert.Equal("50010016", fill("sLookupCode"))
        Assert.Equal("30", fill("sQty"))
        Assert.Equal("10", fill("numPatientResp"))
        Assert.Equal("45", fill("numTotalPrice"))
        Assert.Equal("1900-01-01T00:00:00", fill("dDate"))
        Assert.Equal("true", fill("blnChargeAccount"))
        ' numCost is left out entirely when field 26 is absent; the next line shows it is sent
        ' once field 26 is given.
        Assert.False(fill.ContainsKey("numCost"))

        Assert.Equal("3.25", store.Submit(RxMessage("SendRx", 26, "3.25"))("numCost"))
    End Sub

    <Fact>
    Public Sub DeleteRxPostsQuantityOneAndThePatientResponsibility()
        Dim fill = store.Submit(RxMessage("DeleteRx"))
        Assert.Equal("SubmitDeleteRx", fill("operation"))
        Assert.Equal("50010016", fill("sLookupCode"))
        ' DeleteRx posts quantity 1 even though the same default message gives 30 on SendRx.
        Assert.Equal("1", fill("sQty"))
        Assert.Equal("10", fill("numPatientResp"))
    End Sub

    <Fact>
    Public Sub SendCustPostsEveryField()
        Dim customer = store.Submit(CustMessage("SendCust", 18, "Y", 20, "ROW5"))
        Assert.Equal("SubmitSendCust", customer("operation"))
        Dim expected As New Dictionary(Of String, String) From {
            {"sAccount", "3001"}, {"sFirstName", "Ann"}, {"sLastName", "Lee"}, {"sAddress1", "1 Main St"}, {"sAddress2", "Apt 2"},
            {"sCity", "Town"}, {"sState", "FL"}, {"sZip", "33000"}, {"sPhone1", "555-1111"}, {"sPhone2", "555-2222"},
            {"blnChargeAccount", "true"}, {"dDOB", "1970-01-02T00:00:00"}, {"numCreditLimit", "750"}, {"numARBalance", "40"},
            {"sMasterAccount", "3000"}, {"blnHIPAA", "true"}, {"blnEZCap", "false"}, {"sPatientNotes", "note"},
            {"blnTaxExempt", "true"}, {"blnAccountActive", "true"}, {"sRowID", "ROW5"}}
        For Each field As KeyValuePair(Of String, String) In expected
            ' Both sides include the key, so a failing comparison names the field that differs.
            Assert.Equal(field.Key & "=" & field.Value, field.Key & "=" & customer(field.Key))
        Next
    End Sub

    <Fact>
    Public Sub SendChargePostsTypeRawAmountSubAccountsAndDate()
        ' Unlike the database path, which posts only 20, the whole "20.00+5.00" string and the
        ' sub-account list are sent as given. Only the type is upper-cased.
        Dim charge = store.Submit("SendCharge|4001|credit|20.00+5.00|12/15/2026 10:30:00|Refund|4002, 4003|")
        Assert.Equal("SubmitSendCharge", charge("operation"))
        Assert.Equal("CREDIT", charge("oType"))
        Assert.Equal("20.00+5.00", charge("sAmount"))
        Assert.Equal("4002, 4003", charge("oSubAccounts"))
        Assert.Equal("2026-12-15T10:30:00", charge("dPayDate"))
        Assert.Equal("4001", charge("sMasterAccount"))
    End Sub

    <Fact>
    Public Sub ChangeAccountNumberPostsTheCustomerUnderItsOldAccount()
        ' On CashierLive, ChangeAccountNumber becomes a SendCust under the old account 5001; the
        ' new number in field 21 is not used.
        Dim customer = store.Submit(CustMessage("ChangeAccountNumber", 0, "5001", 20, "ROW6", 21, "5101"))
        Assert.Equal("SubmitSendCust", customer("operation"))
        Assert.Equal("5001", customer("sAccount"))
        Assert.Equal("ROW6", customer("sRowID"))
    End Sub

End Class

Public Class CashierLiveStoreIdTests

    <Fact>
    Public Sub AStoreIdThatIsNoNumberFailsTheChargeAndTheServiceGoesOn()
        ' The store ID "store7" is not a number, so every SendCharge is expected to fail before
        ' anything is submitted.
        Using store As New ServiceHost(New Dictionary(Of String, String) From {{"POSSystem", "CashierLive"}, {"POSStoreID", "store7"}})
            store.Handle("SendCharge|4001|PAYMENT|20.00|12/15/2026 10:30:00|Payment|")
            Dim reply As String = store.Handle("SendCharge|4002|PAYMENT|5.00|12/15/2026 10:31:00|Payment|")

            ' The service still answers the second charge with an AudResp, framed like any reply.
            ' Both failures are logged and the journal stays empty.
            Assert.Equal(ServiceHost.BOF & "AudResp|SendCharge|4002|" & ServiceHost.EOF, reply)
            Assert.Equal(2, store.EventLog().Where(Function(e) e.Item2.StartsWith("ERROR! HandleSendCharge - WS")).Count())
            Assert.Empty(store.Journal())
        End Using
    End Sub

End Class
