''' <summary>SendRx and DeleteRx written into the store database.</summary>
<Collection("RNA store")>
Public Class SendRxTests
    Private ReadOnly store As RnaStore

    Public Sub New(ByVal store As RnaStore)
        Me.store = store
    End Sub

    <Fact>
    Public Sub SendRxAddsItemFillAndCustomerThenUpdatesThemForTheSameLookupCode()
        ' The default message has fill code 5001001 in field 8 and customer 2001 in field 9. With
        ' AddCheckDigit on, the item lookup code is field 8 with one more digit, 50010016.
        store.Handle(RxMessage("SendRx"))

        Dim item As DataRow = Assert.Single(store.Query("SELECT * FROM Item WHERE ItemLookupCode = '50010016'").Rows)
        ' The description is built from the Rx number and the refill number in field 1; the second
        ' message sets field 1 to 1 and gets "-1".
        Assert.Equal("Prescription #500100-0", item("Description"))
        Assert.Equal(10.0, CDbl(item("Price")))
        ' Department 2 and category 3 come from the Rx category this database holds.
        ' SendRxWithoutCheckDigitTests shows both falling back to 1 when no such category exists.
        Assert.Equal(2, CInt(item("DepartmentID")))
        Assert.Equal(3, CInt(item("CategoryID")))
        Dim fill As DataRow = Assert.Single(store.Query("SELECT * FROM NLTransaction WHERE ItemLookupCode = '5001001'").Rows)
        Assert.Equal("500100", fill("RxNumber"))
        Assert.Equal("2001", fill("SubAcct"))
        Assert.False(String.IsNullOrWhiteSpace(CStr(fill("NDC"))))
        Assert.DoesNotContain("00093", CStr(fill("NDC")))
        Dim customer As DataRow = Assert.Single(store.Query("SELECT * FROM Customer WHERE AccountNumber = '2001'").Rows)
        Assert.Equal("John", customer("FirstName"))
        Assert.Equal(1, CInt(customer("AccountTypeID")))

        ' Same fill code, so the item, fill and customer are each updated rather than duplicated,
        ' as the Assert.Single calls below require.
        store.Handle(RxMessage("SendRx", 1, "1", 7, "12.50", 11, "Dow"))

        item = Assert.Single(store.Query("SELECT * FROM Item WHERE ItemLookupCode = '50010016'").Rows)
        Assert.Equal("Prescription #500100-1", item("Description"))
        Assert.Equal(12.5, CDbl(item("Price")))
        Assert.Equal("1", Assert.Single(store.Query("SELECT * FROM NLTransaction WHERE ItemLookupCode = '5001001'").Rows)("RefillNumber"))
        Assert.Equal("Dow", Assert.Single(store.Query("SELECT * FROM Customer WHERE AccountNumber = '2001'").Rows)("LastName"))
    End Sub

    <Fact>
    Public Sub DeleteRxMakesTheItemInactiveAndUpsertsTheCustomer()
        ' Only 500200 gets a SendRx first. 500300 goes straight to DeleteRx and still has its
        ' customer 2003 created.
        store.Handle(RxMessage("SendRx", 0, "500200", 8, "5002002", 9, "2002"))
        store.Handle(RxMessage("DeleteRx", 0, "500200", 8, "5002002", 9, "2002", 11, "Gone"))
        store.Handle(RxMessage("DeleteRx", 0, "500300", 8, "5003003", 9, "2003"))

        ' The lookup code 50020023 is fill code 5002002 plus its check digit.
        Assert.True(CBool(store.Scalar("SELECT Inactive FROM Item WHERE ItemLookupCode = '50020023'")))
        Assert.Equal("Gone", Assert.Single(store.Query("SELECT * FROM Customer WHERE AccountNumber = '2002'").Rows)("LastName"))
        Assert.Equal(1, CInt(store.Scalar("SELECT COUNT(*) FROM Customer WHERE AccountNumber = '2003'")))
    End Sub

End Class

''' <summary>SendRx with AddCheckDigit false and no Rx category in the database.</summary>
Public Class SendRxWithoutCheckDigitTests

    <Fact>
    Public Sub LookupCodeIsFieldEightAloneAndDepartmentAndCategoryDefaultToOne()
        ' A new host starts from the schema alone, so no Rx category exists and the check digit is
        ' turned off.
        Using store As New ServiceHost(New Dictionary(Of String, String) From {{"AddCheckDigit", "false"}})
            store.Handle(RxMessage("SendRx"))

            Dim item As DataRow = Assert.Single(store.Query("SELECT * FROM Item").Rows)
            Assert.Equal("5001001", item("ItemLookupCode"))
            Assert.Equal(1, CInt(item("DepartmentID")))
            Assert.Equal(1, CInt(item("CategoryID")))
        End Using
    End Sub

End Class

''' <summary>A statement that fails in the database undoes the SendRx transaction.</summary>
Public Class SendRxRollbackTests

    <Fact>
    Public Sub AFailingFillRollsBackTheItemAndIsLogged()
        Using store As New ServiceHost(New Dictionary(Of String, String))
            ' Without the fill table, the statement after the item insert fails. The count of 0
            ' proves the item insert was rolled back with it.
            store.Execute("DROP TABLE NLTransaction")
            store.Handle(RxMessage("SendRx"))

            Assert.Equal(0, CInt(store.Scalar("SELECT COUNT(*) FROM Item")))
            Assert.Contains(store.EventLog(), Function(e) e.Item1 = EventLogEntryType.Error AndAlso e.Item2.StartsWith("ERROR! HandleSendRx - in connection"))
        End Using
    End Sub

End Class
