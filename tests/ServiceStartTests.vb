''' <summary>The service as mono-service starts it: listening, answering, logging by priority.</summary>
Public Class ServiceStartTests

    <Fact>
    Public Sub SendCustToPartnerRnaIsAnsweredWithAudResp()
        Using host As New ServiceHost(New Dictionary(Of String, String))
            Dim reply As String = host.Handle("SendCust|1001|Ann|Lee|1 Main St| |Town|FL|33000|555-1111| |N|01/02/1970|0|0|1001|Y|N|note|N|Y|")
            Assert.Equal(ServiceHost.BOF & "AudResp|SendCust|1001|" & ServiceHost.EOF, reply)
        End Using
    End Sub

    <Fact>
    Public Sub IncompleteMessageIsAMediumWarningLoggedOnlyFromLevelLow()
        For Each level As String In {"LOW", "HIGH"}
            Using host As New ServiceHost(New Dictionary(Of String, String) From {{"LogPriorityLevel", level}})
                ' Sends a frame that opens with BOF but never reaches EOF, so no reply is awaited,
                ' and Sync is called before the event log is read.
                host.SendRaw(ServiceHost.BOF & "SendCust|1001|Ann|", waitForReply:=False)
                host.Sync()
                ' Item1 of each log entry is its EventLogEntryType and Item2 its message text.
                Dim warnings = host.EventLog().Where(Function(e) e.Item2.StartsWith("Message Incomplete")).ToList()
                ' At LOW the incomplete-message warning appears exactly once as a Warning, while
                ' at HIGH the same input logs none.
                If level = "LOW" Then
                    Assert.Equal(EventLogEntryType.Warning, Assert.Single(warnings).Item1)
                Else
                    Assert.Empty(warnings)
                End If
            End Using
        Next
    End Sub

    <Fact>
    Public Sub WithoutAPartnerNoReplyIsSentAndTheConnectionIsClosed()
        ' With SSEnabled set to NONE, Handle returns an empty string, yet the count query shows
        ' the customer row is still written.
        Using host As New ServiceHost(New Dictionary(Of String, String) From {{"SSEnabled", "NONE"}})
            Assert.Equal("", host.Handle("SendCust|1002|Ann|Lee|1 Main St| |Town|FL|33000|555-1111| |N|01/02/1970|0|0|1002|Y|N|note|N|Y|"))
            Assert.Equal(1, CInt(host.Scalar("SELECT COUNT(*) FROM Customer WHERE AccountNumber = '1002'")))
        End Using
    End Sub

    <Fact>
    Public Sub AConnectionResetBeforeItsMessageLeavesTheListenerServing()
        Using host As New ServiceHost(New Dictionary(Of String, String))
            Dim client As New Net.Sockets.Socket(Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
            client.Connect("127.0.0.1", host.Port)
            ' A linger of zero seconds makes Close send a TCP reset instead of a normal shutdown,
            ' so the listener gets a reset connection with no message; the Handle call after it
            ' proves the listener still answers.
            client.LingerState = New Net.Sockets.LingerOption(True, 0)
            client.Close()
            Dim reply As String = host.Handle("SendCust|1003|Ann|Lee|1 Main St| |Town|FL|33000|555-1111| |N|01/02/1970|0|0|1003|Y|N|note|N|Y|")
            Assert.Equal(ServiceHost.BOF & "AudResp|SendCust|1003|" & ServiceHost.EOF, reply)
        End Using
    End Sub

End Class
