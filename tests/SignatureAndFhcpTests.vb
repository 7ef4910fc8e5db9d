Imports System.Drawing
Imports System.IO

''' <summary>RequestSig_R into NLSSSigCap, the signature image and NLSignature.</summary>
<Collection("RNA store")>
Public Class SignatureTests
    ''' <summary>
    ''' The collection fixture shares one store across these tests, so each test uses its own
    ''' transaction references to keep rows apart.
    ''' </summary>
    Private ReadOnly store As RnaStore

    Public Sub New(ByVal store As RnaStore)
        Me.store = store
    End Sub

    ''' <summary>
    ''' Reads the Status column of the NLSSSigCap row for one transaction reference.
    ''' </summary>
    Private Function StatusOf(ByVal reference As String) As Integer
        Return CInt(store.Scalar("SELECT Status FROM NLSSSigCap WHERE TxnRefNumber = '" & reference & "'"))
    End Function

    <Fact>
    Public Sub SuccessWithPointsRecordsTheStatusTheJpegAndTheSignature()
        ' Points are x,y pairs split by semicolons, with an empty segment between 200,10 and
        ' 20,48.
        Const points As String = "10,10;100,40;200,10;;20,48;300,48"
        store.Handle("RequestSig_R|TXN1|SUCCESS|" & points & "|")

        Assert.Equal(1, StatusOf("TXN1"))
        Dim file As String = Path.Combine(store.Folder, "signatures", "TXN1.jpg")
        Using image As New Bitmap(file)
            Assert.Equal(318, image.Width)
            Assert.Equal(55, image.Height)
            ' On the segment 10,10 to 100,40, x=55 gives y=10+30*45/90=25, so this pixel lies on
            ' the drawn line and must be dark.
            Assert.True(image.GetPixel(55, 25).GetBrightness() < 0.5F)
            Assert.True(image.GetPixel(160, 48).GetBrightness() < 0.5F)
            ' No segment passes near (300,20), so this pixel must stay close to white.
            Assert.True(image.GetPixel(300, 20).GetBrightness() > 0.8F)
        End Using
        Dim signature As DataRow = Assert.Single(store.Query("SELECT * FROM NLSignature WHERE ReferenceID = 'TXN1'").Rows)
        Assert.Equal("SS Signature", signature("SigDescription"))
        Assert.Equal(points, signature("Signature"))
        ' SigImage holds the same bytes as the jpg written to the signatures folder.
        Assert.Equal(IO.File.ReadAllBytes(file), CType(signature("SigImage"), Byte()))
    End Sub

    <Fact>
    Public Sub ErrorOrCancelGivesStatusTwoAndAnyOtherStatusThree()
        ' TXN2 is sent twice, first SUCCESS and then ERROR, to check that the later status
        ' replaces the earlier one.
        store.Handle("RequestSig_R|TXN2|SUCCESS|10,10;20,20|")
        store.Handle("RequestSig_R|TXN2|ERROR|ERROR|")
        store.Handle("RequestSig_R|TXN3|CANCELLED|CANCEL|")
        store.Handle("RequestSig_R|TXN4|WAITING|0|")
        ' TXN5 has no points field, which shows that a missing field still gets a status.
        store.Handle("RequestSig_R|TXN5|WAITING|")

        Assert.Equal(2, StatusOf("TXN2"))
        ' Exactly one NLSSSigCap row and one NLSignature row remain after both TXN2 messages, so
        ' the ERROR updates the existing status row and leaves the earlier signature in place.
        Assert.Equal(1, CInt(store.Scalar("SELECT COUNT(*) FROM NLSSSigCap WHERE TxnRefNumber = 'TXN2'")))
        Assert.Equal(1, CInt(store.Scalar("SELECT COUNT(*) FROM NLSignature WHERE ReferenceID = 'TXN2'")))
        Assert.Equal(2, StatusOf("TXN3"))
        ' ERROR and CANCELLED map to status 2, and any other status, such as WAITING, maps to 3.
        Assert.Equal(3, StatusOf("TXN4"))
        Assert.Equal(3, StatusOf("TXN5"))
    End Sub

    <Fact>
    Public Sub AReferenceOutsideTheSignatureFolderWritesNoFileAndNoSignature()
        store.Handle("RequestSig_R|../x|SUCCESS|10,10;20,20|")

        Assert.False(File.Exists(Path.Combine(store.Folder, "x.jpg")))
        Assert.Equal(0, CInt(store.Scalar("SELECT COUNT(*) FROM NLSignature WHERE ReferenceID = '../x'")))
        Assert.Contains(store.EventLog(), Function(e) e.Item2.Contains("outside the signature folder"))
    End Sub

End Class

''' <summary>The copay department of a SendRx for partner FHCP, and its customer and quantity rules.</summary>
<Collection("FHCP store")>
Public Class FhcpSendRxTests
    ''' <summary>
    ''' All tests here share one FHCP store through the collection fixture.
    ''' </summary>
    Private ReadOnly store As FhcpStore

    Public Sub New(ByVal store As FhcpStore)
        Me.store = store
    End Sub

    <Fact>
    Public Sub RxNumberPrefixPicksTheCopayDepartmentAndItsCategory()
        ' Field 0 holds the Rx number; by the expected rows, prefix 02 gives department and
        ' category 3, prefix 10 gives 4, and prefix 55 gives 2.
        store.Handle(RxMessage("SendRx", 0, "0270001", 8, "7001001", 9, "7001"))
        store.Handle(RxMessage("SendRx", 0, "1070002", 8, "7002002", 9, "7002"))
        store.Handle(RxMessage("SendRx", 0, "5570003", 8, "7003003", 9, "7003"))

        For Each expected As Object() In {New Object() {"70010012", 3, 3}, New Object() {"70020029", 4, 4}, New Object() {"70030036", 2, 2}}
            ' The expected lookup codes are the field 8 value followed by one more digit.
            Dim item As DataRow = Assert.Single(store.Query("SELECT * FROM Item WHERE ItemLookupCode = '" & CStr(expected(0)) & "'").Rows)
            Assert.Equal(expected(1), CInt(item("DepartmentID")))
            Assert.Equal(expected(2), CInt(item("CategoryID")))
        Next
    End Sub

    <Fact>
    Public Sub NewCustomerKeepsPhPassInCustomText5AndAnItemAtQuantityZeroStaysThere()
        ' Field 23 carries the value that must land in CustomText5 of the new customer.
        store.Handle(RxMessage("SendRx", 0, "5570004", 8, "7004004", 9, "7004", 23, "P77"))
        Dim customer As DataRow = Assert.Single(store.Query("SELECT * FROM Customer WHERE AccountNumber = '7004'").Rows)
        Assert.Equal("P77", customer("CustomText5"))
        Assert.Equal(0.0, CDbl(customer("CustomNumber1")))

        ' LIKE is used because the stored lookup code has a trailing digit after the field 8
        ' value.
        store.Execute("UPDATE Item SET Quantity = 0 WHERE ItemLookupCode LIKE '7004004%'")
        ' Field 1 is set to 1 on this resend, and the asserted Quantity shows the zeroed item is
        ' not raised by it.
        store.Handle(RxMessage("SendRx", 0, "5570004", 1, "1", 8, "7004004", 9, "7004", 23, "P77"))
        Assert.Equal(0.0, CDbl(store.Scalar("SELECT Quantity FROM Item WHERE ItemLookupCode LIKE '7004004%'")))
    End Sub

End Class
