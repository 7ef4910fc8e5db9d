''' <summary>SendCharge and ChangeAccountNumber on the database.</summary>
Public Class AccountTests

    ''' <summary>
    ''' Joins each receivable of the customer with this account number to its history rows, so a
    ''' receivable with two history rows appears twice. Rows are ordered by receivable ID, so row 0
    ''' is the earliest posted. An unknown account gives an empty table, because the subquery yields
    ''' no ID and the equality then matches nothing.
    ''' </summary>
    Private Shared Function ReceivablesOf(ByVal store As ServiceHost, ByVal account As String) As DataTable
        Return store.Query("SELECT r.ID, r.OriginalAmount, r.Balance, r.Type, r.Date, h.HistoryType, h.Comment, h.BatchNumber, h.Amount " &
                           "FROM AccountReceivable r JOIN AccountReceivableHistory h ON h.AccountReceivableID = r.ID " &
                           "WHERE r.CustomerID = (SELECT ID FROM Customer WHERE AccountNumber = '" & account & "') ORDER BY r.ID")
    End Function

    ''' <summary>
    ''' Seeds one row carrying the account in each table that ChangeAccountNumber is checked
    ''' against. It adds two archive rows: one where the account is a whole pipe-delimited field
    ''' ('A|5001|B') and one where it is only a prefix ('A|50019|B'). Renaming 5001 to 5101 must
    ''' turn the first into 'A|5101|B' and leave the second alone.
    ''' </summary>
    Friend Shared Sub AddHistory(ByVal store As ServiceHost, ByVal account As String)
        store.Execute(String.Format("INSERT INTO NLTransaction (SubAcct, Account) VALUES ('{0}', '{0}'); " &
            "INSERT INTO NLSSTxnArchive (txn_text) VALUES ('A|{0}|B'); INSERT INTO NLSSTxnArchive (txn_text) VALUES ('A|{0}9|B'); " &
            "INSERT INTO NLSSSigCap (TxnRefNumber, CustAcct) VALUES ('T{0}', '{0}'); INSERT INTO NLSSFeedback (Acct_nbr) VALUES ('{0}'); " &
            "INSERT INTO NLSubAccount (MasterCustomer) VALUES ('{0}')", account))
    End Sub

    ''' <summary>
    ''' xUnit injects the collection fixture into the constructor, and one instance serves the whole
    ''' "RNA store" collection. Rows written by one test stay in the database for the next, so each
    ''' test works on account numbers no other test in the collection uses.
    ''' </summary>
    <Collection("RNA store")>
    Public Class OnRna
        Private ReadOnly store As RnaStore

        Public Sub New(ByVal store As RnaStore)
            Me.store = store
        End Sub

        <Fact>
        Public Sub SendChargeToTheMasterAlonePostsOneReceivableWithTheLatestBatch()
            ' The first charge is handled before any Batch row exists, and the test expects it to
            ' be posted with batch number 0.
            store.Execute("INSERT INTO Customer (AccountNumber, LastName, StoreID) VALUES ('4001', 'Payer', 0)")
            ' The fields are the message name, account, charge type, amount, date, comment and
            ' sub-account list. The sub-account field is empty here, so only the master account is
            ' charged.
            store.Handle("SendCharge|4001|PAYMENT|20.00|12/15/2026 10:30:00|Payment on account|")
            ' Batch 3 is inserted after batch 9, so the expected 9 shows that the highest batch
            ' number is taken, not the most recently inserted row.
            store.Execute("INSERT INTO Batch (BatchNumber) VALUES (9); INSERT INTO Batch (BatchNumber) VALUES (3)")
            store.Handle("SendCharge|4001|PAYMENT|15.00|12/16/2026 08:00:00|Second payment|")

            Dim rows As DataTable = ReceivablesOf(store, "4001")
            ' Two joined rows means one receivable per charge, each with exactly one history row.
            Assert.Equal(2, rows.Rows.Count)
            Dim first As DataRow = rows.Rows(0)
            Assert.Equal(20.0, CDbl(first("OriginalAmount")))
            Assert.Equal(20.0, CDbl(first("Balance")))
            Assert.Equal(2, CInt(first("Type")))
            ' The message date is read month first: 12/15 is December 15.
            Assert.Equal(#12/15/2026 10:30:00 AM#, CDate(first("Date")))
            Assert.Equal(5, CInt(first("HistoryType")))
            Assert.Equal("Payment on account", first("Comment"))
            Assert.Equal(0, CInt(first("BatchNumber")))
            Assert.Equal(9, CInt(rows.Rows(1)("BatchNumber")))
        End Sub

        <Fact>
        Public Sub SendChargeWithSubAccountsPostsTheFirstAmountToEachKnownAccount()
            ' Master 4101 and sub-accounts 4102 and 4103 exist; 4999, which appears in the list,
            ' has no Customer row.
            store.Execute("INSERT INTO Customer (AccountNumber, LastName, StoreID) VALUES ('4101', 'Master', 0); " &
                          "INSERT INTO Customer (AccountNumber, LastName, StoreID) VALUES ('4102', 'Sub', 0); INSERT INTO Customer (AccountNumber, LastName, StoreID) VALUES ('4103', 'Sub', 0)")
            ' From the amount "20.00+5.00", only the part before '+' is expected to be posted, so
            ' each account gets 20. The list "4102, 4999, 4103" is comma-and-space separated.
            store.Handle("SendCharge|4101|CHARGE|20.00+5.00|12/15/2026 11:00:00|Charge|4102, 4999, 4103|")

            For Each account As String In {"4102", "4103"}
                ' Assert.Single proves that each known sub-account got exactly one receivable with
                ' one history row.
                Assert.Equal(20.0, CDbl(Assert.Single(ReceivablesOf(store, account).Rows)("Amount")))
            Next
            ' When sub-accounts are listed, the master itself receives nothing.
            Assert.Equal(0, ReceivablesOf(store, "4101").Rows.Count)
        End Sub

        <Fact>
        Public Sub ChangeAccountNumberRenamesTheCustomerAndMovesItsHistory()
            ' No City is inserted, so the "Town" checked below can only come from the customer
            ' fields of the ChangeAccountNumber message.
            store.Execute("INSERT INTO Customer (AccountNumber, LastName) VALUES ('5001', 'Lee')")
            AddHistory(store, "5001")

            ' Field 0 holds the old account 5001 and field 21 the new one, 5101. Field 14 holds
            ' 5000, which lands in CustomNumber1 and in the fill's Account column.
            store.Handle(CustMessage("ChangeAccountNumber", 0, "5001", 2, "Lane", 14, "5000", 20, "R9", 21, "5101"))

            Assert.Equal(0, CInt(store.Scalar("SELECT COUNT(*) FROM Customer WHERE AccountNumber = '5001'")))
            Dim customer As DataRow = Assert.Single(store.Query("SELECT * FROM Customer WHERE AccountNumber = '5101'").Rows)
            Assert.Equal("Lane", customer("LastName"))
            Assert.Equal("Town", customer("City"))
            Assert.Equal(5000.0, CDbl(customer("CustomNumber1")))
            ' AddHistory set both SubAcct and Account to 5001. After the rename SubAcct is 5101
            ' but Account is 5000, the master number from field 14.
            Dim fill As DataRow = Assert.Single(store.Query("SELECT * FROM NLTransaction WHERE SubAcct = '5101'").Rows)
            Assert.Equal("5000", fill("Account"))
            ' The LIKE patterns catch both rewritten and untouched archive rows. The ordered
            ' result proves that only the whole-field match was renamed.
            Assert.Equal(New Object() {"A|50019|B", "A|5101|B"}, store.Query("SELECT txn_text FROM NLSSTxnArchive WHERE txn_text LIKE '%|510%' OR txn_text LIKE '%|500%' ORDER BY txn_text").Rows.Cast(Of DataRow)().Select(Function(r) r(0)).ToArray())
            Assert.Equal(1, CInt(store.Scalar("SELECT COUNT(*) FROM NLSSSigCap WHERE CustAcct = '5101'")))
            Assert.Equal(1, CInt(store.Scalar("SELECT COUNT(*) FROM NLSSFeedback WHERE Acct_nbr = '5101'")))
            Assert.Equal(1, CInt(store.Scalar("SELECT COUNT(*) FROM NLSubAccount WHERE MasterCustomer = '5101'")))
        End Sub

        <Fact>
        Public Sub ChangeToATakenNumberDisablesTheTakenAccountOnceThenRenames()
            ' 5302 is already taken by an account with type 1 and a credit limit of 500. Renaming
            ' 5301 onto it must first disable that account.
            store.Execute("INSERT INTO Customer (AccountNumber, LastName, AccountTypeID, CreditLimit) VALUES ('5302', 'Smith', 1, 500); " &
                          "INSERT INTO Customer (AccountNumber, LastName) VALUES ('5301', 'Lee')")

            store.Handle(CustMessage("ChangeAccountNumber", 0, "5301", 21, "5302"))

            Dim taken As DataRow = Assert.Single(store.Query("SELECT * FROM Customer WHERE AccountNumber = '5302' AND LastName LIKE 'Disabled%'").Rows)
            Assert.Equal("Disabled_Smith", taken("LastName"))
            Assert.Equal(0, CInt(taken("AccountTypeID")))
            Assert.Equal(0.0, CDbl(taken("CreditLimit")))
            ' Two rows now share 5302: the disabled Smith and the renamed Lee.
            Assert.Equal(2, CInt(store.Scalar("SELECT COUNT(*) FROM Customer WHERE AccountNumber = '5302'")))
            Assert.Equal(0, CInt(store.Scalar("SELECT COUNT(*) FROM Customer WHERE AccountNumber = '5301'")))

            ' The same message again must not prefix the already disabled row a second time; the
            ' count check below catches a 'Disabled_Disabled' name.
            store.Handle(CustMessage("ChangeAccountNumber", 0, "5301", 21, "5302"))
            Assert.Equal(1, CInt(store.Scalar("SELECT COUNT(*) FROM Customer WHERE LastName = 'Disabled_Smith'")))
            Assert.Equal(0, CInt(store.Scalar("SELECT COUNT(*) FROM Customer WHERE LastName LIKE 'Disabled_Disabled%'")))
        End Sub
    End Class

    ''' <summary>
    ''' The "FHCP store" collection shares one FhcpStore instance across its test classes, the same
    ''' way as the RNA collection.
    ''' </summary>
    <Collection("FHCP store")>
    Public Class OnFhcp
        Private ReadOnly store As FhcpStore

        Public Sub New(ByVal store As FhcpStore)
            Me.store = store
        End Sub

        <Fact>
        Public Sub ChangeToATakenNumberChangesNothingForAPartnerOtherThanRna()
            store.Execute("INSERT INTO Customer (AccountNumber, LastName) VALUES ('5202', 'Smith'); INSERT INTO Customer (AccountNumber, LastName) VALUES ('5201', 'Lee')")
            AddHistory(store, "5201")

            ' On FHCP a taken target number leaves both customers and all seeded history under
            ' their old numbers.
            store.Handle(CustMessage("ChangeAccountNumber", 0, "5201", 21, "5202"))

            Assert.Equal("Lee", store.Scalar("SELECT LastName FROM Customer WHERE AccountNumber = '5201'"))
            Assert.Equal("Smith", store.Scalar("SELECT LastName FROM Customer WHERE AccountNumber = '5202'"))
            Assert.Equal(1, CInt(store.Scalar("SELECT COUNT(*) FROM NLTransaction WHERE SubAcct = '5201'")))
            Assert.Equal(1, CInt(store.Scalar("SELECT COUNT(*) FROM NLSubAccount WHERE MasterCustomer = '5201'")))
        End Sub
    End Class

End Class

''' <summary>A history table that fails to update during a ChangeAccountNumber.</summary>
Public Class ChangeAccountNumberHistoryTests

    <Fact>
    Public Sub AFailingHistoryTableRollsBackAloneAndTheOthersStillMove()
        ' A host of its own with only the sample settings, so dropping a table cannot affect the
        ' shared collection stores.
        Using store As New ServiceHost(New Dictionary(Of String, String))
            store.Execute("INSERT INTO Customer (AccountNumber, LastName) VALUES ('5401', 'Lee')")
            ' The history rows must be seeded before the archive table is dropped, because
            ' AddHistory inserts into that table.
            AccountTests.AddHistory(store, "5401")
            store.Execute("DROP TABLE NLSSTxnArchive")

            ' The update of the missing NLSSTxnArchive table fails. The four assertions below show
            ' that this failure does not undo the renames in the other tables.
            store.Handle(CustMessage("ChangeAccountNumber", 0, "5401", 21, "5501"))

            Assert.Equal(1, CInt(store.Scalar("SELECT COUNT(*) FROM NLTransaction WHERE SubAcct = '5501'")))
            Assert.Equal(1, CInt(store.Scalar("SELECT COUNT(*) FROM NLSSSigCap WHERE CustAcct = '5501'")))
            Assert.Equal(1, CInt(store.Scalar("SELECT COUNT(*) FROM NLSSFeedback WHERE Acct_nbr = '5501'")))
            Assert.Equal(1, CInt(store.Scalar("SELECT COUNT(*) FROM NLSubAccount WHERE MasterCustomer = '5501'")))
            Assert.Contains(store.EventLog(), Function(e) e.Item2.StartsWith("ERROR! ChangeAccountNbrNLtables UPDATE [NLSSTxnArchive]"))
        End Using
    End Sub

End Class
