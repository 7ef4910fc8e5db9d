''' <summary>SendCust and UpdateAR on the database: the customer, its dependents and former dependents.</summary>
Public Class CustomerTests

    ''' <summary>A former dependent of the master that owes 100: receivables of 120 and 30, 50 in history.</summary>
    Friend Shared Sub AddFormerDependent(ByVal store As ServiceHost, ByVal account As String, ByVal linkColumn As String, ByVal master As String)
        ' Receivables of 120 and 30 total 150, and the 50 of history goes to the lower-ID
        ' receivable. That leaves 100 owed, while AccountBalance is set to 90. The expected 100
        ' write-off in AssertDependents therefore shows the amount comes from receivables minus
        ' history, not from AccountBalance.
        store.Execute(String.Format("INSERT INTO Customer (AccountNumber, LastName, AccountTypeID, AccountBalance, {0}) VALUES ('{1}', 'Old', 1, 90, '{2}')", linkColumn, account, master))
        store.Execute(String.Format("INSERT INTO AccountReceivable (CustomerID, OriginalAmount) SELECT ID, 120 FROM Customer WHERE AccountNumber = '{0}'", account))
        store.Execute(String.Format("INSERT INTO AccountReceivable (CustomerID, OriginalAmount) SELECT ID, 30 FROM Customer WHERE AccountNumber = '{0}'", account))
        store.Execute(String.Format("INSERT INTO AccountReceivableHistory (AccountReceivableID, Amount) SELECT MIN(ID), 50 FROM AccountReceivable WHERE CustomerID = (SELECT ID FROM Customer WHERE AccountNumber = '{0}')", account))
    End Sub

    ''' <summary>Checks the dependents and the zeroed former dependent after a SendCust or UpdateAR of the master.</summary>
    Friend Shared Sub AssertDependents(ByVal store As ServiceHost, ByVal linkColumn As String, ByVal master As String, ByVal dependents As String(), ByVal former As String, ByVal historyType As Integer)
        ' Each listed dependent must point at the master through the link column and carry the
        ' master's credit limit of 750 and balance of 40 from the message.
        For Each dependent As String In dependents
            Dim row As DataRow = Assert.Single(store.Query("SELECT * FROM Customer WHERE AccountNumber = '" & dependent & "'").Rows)
            ' CLng before CStr turns a numeric link value such as 3201.0 into "3201", so the same
            ' check works for a text column like CustomText5.
            Assert.Equal(master, CStr(CLng(row(linkColumn))))
            Assert.Equal(750.0, CDbl(row("CreditLimit")))
            Assert.Equal(40.0, CDbl(row("AccountBalance")))
        Next
        ' The former dependent is unlinked ("0"), set to account type 0 and given a zero balance.
        Dim old As DataRow = Assert.Single(store.Query("SELECT * FROM Customer WHERE AccountNumber = '" & former & "'").Rows)
        Assert.Equal("0", CStr(old(linkColumn)))
        Assert.Equal(0, CInt(old("AccountTypeID")))
        Assert.Equal(0.0, CDbl(old("AccountBalance")))
        ' Exactly one Type 2 receivable must exist. The seeded receivables have no Type set, so
        ' this one was added by the zeroing.
        Dim receivable As DataRow = Assert.Single(store.Query("SELECT * FROM AccountReceivable WHERE CustomerID = " & CStr(old("ID")) & " AND Type = 2").Rows)
        Assert.Equal(0.0, CDbl(receivable("OriginalAmount")))
        Assert.Equal(0.0, CDbl(receivable("Balance")))
        Dim history As DataRow = Assert.Single(store.Query("SELECT * FROM AccountReceivableHistory WHERE AccountReceivableID = " & CStr(receivable("ID"))).Rows)
        ' The 100 written off is 120 + 30 − 50.
        Assert.Equal(100.0, CDbl(history("Amount")))
        Assert.Equal(historyType, CInt(history("HistoryType")))
        Assert.Equal(11, CInt(history("ReasonCodeID")))
        Assert.Equal("No longer dependent acct. Balances to zero.", history("Comment"))
        ' 150 − (50 + 100) = 0, since the added receivable has OriginalAmount 0 and adds nothing
        ' to the first sum.
        Assert.Equal(0.0, CDbl(store.Scalar("SELECT (SELECT SUM(OriginalAmount) FROM AccountReceivable WHERE CustomerID = " & CStr(old("ID")) & ") - " &
            "(SELECT SUM(Amount) FROM AccountReceivableHistory WHERE AccountReceivableID IN (SELECT ID FROM AccountReceivable WHERE CustomerID = " & CStr(old("ID")) & "))")))
    End Sub

    <Collection("RNA store")>
    Public Class OnRna
        Private ReadOnly store As RnaStore

        Public Sub New(ByVal store As RnaStore)
            Me.store = store
        End Sub

        <Fact>
        Public Sub SendCustInsertsTheCustomerThenUpdatesIt()
            ' Field 14 ("3100") is stored as the number 3100 in CustomNumber1.
            store.Handle(CustMessage("SendCust", 0, "3101", 14, "3100", 18, "y", 19, "N"))

            Dim customer As DataRow = Assert.Single(store.Query("SELECT * FROM Customer WHERE AccountNumber = '3101'").Rows)
            Assert.Equal("Lee", customer("LastName"))
            Assert.Equal(0, CInt(customer("AccountTypeID")))
            Assert.False(CBool(customer("TaxExempt")))
            Assert.Equal(3100.0, CDbl(customer("CustomNumber1")))
            Assert.Equal(750.0, CDbl(customer("CreditLimit")))

            ' Same account with a new last name and both flag fields set to Y. Assert.Single below
            ' shows the row is updated in place, not inserted again.
            store.Handle(CustMessage("SendCust", 0, "3101", 2, "Lane", 14, "3100", 18, "Y", 19, "Y"))

            customer = Assert.Single(store.Query("SELECT * FROM Customer WHERE AccountNumber = '3101'").Rows)
            Assert.Equal("Lane", customer("LastName"))
            Assert.Equal(1, CInt(customer("AccountTypeID")))
            Assert.True(CBool(customer("TaxExempt")))
        End Sub

        <Fact>
        Public Sub SendCustLinksListedDependentsAndZeroesTheOnesNoLongerListed()
            store.Execute("INSERT INTO Customer (AccountNumber, LastName) VALUES ('3202', 'Kid'); INSERT INTO Customer (AccountNumber, LastName) VALUES ('3203', 'Kid')")
            AddFormerDependent(store, "3204", "CustomNumber1", "3201")

            ' Field 20 lists the dependents. 3204 still links to 3201 but is not listed, so it is
            ' zeroed with history type 5.
            store.Handle(CustMessage("SendCust", 0, "3201", 20, "3202, 3203"))

            AssertDependents(store, "CustomNumber1", "3201", {"3202", "3203"}, "3204", 5)
        End Sub

        <Fact>
        Public Sub SendCutShortWritesNothingLogsAnErrorAndTheNextMessageIsHandled()
            ' The message stops after the balance field, so it is too short for SendCust.
            store.Handle("SendCust|3301|Ann|Lee|1 Main St| |Town|FL|33000|555-1111| |N|01/02/1970|750|40|")
            Assert.Equal(0, CInt(store.Scalar("SELECT COUNT(*) FROM Customer WHERE AccountNumber = '3301'")))
            Assert.Contains(store.EventLog(), Function(e) e.Item1 = EventLogEntryType.Error AndAlso e.Item2.StartsWith("ERROR! HandleSendCust"))

            ' A full message right after shows the failure did not stop the service from handling
            ' the next one.
            store.Handle(CustMessage("SendCust", 0, "3302"))
            Assert.Equal(1, CInt(store.Scalar("SELECT COUNT(*) FROM Customer WHERE AccountNumber = '3302'")))
        End Sub
    End Class

    <Collection("FHCP store")>
    Public Class OnFhcp
        Private ReadOnly store As FhcpStore

        Public Sub New(ByVal store As FhcpStore)
            Me.store = store
        End Sub

        <Fact>
        Public Sub UpdateARTakesTheAccountTypeFromFieldTenAndLinksThroughCustomText5()
            store.Execute("INSERT INTO Customer (AccountNumber, LastName) VALUES ('3402', 'Kid'); INSERT INTO Customer (AccountNumber, LastName) VALUES ('3403', 'Kid')")
            AddFormerDependent(store, "3404", "CustomText5", "3401")

            ' Field 19 is "N", yet the master below gets account type 1, which the test name ties
            ' to field 10.
            store.Handle(CustMessage("UpdateAR", 0, "3401", 14, "3400", 19, "N", 20, "3402, 3403"))

            Dim master As DataRow = Assert.Single(store.Query("SELECT * FROM Customer WHERE AccountNumber = '3401'").Rows)
            Assert.Equal(1, CInt(master("AccountTypeID")))
            Assert.Equal("3400", master("CustomText5"))
            AssertDependents(store, "CustomText5", "3401", {"3402", "3403"}, "3404", 0)

            ' Account 3405 does not exist yet. A blank field 11 is expected to land in CustomDate1
            ' as 1/1/1900.
            store.Handle(CustMessage("UpdateAR", 0, "3405", 11, " "))
            Assert.Equal(#1/1/1900#, CDate(store.Scalar("SELECT CustomDate1 FROM Customer WHERE AccountNumber = '3405'")))
        End Sub
    End Class

End Class
