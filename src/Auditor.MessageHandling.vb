' Handles framed text messages that arrive in the class-level commBuffer. HandleData checks that
' the buffer holds both the BOF and EOF markers, sends it to one handler chosen by a keyword, and
' then clears the buffer. Each handler cuts its own payload out of commBuffer and splits it on
' "|". Account charges go either to a web service or into AccountReceivable rows in one SQL
' transaction; signature results update a status row and can save a JPEG drawn from the point
' list. The lookup routines set the shared m_DeptID and m_CatID, and every routine logs its errors
' through mylogger instead of throwing them.
Imports System.IO
Imports System.Net
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Drawing
Imports AuditorNET.FuelToolsNET.Logger
Imports System.Web
Imports AuditorNET.AuditorWS

Partial Public Class Auditor
    Inherits System.ServiceProcess.ServiceBase

#Region "Message Handling Functions"
    ''' <summary>
    ''' Parses a SendCharge payload laid out as account|type|amount|date|description, with an
    ''' optional sixth field of comma-separated sub-accounts. It then either submits the payload to
    ''' the web service or writes receivable rows. Every exception is logged and swallowed, so the
    ''' caller never sees a failure.
    ''' </summary>
    Private Sub HandleUpdateAccount()

        Dim tempStrings() As String
        Dim amount As Double
        Dim subAmount As Double
        Dim txnDate As Date
        Dim StoreID As Double
        Dim CashierID As Double
        Dim batchNumber As Double
        Dim customerID As Double
        Dim arID As Double
        Dim payDesc As String
        Dim nTransType As Double = 0

        Try
            ' Splits at the EOF marker. The text after the first marker is read only when a
            ' SendCharge follows an earlier message; a single message is parsed from commBuffer
            ' below. Without a marker, index 1 does not exist and the outer Catch logs the message
            ' and drops it.
            tempStrings = Split(commBuffer, EOFMarker)

            If InStr(tempStrings(1), "SendCharge") <> 0 Then
                ' InStr returns the 1-based position p of "SendCharge", which is 10 characters
                ' long. Keeping Len - p - 10 characters from the right starts the text at position
                ' p + 11, so the keyword and the one separator after it are dropped.
                commBuffer = Microsoft.VisualBasic.Right(tempStrings(1), Len(tempStrings(1)) - InStr(tempStrings(1), "SendCharge") - 10)
            Else
                commBuffer = Microsoft.VisualBasic.Right(commBuffer, Len(commBuffer) - InStr(commBuffer, "SendCharge") - 10) ' CAPTURE AMOUNT AND ACCOUNT, AND MESSAGE
                ' If the EOF marker starts at position 20, Left keeps 18 characters, so the
                ' character at 19 is dropped along with the marker.
                commBuffer = Microsoft.VisualBasic.Left(commBuffer, InStr(commBuffer, EOFMarker) - 2) ' TAKE OUT REMAINING CHARACTERS THAT CAN EXIST BETWEEN EOF AND BOF
            End If

            ' Turns an empty field between two pipes into a single space, so the field positions
            ' used below stay fixed.
            tempStrings = Split(Replace(commBuffer, "||", "| |"), "|")

            ' StoreID is replaced only when the customer lookup finds a row. CashierID stays -99
            ' and is written into every history row.
            StoreID = 0
            batchNumber = 0
            CashierID = -99

            ' The comparison ignores case. A type other than the three listed leaves nTransType at
            ' 0, so the message is handled as a CHARGE.
            If UCase(tempStrings(1)) = "PAYMENT" Then
                nTransType = 2
            ElseIf UCase(tempStrings(1)) = "CHARGE" Then
                nTransType = 0
            ElseIf UCase(tempStrings(1)) = "CREDIT" Then
                nTransType = 5
            End If

            ' "12.50+3.00" gives amount 12.5 and subAmount 3. Non-numeric text throws
            ' InvalidCastException, so nothing is written or sent.
            If InStr(tempStrings(2), "+") <> 0 Then
                amount = Microsoft.VisualBasic.Left(tempStrings(2), InStr(tempStrings(2), "+") - 1)
                subAmount = Microsoft.VisualBasic.Right(tempStrings(2), Len(tempStrings(2)) - InStr(tempStrings(2), "+"))
            Else
                amount = tempStrings(2)
                subAmount = 0
            End If

            ' The first ten characters are the date part, character eleven is skipped, and the
            ' rest is the time. The joined text is converted to Date under the current culture,
            ' and a text that cannot be parsed throws into the outer Catch before anything is sent
            ' or written.
            txnDate = Microsoft.VisualBasic.Left(tempStrings(3), 10) & " " & Microsoft.VisualBasic.Right(tempStrings(3), (Len(tempStrings(3)) - 11))
            payDesc = tempStrings(4)

            mylogger.LogMessage(String.Format("HandleUpdateAccount"), Logger.msgPriority.Medium, EventLogEntryType.Information)
            mylogger.LogMessage(String.Format("HandleUpdateAccount Type: {0}", UCase(tempStrings(1))), Logger.msgPriority.Low, EventLogEntryType.Information)

            ' Only the value "CashierLive" goes to the web service; every other posSystem writes
            ' straight to the database below.
            If posSystem = "CashierLive" Then
                ' ServicePointManager is process-wide, so this forces TLS 1.2 on every later HTTP
                ' call in the service, not only this one.
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                Dim svc As New AuditorWS.Auditor
                svc.Url = m_WebServiceURL

                Dim charge As New SendCharge
                Dim rsp As New SendCharge_Response

                Try
                    With charge
                        .dPayDate = txnDate
                        .dPayDateSpecified = True
                        Select Case nTransType
                            Case 0
                                .oType = ChargeType.CHARGE
                            Case 2
                                .oType = ChargeType.PAYMENT
                            Case 5
                                .oType = ChargeType.CREDIT
                        End Select
                        .oTypeSpecified = True
                        ' Sends the raw amount text, so "20+5" reaches the service unsplit. This
                        ' differs from the database branch, which uses only the parsed amount.
                        .sAmount = tempStrings(2)
                        .sMasterAccount = tempStrings(0)
                        .sPayDescription = tempStrings(4)
                        ' String.Split on an empty sixth field still yields a one-element array
                        ' that holds an empty string.
                        If tempStrings.Length > 5 Then
                            .oSubAccounts = tempStrings(5).Split(","c)
                        End If
                    End With

                    ' A failure here is logged under the name HandleSendCharge and nothing is
                    ' written locally as a fallback.
                    rsp = svc.SubmitSendCharge(CInt(m_StoreID), True, m_StoreKey, charge)
                Catch ex As Exception
                    mylogger.LogMessage(String.Format("ERROR! HandleSendCharge - WS: {0}", ex.ToString()), Logger.msgPriority.High, EventLogEntryType.Error)
                End Try

            Else

                ' Every read and write below shares one transaction, so the AR and history rows
                ' for all accounts commit or roll back together.
                Dim conn As New SqlConnection(connString)
                Dim trans As SqlTransaction

                Try
                    conn.Open()
                    trans = conn.BeginTransaction

                    Try
                        Dim sqlStr As String = ""

                        mylogger.LogMessage(String.Format("HandleUpdateAccount: Get CUSTOMER info and BATCH info"), Logger.msgPriority.Low, EventLogEntryType.Information)
                        Using sqlComm As New SqlCommand
                            sqlStr = "SELECT * FROM Customer WHERE AccountNumber = @AccountNumber "

                            sqlComm.CommandText = sqlStr
                            sqlComm.Connection = conn
                            sqlComm.Transaction = trans

                            sqlComm.Parameters.AddWithValue("@AccountNumber", tempStrings(0))
                            Dim xRead As SqlDataReader = sqlComm.ExecuteReader()

                            ' The last matching row wins. When no customer has the master account
                            ' number, StoreID stays 0.
                            While xRead.Read
                                StoreID = xRead("StoreID")
                            End While

                            xRead.Close()
                            sqlStr = String.Empty
                        End Using

                        Using sqlComm As New SqlCommand
                            sqlStr = "SELECT MAX(BatchNumber) FROM [Batch] "

                            sqlComm.CommandText = sqlStr
                            sqlComm.Connection = conn
                            sqlComm.Transaction = trans

                            ' MAX covers the whole Batch table, not only the customer's store. An
                            ' empty table returns DBNull, which maps to batch 0.
                            Dim answer As Object = sqlComm.ExecuteScalar()
                            If Not IsDBNull(answer) Then
                                batchNumber = answer
                            Else
                                batchNumber = 0
                            End If

                            sqlStr = String.Empty
                        End Using

                        Dim AccountNumbers() As String

                        If tempStrings.Length > 5 Then
                            If tempStrings(5).Length > 0 Then
                                AccountNumbers = Split(tempStrings(5), ",")
                            End If
                        End If

                        ' AccountNumbers is Nothing when the sixth field is missing or empty, so
                        ' the master account becomes the only target.
                        If IsNothing(AccountNumbers) Then
                            ReDim AccountNumbers(0)
                            AccountNumbers(0) = tempStrings(0)
                        End If

                        ' Every listed account gets the same amount, the part before "+". For
                        ' "20+5" with sub-accounts "A1,A2", two rows of 20 each are written. Any
                        ' failure rolls all of them back together.
                        For i As Integer = 0 To AccountNumbers.Length - 1
                            customerID = 0

                            mylogger.LogMessage(String.Format("HandleUpdateAccount: Insert ACCOUNTRECEIVABLE"), Logger.msgPriority.Low, EventLogEntryType.Information)
                            Using sqlComm As New SqlCommand
                                sqlStr = "SELECT * FROM Customer WHERE AccountNumber = @AccountNumber "

                                sqlComm.CommandText = sqlStr
                                sqlComm.Connection = conn
                                sqlComm.Transaction = trans

                                ' The account number is trimmed, so "A1, A2" still matches A2.
                                sqlComm.Parameters.AddWithValue("@AccountNumber", Trim(AccountNumbers(i)))
                                Dim xRead As SqlDataReader = sqlComm.ExecuteReader()

                                While xRead.Read
                                    customerID = xRead("ID")
                                End While

                                xRead.Close()
                                sqlStr = String.Empty
                            End Using

                            ' An account with no matching customer is skipped silently. No row is
                            ' written and no error is raised, so the commit still goes ahead for
                            ' the other accounts.
                            If customerID <> 0 Then
                                Using sqlComm As New SqlCommand
                                    Dim sqlStr2 As String = ""

                                    sqlStr = "INSERT INTO [AccountReceivable] ([StoreID], [CustomerID], [Date], [DueDate], [OriginalAmount], [TransactionNumber], "
                                    sqlStr += "[Type], [Balance]) "
                                    sqlStr += "Values (@StoreID, @CustomerID, @Date, @DueDate, @OriginalAmount, @TransactionNumber, "
                                    sqlStr += "@Type, @Balance ) "

                                    sqlStr2 = "SELECT SCOPE_IDENTITY() as ARID"

                                    ' Both statements run as one batch on the same connection and
                                    ' transaction, so SCOPE_IDENTITY returns the ID of the AR row
                                    ' inserted just before it.
                                    sqlComm.CommandText = sqlStr & "; " & sqlStr2
                                    sqlComm.Connection = conn
                                    sqlComm.Transaction = trans

                                    With sqlComm.Parameters
                                        .Clear()

                                        .AddWithValue("@StoreID", StoreID)
                                        .AddWithValue("@CustomerID", customerID)
                                        .AddWithValue("@Date", txnDate)
                                        ' DueDate is passed as culture-formatted text with no time
                                        ' part, while Date keeps the full timestamp.
                                        .AddWithValue("@DueDate", txnDate.ToShortDateString)
                                        .AddWithValue("@OriginalAmount", amount)
                                        .AddWithValue("@TransactionNumber", 0)
                                        .AddWithValue("@Type", 2)           ' PAYMENT - Deduct from AR
                                        .AddWithValue("@Balance", amount)
                                    End With

                                    ' ExecuteScalar returns the identity value, which is stored in
                                    ' a Double and links the history row below to this AR row.
                                    arID = sqlComm.ExecuteScalar
                                    sqlStr = String.Empty
                                    sqlStr2 = String.Empty
                                End Using

                                mylogger.LogMessage(String.Format("HandleUpdateAccount: Insert ACCOUNTRECEIVABLEHISTORY"), Logger.msgPriority.Low, EventLogEntryType.Information)
                                Using sqlComm As New SqlCommand
                                    sqlStr = "INSERT INTO [AccountReceivableHistory] ([StoreID], [AccountReceivableID], [BatchNumber], [Amount], [PaymentID], [Comment], "
                                    sqlStr += "[CashierID], [Date], [HistoryType], [TransferArID], [ReasonCodeID], [RemoteStoreID], [RemotePaymentID]) "
                                    sqlStr += "Values (@StoreID, @AccountReceivableID, @BatchNumber, @Amount, @PaymentID, @Comment, "
                                    sqlStr += "@CashierID, @Date, @HistoryType, @TransferArID, @ReasonCodeID, @RemoteStoreID, @RemotePaymentID ) "

                                    sqlComm.CommandText = sqlStr
                                    sqlComm.Connection = conn
                                    sqlComm.Transaction = trans

                                    With sqlComm.Parameters
                                        .Clear()

                                        .AddWithValue("@StoreID", StoreID)
                                        .AddWithValue("@AccountReceivableID", arID)
                                        .AddWithValue("@BatchNumber", batchNumber)
                                        .AddWithValue("@Amount", amount)
                                        .AddWithValue("@PaymentID", 0)
                                        .AddWithValue("@Comment", payDesc)
                                        .AddWithValue("@CashierID", CashierID)

                                        .AddWithValue("@Date", txnDate)
                                        .AddWithValue("@HistoryType", 5)            ' STARTING BALANCE
                                        .AddWithValue("@TransferArID", 0)           ' NOT APPLICABLE
                                        .AddWithValue("@ReasonCodeID", 11)

                                        .AddWithValue("@RemoteStoreID", 0)          ' NOT APPLICABLE
                                        .AddWithValue("@RemotePaymentID", 0)        ' NOT APPLICABLE
                                    End With

                                    sqlComm.ExecuteNonQuery()
                                    sqlStr = String.Empty
                                End Using

                            End If

                        Next

                        ' The commit is reached only when every account in the loop has finished
                        ' without an exception.
                        trans.Commit()
                    Catch ex As Exception
                        ' The rollback undoes every row written for earlier accounts in the loop
                        ' as well.
                        trans.Rollback()
                        mylogger.LogMessage(String.Format("ERROR! HandleUpdateAccount - in connection: {0}", ex.ToString()), Logger.msgPriority.High, EventLogEntryType.Error)
                    End Try
                Finally
                    If (Not conn Is Nothing) Then
                        conn.Dispose()
                    End If
                End Try
            End If

        Catch ex As Exception
            mylogger.LogMessage(String.Format("ERROR! HandleUpdateAccount: {0}", ex.ToString()), Logger.msgPriority.High, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Parses a RequestSig_R payload laid out as reference|status|points. It records the status in
    ''' NLSSSigCap and, on success, stores the drawn signature in NLSignature.
    ''' </summary>
    Private Sub HandleSigRequest()
        Dim sqlStr As String
        Dim fields() As String
        Dim imageCapture As Byte()
        Dim intStatus As Integer
        Dim imagePath As String
        Const SigSuccess = 1
        Const SigError = 2
        Const SigInProgress = 3

        Try
            'Get the message sent (strip out extra info)
            commBuffer = Microsoft.VisualBasic.Right(commBuffer, Len(commBuffer) - InStr(commBuffer, "RequestSig_R") - 12)

            ' "RequestSig_R" has 12 characters, so the Right above drops the keyword and one
            ' separator. This Left then drops the character before the EOF marker and the marker
            ' itself.
            commBuffer = Microsoft.VisualBasic.Left(commBuffer, InStr(commBuffer, EOFMarker) - 2)
            fields = Split(Replace(commBuffer, "||", "| |"), "|")

            mylogger.LogMessage(String.Format("HandleSigRequest"), Logger.msgPriority.Medium, EventLogEntryType.Information)

            ' Get signature image if it exist
            If fields.Length > 2 Then
                ' fields(0) comes from the message, and Path.Combine returns it unchanged when it
                ' is rooted. The result is checked against m_SigPath before it goes to
                ' CoordToImage.
                imagePath = Path.Combine(m_SigPath, fields(0)) & ".jpg"
                If IsInsideFolder(m_SigPath, imagePath) Then
                    ' The JPEG file is written to disk here, before the status is known, so a
                    ' point list that reports an error or cancel still leaves a file behind.
                    imageCapture = CoordToImage(fields(2), imagePath, 318, 55)
                Else
                    mylogger.LogMessage(String.Format("HandleSigRequest: signature path is outside the signature folder: {0}", fields(0)), Logger.msgPriority.Medium, EventLogEntryType.Warning)
                End If
            End If

            Dim conn As New SqlConnection(connString)
            Dim trans As SqlTransaction

            Try
                ' The status is chosen below. Any "SUCCESS" prefix in field 1 wins first. An
                ' "ERROR" or "CANCEL" prefix in field 1, or else in field 2, gives SigError, and
                ' anything else gives SigInProgress. A message with fewer than two fields throws
                ' at fields(1) and is logged by the outer Catch.
                conn.Open()

                'get the status
                If fields(1).ToUpper.StartsWith("SUCCESS") Then
                    intStatus = SigSuccess
                ElseIf fields(1).ToUpper.StartsWith("ERROR") Then
                    intStatus = SigError
                ElseIf fields(1).ToUpper.StartsWith("CANCEL") Then
                    intStatus = SigError
                ElseIf fields.Length > 2 AndAlso fields(2).ToUpper.StartsWith("ERROR") Then
                    intStatus = SigError
                ElseIf fields.Length > 2 AndAlso fields(2).ToUpper.StartsWith("CANCEL") Then
                    intStatus = SigError
                Else
                    intStatus = SigInProgress
                End If

                ' The transaction begins only after the status is set, so it holds no lock while
                ' the fields are being checked.
                trans = conn.BeginTransaction

                Try
                    mylogger.LogMessage(String.Format("HandleSigRequest: UPDATE NLSSSigCap record with status " & intStatus), Logger.msgPriority.Low, EventLogEntryType.Information)
                    Using oComm As SqlCommand = New SqlCommand
                        With oComm
                            sqlStr = "UPDATE NLSSSigCap SET [Status] = @Status, [LastUpdated] = @Update WHERE TxnRefNumber = @TxnRefNumber "

                            .CommandText = sqlStr
                            .Connection = conn
                            .Transaction = trans

                            .Parameters.AddWithValue("@Status", intStatus)
                            .Parameters.AddWithValue("@Update", DateTime.Now)
                            .Parameters.AddWithValue("@TxnRefNumber", fields(0))

                            ' iUpdate1, iInsert1 and iUpdate2 are class-level fields, so their
                            ' counts stay set after this call returns.
                            iUpdate1 = .ExecuteNonQuery()
                            sqlStr = String.Empty
                        End With
                    End Using

                    ' With the update above, this acts as an upsert: the first message for a
                    ' reference inserts its row and later messages update it.
                    If iUpdate1 <= 0 Then
                        mylogger.LogMessage(String.Format("HandleSigRequest: INSERT NLSSSigCap record"), Logger.msgPriority.Low, EventLogEntryType.Information)
                        Using oComm2 As SqlCommand = New SqlCommand
                            With oComm2
                                sqlStr = "INSERT INTO NLSSSigCap ([TxnRefNumber],[Status],[LastUpdated]) VALUES (@TxnRefNumber, @Status, @Update) "

                                .CommandText = sqlStr
                                .Connection = conn
                                .Transaction = trans

                                .Parameters.AddWithValue("@TxnRefNumber", fields(0))
                                .Parameters.AddWithValue("@Status", intStatus)
                                .Parameters.AddWithValue("@Update", DateTime.Now)

                                iInsert1 = .ExecuteNonQuery()
                                sqlStr = String.Empty
                            End With
                        End Using
                    End If
                    ' A signature row is written only on success and only when an image was
                    ' produced. A path rejected above, or a point list with no usable point,
                    ' leaves imageCapture as Nothing.
                    If (fields.Length > 2) And (intStatus = SigSuccess) Then
                        If Not (imageCapture Is Nothing) Then
                            mylogger.LogMessage("HandleSigRequest: INSERT NLSignature record", Logger.msgPriority.Low, EventLogEntryType.Information)
                            Using oComm3 As SqlCommand = New SqlCommand
                                With oComm3
                                    sqlStr = "INSERT INTO NLSignature (ReferenceID, SigDescription, Signature, SigImage) VALUES (@refID, @desc, @sig, @image) "

                                    .CommandText = sqlStr
                                    .Connection = conn
                                    .Transaction = trans

                                    .Parameters.AddWithValue("@refID", fields(0))
                                    .Parameters.AddWithValue("@desc", "SS Signature")
                                    .Parameters.AddWithValue("@sig", fields(2))
                                    .Parameters.AddWithValue("@image", imageCapture)

                                    iUpdate2 = .ExecuteNonQuery()
                                    sqlStr = String.Empty
                                End With
                            End Using
                        End If
                    End If
                    ' The status row and the signature row commit together, or both roll back in
                    ' the Catch.
                    trans.Commit()
                Catch ex As Exception
                    trans.Rollback()
                    mylogger.LogMessage(String.Format("ERROR! HandleSigRequest - in connection: {0}", ex.ToString()), Logger.msgPriority.High, EventLogEntryType.Error)
                End Try
            Finally
                If (Not conn Is Nothing) Then
                    conn.Dispose()
                End If
            End Try

        Catch ex As Exception
            mylogger.LogMessage(String.Format("ERROR! HandleSigRequest: {0}", ex.ToString()), Logger.msgPriority.High, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves both paths to full form and reports whether candidate lies under baseFolder. An
    ''' empty baseFolder means the current directory, and the match ignores case.
    ''' </summary>
    Private Function IsInsideFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        Dim fullBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder))
        ' The trailing separator keeps a base of "C:\Sigs" from matching a sibling such as
        ' "C:\SigsOld\x.jpg".
        If Not fullBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            fullBase &= Path.DirectorySeparatorChar
        End If
        Dim fullCandidate As String = Path.GetFullPath(candidate)
        ' With base "C:\Sigs", "C:\Sigs\..\x.jpg" resolves to "C:\x.jpg", which does not start
        ' with "C:\Sigs\", so the result is False.
        Return fullCandidate.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Draws the signature points "x,y;x,y;;x,y" as black lines on a white bitmap; an empty
    ''' point lifts the pen. Saves the bitmap as a JPEG at imagePath and returns its bytes, or
    ''' returns Nothing and writes no file when the text holds no point.
    ''' </summary>
    Private Function CoordToImage(ByVal points As String, ByVal imagePath As String, ByVal width As Integer, ByVal height As Integer) As Byte()
        ' stroke always refers to the last list in strokes, so each new point is added to the
        ' current pen-down run.
        Dim strokes As New List(Of List(Of Point))
        Dim stroke As New List(Of Point)
        strokes.Add(stroke)
        For Each pointText As String In Split(points, ";")
            Dim xy() As String = Split(pointText, ",")
            ' IsNumeric accepts decimals, and CInt then rounds them, so "10.6,4" becomes the point
            ' (11,4).
            If xy.Length = 2 AndAlso IsNumeric(xy(0)) AndAlso IsNumeric(xy(1)) Then
                stroke.Add(New Point(CInt(xy(0)), CInt(xy(1))))
            ElseIf stroke.Count > 0 Then
                stroke = New List(Of Point)
                strokes.Add(stroke)
            End If
        Next
        ' strokes(0) is empty only when the text held no valid point at all, since breaks before
        ' the first point do not open a new stroke.
        If strokes(0).Count = 0 Then Return Nothing

        Using bmp As New Bitmap(width, height), g As Graphics = Graphics.FromImage(bmp), blackPen As New Pen(Color.Black, 2)
            g.Clear(Color.White)
            For Each line As List(Of Point) In strokes
                ' DrawLines needs at least two points, so a one-point stroke leaves no mark.
                ' "1,1;5,5;;9,9" draws one line; the lone point (9,9) is not drawn.
                If line.Count > 1 Then g.DrawLines(blackPen, line.ToArray())
            Next
            Using ms As New MemoryStream()
                bmp.Save(ms, Imaging.ImageFormat.Jpeg)
                ' Any existing file at imagePath is overwritten. The bytes returned are the same
                ' JPEG bytes that were saved to the file.
                File.WriteAllBytes(imagePath, ms.ToArray())
                Return ms.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' "Y" in any case is True; anything else is False.
    ''' </summary>
    Private Function YNtobln(ByVal value As String) As Boolean
        ' The value is not trimmed, so " Y" gives False.
        Return UCase(value) = "Y"
    End Function

    ''' <summary>
    ''' The Mod 10 (Luhn) check digit of the digits in code, as one character.
    ''' </summary>
    Private Function Mod10CheckDigit(ByVal code As String) As String
        ' For "12345", the digits from the right are 5,4,3,2,1. Doubling every other digit from
        ' the right gives 10 (which becomes 1), 4, 6, 2 and 2, for a sum of 15, so the check digit
        ' is "5".
        Dim sum As Integer = 0
        Dim doubleIt As Boolean = True
        ' The walk goes right to left and doubles the rightmost digit first, because the result is
        ' meant to be appended after code. Non-digits are skipped and do not flip the alternation.
        For i As Integer = Len(code) To 1 Step -1
            Dim c As Char = GetChar(code, i)
            If Char.IsDigit(c) Then
                Dim digit As Integer = AscW(c) - AscW("0"c)
                If doubleIt Then
                    digit *= 2
                    ' Subtracting 9 equals adding the two digits of the doubled value, for example
                    ' 16 gives 7.
                    If digit > 9 Then digit -= 9
                End If
                sum += digit
                doubleIt = Not doubleIt
            End If
        Next
        ' The outer Mod turns a sum that ends in 0 into "0" rather than "10". An empty code also
        ' gives "0".
        Return CStr((10 - sum Mod 10) Mod 10)
    End Function
#End Region

#Region "DB and Operational Functions"
    ''' <summary>
    ''' Finds the category whose name matches m_RxCatName, ignoring case, and sets m_CatID and
    ''' m_DeptID from it. Both stay "1" when the lookup fails or finds nothing.
    ''' </summary>
    Private Sub LookupDeptCategory()
        Dim sqlStr As String
        Dim myCommand As SqlCommand
        Dim dr As SqlDataReader
        Dim conn As New SqlConnection(connString)
        'define the default department id
        m_DeptID = "1"
        m_CatID = "1"
        'lookup the department to use
        Try
            ' "with (nolock)" reads without shared locks, so the query can see uncommitted rows.
            sqlStr = "SELECT ID, DepartmentID FROM Category with (nolock) WHERE Upper(Name) = @Name"
            myCommand = New SqlCommand(sqlStr, conn)
            myCommand.Parameters.AddWithValue("@Name", m_RxCatName.ToUpper())
            conn.Open()
            dr = myCommand.ExecuteReader()
            ' The last row read wins. A zero-length value keeps the earlier value.
            While dr.Read()
                If Len(dr("ID")) > 0 Then
                    m_CatID = dr("ID")
                End If
                If Len(dr("DepartmentID")) > 0 Then
                    m_DeptID = dr("DepartmentID")
                End If
            End While
            dr.Close()
        Catch ex As Exception
            mylogger.LogMessage(String.Format("ERROR! LookupDeptCategory: {0}", ex.ToString()), Logger.msgPriority.High, EventLogEntryType.Error)
        Finally
            ' Closing the connection also ends the reader that the Catch path leaves open.
            conn.Close()
        End Try

        mylogger.LogMessage(String.Format("LookupDeptCategory. Category: {0}  ||  Department: {1}", m_CatID, m_DeptID), Logger.msgPriority.Low, EventLogEntryType.Information)
    End Sub

    ''' <summary>
    ''' Maps the prefix to a copay department name and sets m_DeptID from the matching Department
    ''' row. Unlike LookupDeptCategory, it sets no default first, so when nothing matches m_DeptID
    ''' keeps whatever value it already held.
    ''' </summary>
    Private Sub LookupDeptFHCP(ByVal prefix As String)
        Dim sqlStr As String
        Dim myCommand As SqlCommand
        Dim dr As SqlDataReader
        Dim conn As New SqlConnection(connString)
        Dim deptType As String
        ' "02" selects mail order, "10" selects central fill, and any other prefix, including
        ' Nothing, falls back to plain "Prescription Copay".
        If prefix = "02" Then
            deptType = "Prescription Copay Mail Order"
        ElseIf prefix = "10" Then
            deptType = "Prescription Copay Centr Fill"
        Else
            deptType = "Prescription Copay"
        End If
        'lookup the department to use
        Try
            sqlStr = "SELECT ID FROM Department with (nolock) WHERE Upper(Name) = @Name"
            myCommand = New SqlCommand(sqlStr, conn)
            myCommand.Parameters.AddWithValue("@Name", deptType.ToUpper())
            conn.Open()
            dr = myCommand.ExecuteReader()
            While dr.Read()
                If Len(dr("ID")) > 0 Then
                    m_DeptID = dr("ID")
                End If
            End While
            dr.Close()
        Catch ex As Exception
            mylogger.LogMessage(String.Format("ERROR! LookupDeptCategory: {0}", ex.ToString()), Logger.msgPriority.High, EventLogEntryType.Error)
        Finally
            conn.Close()
        End Try

        mylogger.LogMessage(String.Format("LookupDeptCategory. Category: {0}  ||  Department: {1}", m_CatID, m_DeptID), Logger.msgPriority.Low, EventLogEntryType.Information)
    End Sub

    ''' <summary>
    ''' Sets m_CatID to a category in the given department, with the last row read winning. When no
    ''' category exists, m_CatID is left unchanged. All three lookups write the same shared fields,
    ''' so whichever runs last decides the values.
    ''' </summary>
    Private Sub LookupCatFHCP(ByVal DeptID As Integer)
        Dim sqlStr As String
        Dim myCommand As SqlCommand
        Dim dr As SqlDataReader
        Dim conn As New SqlConnection(connString)
        'lookup the category to use
        Try
            sqlStr = "SELECT ID FROM Category with (nolock) WHERE DepartmentID = @deptID"
            myCommand = New SqlCommand(sqlStr, conn)
            myCommand.Parameters.AddWithValue("@deptID", DeptID)
            conn.Open()
            dr = myCommand.ExecuteReader()
            While dr.Read()
                If Len(dr("ID")) > 0 Then
                    m_CatID = dr("ID")
                End If
            End While
            dr.Close()
        Catch ex As Exception
            mylogger.LogMessage(String.Format("ERROR! LookupDeptCategory: {0}", ex.ToString()), Logger.msgPriority.High, EventLogEntryType.Error)
        Finally
            conn.Close()
        End Try

        mylogger.LogMessage(String.Format("LookupDeptCategory. Category: {0}  ||  Department: {1}", m_CatID, m_DeptID), Logger.msgPriority.Low, EventLogEntryType.Information)
    End Sub

    ''' <summary>
    ''' The msg argument is not read; the routine works on commBuffer as it stands.
    ''' </summary>
    Private Sub HandleData(ByVal msg As String)
        Try
            mylogger.LogMessage(String.Format("HandleData: {0} ", commBuffer), Logger.msgPriority.Medium, EventLogEntryType.Information)

            ' True converts to -1, so a bitwise And with the EOF position is nonzero only when the
            ' BOF and EOF markers are both present.
            If (Not (InStr(commBuffer, BOFMarker) = 0) And InStr(commBuffer, EOFMarker)) Then
                ' Only the first keyword found wins, matched without regard to case. A buffer that
                ' holds both "SENDRX" and "SENDCHARGE" therefore goes to HandleSendRx alone.
                If InStr(commBuffer.ToUpper, "SENDRX") > 0 Then
                    HandleSendRx()
                ElseIf InStr(commBuffer.ToUpper, "DELETERX") > 0 Then
                    HandleDeleteRx()
                ElseIf InStr(commBuffer.ToUpper, "UPDATEAR") > 0 Then
                    HandleUpdateAR()
                ElseIf InStr(commBuffer.ToUpper, "SENDCHARGE") > 0 Then
                    HandleUpdateAccount()
                ElseIf InStr(commBuffer.ToUpper, "SENDCUST") > 0 Then
                    HandleSendCust()
                ElseIf InStr(commBuffer.ToUpper, "REQUESTSIG_R") > 0 Then
                    HandleSigRequest()
                ElseIf InStr(commBuffer.ToUpper, "CHANGEACCOUNTNUMBER") > 0 Then
                    HandleChangeAccountNumber()
                End If
            Else
                mylogger.LogMessage(String.Format("Message Incomplete: {0}", commBuffer), Logger.msgPriority.Medium, EventLogEntryType.Warning)
            End If
        Catch ex As Exception
            mylogger.LogMessage("ERROR! HandleData: " & ex.ToString(), Logger.msgPriority.High, EventLogEntryType.Error)
        Finally
            ' The buffer is cleared even after a failure, so any text after the handled message is
            ' dropped rather than kept for the next call.
            commBuffer = ""
        End Try
    End Sub
#End Region

End Class
