''' <summary>The service on the database, partner RNA, with an "Rx" category in department 2.</summary>
Public Class RnaStore
    Inherits ServiceHost

    Public Sub New()
        MyBase.New(New Dictionary(Of String, String),
                   "INSERT INTO Department (Name) VALUES ('Front'); INSERT INTO Department (Name) VALUES ('Pharmacy'); " &
                   "INSERT INTO Category (DepartmentID, Name) VALUES (1, 'Misc'); INSERT INTO Category (DepartmentID, Name) VALUES (1, 'Other'); " &
                   "INSERT INTO Category (DepartmentID, Name) VALUES (2, 'Rx')")
    End Sub
End Class

''' <summary>The service on the database, partner FHCP, with the three copay departments.</summary>
Public Class FhcpStore
    Inherits ServiceHost

    Public Sub New()
        MyBase.New(New Dictionary(Of String, String) From {{"SSEnabled", "FHCP"}},
                   "INSERT INTO Department (Name) VALUES ('Front'); INSERT INTO Department (Name) VALUES ('Prescription Copay'); " &
                   "INSERT INTO Department (Name) VALUES ('Prescription Copay Mail Order'); INSERT INTO Department (Name) VALUES ('Prescription Copay Centr Fill'); " &
                   "INSERT INTO Category (DepartmentID, Name) VALUES (1, 'Misc'); INSERT INTO Category (DepartmentID, Name) VALUES (2, 'Copay'); " &
                   "INSERT INTO Category (DepartmentID, Name) VALUES (3, 'Mail'); INSERT INTO Category (DepartmentID, Name) VALUES (4, 'Central')")
    End Sub
End Class

<CollectionDefinition("RNA store")>
Public Class RnaStoreCollection
    Implements ICollectionFixture(Of RnaStore)
End Class

<CollectionDefinition("FHCP store")>
Public Class FhcpStoreCollection
    Implements ICollectionFixture(Of FhcpStore)
End Class

''' <summary>Messages in the layouts of ../shared/MESSAGES.md, built from sample fields.</summary>
Public Module Messages

    ''' <summary>A SendRx or DeleteRx; changes are pairs of field index and text.</summary>
    Public Function RxMessage(ByVal keyword As String, ParamArray changes As Object()) As String
        Dim fields As New List(Of String) From {"500100", "0", " ", "12/01/2026", "00093-1111-22", "30", "45.00", "10.00", "5001001",
            "2001", "John", "Doe", "1 Main St", " ", "Town", "FL", "33000", "555-1111", " ", "Y", "12/31/2026", "500", "20", "R1", "Y", "N"}
        Return Build(keyword, fields, changes)
    End Function

    ''' <summary>A SendCust, UpdateAR or ChangeAccountNumber; changes are pairs of field index and text.</summary>
    Public Function CustMessage(ByVal keyword As String, ParamArray changes As Object()) As String
        Dim fields As New List(Of String) From {"3001", "Ann", "Lee", "1 Main St", "Apt 2", "Town", "FL", "33000", "555-1111", "555-2222",
            "Y", "01/02/1970", "750", "40", "3000", "Y", "N", "note", "N", "Y"}
        Return Build(keyword, fields, changes)
    End Function

    Private Function Build(ByVal keyword As String, ByVal fields As List(Of String), ByVal changes As Object()) As String
        For i As Integer = 0 To changes.Length - 1 Step 2
            Dim index As Integer = CInt(changes(i))
            While fields.Count <= index
                fields.Add(" ")
            End While
            fields(index) = CStr(changes(i + 1))
        Next
        Return keyword & "|" & String.Join("|", fields) & "|"
    End Function

End Module
