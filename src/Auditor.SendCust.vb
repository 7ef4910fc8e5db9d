' Takes a SendCust message from the shared commBuffer, strips its tag and end marker, and splits
' the pipe-delimited customer fields. When posSystem is CashierLive, the fields are copied into a
' SendCust web service request, and only a FAIL status is logged. Otherwise one SQL transaction
' inserts or updates the Customer row, then points every listed dependent account at this account
' and gives each the account's credit limit and balance. Still in that transaction, accounts that
' point at this account but are no longer listed are unlinked, set to a zero balance, and given a
' new receivable entry with an adjustment history row for their outstanding amount. m_PMSPartner
' decides, for every statement, whether the link to the master account lives in CustomText5 or
' CustomNumber1. All errors are logged and none reach the caller.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Configuration.Install
Imports System.Data
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.ServiceProcess

Partial Public Class Auditor
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Overwrites the shared commBuffer with the trimmed field text and reads posSystem,
    ''' m_PMSPartner, connString, m_WebServiceURL, m_StoreID and m_StoreKey; results are reported
    ''' only through mylogger.
    ''' </summary>
    Private Sub HandleSendCust()

        ' The outer Try catches what the inner handlers do not cover: parsing errors, a message
        ' with fewer than 11 fields (or fewer than 20 when field 10 is Y), and failures opening
        ' the connection or starting the transaction.
        Try
#Region "Assign variables from incoming string"
            ' Drops everything up to the end of the SendCust tag plus one following character,
            ' because the kept length is the total length minus the tag's start position minus 8.
            ' For example, "XSendCust|A|B" has 13 characters and the tag starts at position 2, so
            ' 13 - 2 - 8 = 3 and "A|B" remains.
            commBuffer = Right(commBuffer, Len(commBuffer) - InStr(commBuffer, "SendCust") - 8)
            ' Keeps the text that ends two characters before the start of the end marker, so the
            ' marker and the single character just before it are dropped. If the marker is absent,
            ' InStr gives 0, Left receives -2 and throws ArgumentException, which the outer Catch
            ' logs.
            commBuffer = Left(commBuffer, InStr(commBuffer, EOFMarker) - 2)
            ' Put variables into string array for
            ' easier parsing
            Dim sbuffer() As String
            ' Replacing "||" with "| |" turns a lone empty field into a single space, so "A||B"
            ' splits into "A", " ", "B". Going by the web mapping below, fields are: 0 account, 1
            ' first name, 2 last name, 3-4 address lines, 5 city, 6 state, 7 zip, 8-9 phones, 10
            ' charge flag, 11 birth date, 12 credit limit, 13 balance, 14 master account, 15
            ' HIPAA, 16 EZCap, 17 notes, 18 tax exempt, 19 active, 20 row ID or dependent list.
            sbuffer = Split(Replace(commBuffer, "||", "| |"), "|")
            ' Unpack message
            Dim isMaster As String
            ' isMaster ends up as "Y" only when fields 10 and 19 are both Y in either case. For
            ' example, field 10 "y" with field 19 "N" yields "N". It is used only for
            ' AccountTypeID on the database path.
            isMaster = UCase(sbuffer(10))
            If isMaster = "Y" Then
                isMaster = UCase(sbuffer(19))
            End If

            mylogger.LogMessage(String.Format("HandleSendCust"), Logger.msgPriority.Medium, EventLogEntryType.Information)

#End Region

            ' posSystem chooses between the two paths; any value other than exactly "CashierLive"
            ' writes straight to SQL.
            If posSystem = "CashierLive" Then
                ' ServicePointManager.SecurityProtocol is process-wide, so this setting also
                ' governs every later HTTPS connection the service opens.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                Dim oService As New AuditorNET.AuditorWS.Auditor()
                ' The proxy's built-in address is replaced by the configured m_WebServiceURL
                ' before any call is made.
                oService.Url = Me.m_WebServiceURL

#Region "Send Customer"
                Dim oSendCust As New AuditorNET.AuditorWS.SendCust
                Dim oSend As New AuditorNET.AuditorWS.SendCust_Response

                mylogger.LogMessage(String.Format("SendCust to CashierLive URL: {0}", oService.Url), Logger.msgPriority.Medium, EventLogEntryType.Information)
                Try
                    With oSendCust
                        ' In an XML-serialized proxy, a value-type member is sent only when its
                        ' matching Specified flag is True, so each flag is set right after its
                        ' value.
                        .blnAccountActive = YNtobln(sbuffer(19))
                        .blnAccountActiveSpecified = True
                        .blnChargeAccount = YNtobln(sbuffer(10))
                        .blnChargeAccountSpecified = True
                        .blnEZCap = YNtobln(sbuffer(16))
                        .blnEZCapSpecified = True
                        .blnHIPAA = YNtobln(sbuffer(15))
                        .blnHIPAASpecified = True
                        .blnTaxExempt = YNtobln(sbuffer(18))
                        .blnTaxExemptSpecified = True
                        ' An unreadable birth date becomes 1/1/1900. Unlike the database path,
                        ' this path applies no lower bound, so a date such as 1/1/1800 is sent as
                        ' it is.
                        If IsDate(sbuffer(11)) = True Then
                            .dDOB = CDate(sbuffer(11))
                        Else
                            .dDOB = CDate("1/1/1900")
                        End If
                        .dDOBSpecified = True
                        ' With Option Strict Off, the numeric text is converted implicitly on
                        ' assignment; a value IsNumeric rejects, including the single space left
                        ' by an empty field, is sent as 0.
                        If IsNumeric(sbuffer(13)) Then
                            .numARBalance = sbuffer(13)
                        Else
                            .numARBalance = 0
                        End If
                        .numARBalanceSpecified = True
                        If IsNumeric(sbuffer(12)) Then
                            .numCreditLimit = sbuffer(12)
                        Else
                            .numCreditLimit = 0
                        End If
                        .numCreditLimitSpecified = True
                        ' Text fields go through unchecked; an emptied field arrives as one space
                        ' rather than an empty string.
                        .sAccount = sbuffer(0)
                        .sAddress1 = sbuffer(3)
                        .sAddress2 = sbuffer(4)
                        .sCity = sbuffer(5)
                        .sFirstName = sbuffer(1)
                        .sLastName = sbuffer(2)
                        .sMasterAccount = sbuffer(14)
                        .sPatientNotes = sbuffer(17)
                        .sPhone1 = sbuffer(8)
                        .sPhone2 = sbuffer(9)
                        ' Field 20 is read without a length check, so a message with only 20
                        ' fields throws IndexOutOfRangeException, which the Catch below logs. The
                        ' database path reads this same field as a comma-separated list of
                        ' dependent accounts.
                        .sRowID = sbuffer(20)
                        .sState = sbuffer(6)
                        .sZip = sbuffer(7)
                    End With

                    ' oSend now holds the service's reply, which replaces the instance created
                    ' above.
                    oSend = oService.SubmitSendCust(m_StoreID, True, m_StoreKey, oSendCust)

                    ' The comparison is case-sensitive and exact; any other status, including
                    ' "fail", is taken as success and nothing is logged.
                    If (oSend.sStatus = "FAIL") Then
                        mylogger.LogMessage(String.Format("ERROR! HandleSendCust - WS: {0}", oSend.sMessage), Logger.msgPriority.High, EventLogEntryType.Error)
                    Else
                    End If
                Catch ex As Exception
                    ' Web path errors, including a null reply, stop here; nothing is retried and
                    ' the method returns normally.
                    mylogger.LogMessage(String.Format("ERROR! HandleSendCust - WS: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)
                End Try

#End Region

            Else

                ' Every statement below runs on this one connection and transaction. The customer
                ' upsert, the dependent updates and the zeroing of dropped accounts therefore
                ' commit or roll back together.
                Using conn As New SqlConnection(Me.connString)
                    conn.Open()
                    Dim tran As SqlClient.SqlTransaction = conn.BeginTransaction()

                    Try

#Region "INSERT/UPDATE Customer section"

                        mylogger.LogMessage(String.Format("HandleSendCust: Insert/Update CUSTOMER"), Logger.msgPriority.Low, EventLogEntryType.Information)
                        Dim count As Integer
                        Dim sSQL As String
                        Using command As New SqlCommand()
                            ' The row count decides between UPDATE and INSERT. Running it inside
                            ' the transaction means it sees any earlier uncommitted work on this
                            ' connection.
                            sSQL = "SELECT COUNT(*) FROM Customer WHERE AccountNumber = @AccountNumber"
                            command.Connection = conn
                            command.Transaction = tran
                            command.CommandText = sSQL
                            command.Parameters.AddWithValue("@AccountNumber", sbuffer(0))
                            count = CInt(command.ExecuteScalar())
                            sSQL = String.Empty
                        End Using
                        ' When more than one row shares the account number, the UPDATE changes all
                        ' of them. It sets AccountNumber to its own value, so the key is
                        ' unchanged.
                        If (count > 0) Then
                            'exists, update
                            sSQL = "UPDATE [Customer] SET "
                            sSQL = sSQL + "[AccountNumber] = @AccountNumber, "
                            sSQL = sSQL + "[FirstName] = @FirstName, "
                            sSQL = sSQL + "[LastName] = @LastName, "
                            sSQL = sSQL + "[Address] = @Address, "
                            sSQL = sSQL + "[Address2] = @Address2, "
                            sSQL = sSQL + "[City] = @City, "
                            sSQL = sSQL + "[State] = @State, "
                            sSQL = sSQL + "[Zip] = @Zip, "
                            sSQL = sSQL + "[PhoneNumber] = @PhoneNumber, "
                            sSQL = sSQL + "[FaxNumber] = @FaxNumber, "
                            sSQL = sSQL + "[CustomDate1] = @CustomDate1, "
                            sSQL = sSQL + "[CreditLimit] = @CreditLimit, "
                            sSQL = sSQL + "[AccountBalance] = @AccountBalance, "
                            sSQL = sSQL + "[AccountTypeID] = @AccountTypeID, "
                            sSQL = sSQL + "[Country] = @Country, "
                            sSQL = sSQL + "[StoreID] = @StoreID, "
                            sSQL = sSQL + "[AssessFinanceCharges] = @AssessFinanceCharges, "
                            sSQL = sSQL + "[LimitPurchase] = @LimitPurchase, "
                            sSQL = sSQL + "[CustomText1] = @CustomText1, "
                            sSQL = sSQL + "[CustomText2] = @CustomText2, "
                            sSQL = sSQL + "[Notes] = @Notes, "
                            ' For partner FHCP the master account number, field 14, is stored in
                            ' CustomText5; for every other partner it goes to CustomNumber1.
                            If (m_PMSPartner = "FHCP") Then
                                sSQL = sSQL + "[CustomText5] = @CustomText5, "
                            Else
                                sSQL = sSQL + "[CustomNumber1] = @CustomNumber1, "
                            End If
                            ' TaxExempt is the last assignment and has no trailing comma, so the
                            ' WHERE clause must follow it directly.
                            sSQL = sSQL + "[TaxExempt] = @TaxExempt "
                            sSQL = sSQL + "WHERE [AccountNumber] = @AccountNumber "
                        Else
                            'doesn't exist, add
                            sSQL = "INSERT INTO [Customer] ("
                            sSQL = sSQL + "[AccountNumber], [FirstName], [LastName], [Address], [Address2], "
                            sSQL = sSQL + "[City], [State], [Zip], [PhoneNumber], [FaxNumber], "
                            sSQL = sSQL + "[CustomDate1], [CreditLimit], [AccountBalance], [AccountTypeID], [Country], "
                            ' The column list, the VALUES list and the parameter added later all
                            ' branch on the same partner test. If they disagree, the statement
                            ' names a parameter that was never supplied and fails.
                            If (m_PMSPartner = "FHCP") Then
                                sSQL = sSQL + "[StoreID], [AssessFinanceCharges], [LimitPurchase], [CustomText1], [CustomText2], [Notes], [CustomText5], [TaxExempt] "
                            Else
                                sSQL = sSQL + "[StoreID], [AssessFinanceCharges], [LimitPurchase], [CustomText1], [CustomText2], [Notes], [CustomNumber1], [TaxExempt] "
                            End If
                            sSQL = sSQL + ") VALUES ("
                            sSQL = sSQL + "@AccountNumber, @FirstName, @LastName, @Address, @Address2, "
                            sSQL = sSQL + "@City, @State, @Zip, @PhoneNumber, @FaxNumber, "
                            sSQL = sSQL + "@CustomDate1, @CreditLimit, @AccountBalance, @AccountTypeID, @Country, "
                            If (m_PMSPartner = "FHCP") Then
                                sSQL = sSQL + "@StoreID, @AssessFinanceCharges, @LimitPurchase, @CustomText1, @CustomText2, @Notes, @CustomText5, @TaxExempt ) "
                            Else
                                sSQL = sSQL + "@StoreID, @AssessFinanceCharges, @LimitPurchase, @CustomText1, @CustomText2, @Notes, @CustomNumber1, @TaxExempt ) "
                            End If
                        End If

                        Dim bdate As Date
                        ' AndAlso ensures CDate runs only on text IsDate accepts. A date on or
                        ' before 12/31/1899, such as 5/6/1850, falls back to 1/1/1900, as does
                        ' unreadable text.
                        If (IsDate(sbuffer(11)) = True) AndAlso (CDate(sbuffer(11)) > CDate("12/31/1899")) Then
                            bdate = CDate(sbuffer(11))
                        Else
                            bdate = CDate("1/1/1900")
                        End If

                        Using command As New SqlCommand()
                            command.Connection = conn
                            command.Transaction = tran
                            command.CommandText = sSQL
                            With command.Parameters
                                .AddWithValue("@AccountNumber", sbuffer(0))
                                .AddWithValue("@FirstName", sbuffer(1))
                                .AddWithValue("@LastName", sbuffer(2))
                                .AddWithValue("@Address", sbuffer(3))
                                .AddWithValue("@Address2", sbuffer(4))
                                .AddWithValue("@City", sbuffer(5))
                                .AddWithValue("@State", sbuffer(6))
                                .AddWithValue("@Zip", sbuffer(7))
                                .AddWithValue("@PhoneNumber", sbuffer(8))
                                .AddWithValue("@FaxNumber", sbuffer(9))
                                .AddWithValue("@CustomDate1", bdate)
                                ' Credit limit and balance are passed as raw text with no numeric
                                ' check. Any conversion error the database raises reaches the
                                ' inner Catch and rolls back the whole transaction.
                                .AddWithValue("@CreditLimit", sbuffer(12))    'CreditLimit
                                .AddWithValue("@AccountBalance", sbuffer(13))    'AccountBalance
                                ' AccountTypeID is 1 only when both the charge flag and the active
                                ' flag were Y.
                                If isMaster = "Y" Then
                                    .AddWithValue("@AccountTypeID", 1)        'AccountTypeID
                                Else
                                    .AddWithValue("@AccountTypeID", 0)        'AccountTypeID
                                End If
                                .AddWithValue("@Country", "USA")
                                .AddWithValue("@StoreID", 0)            'Preset
                                .AddWithValue("@AssessFinanceCharges", 0) 'Preset
                                .AddWithValue("@LimitPurchase", 0)          'Preset
                                ' Fields 15 and 16, sent as booleans on the web path, are stored
                                ' here as their raw text.
                                .AddWithValue("@CustomText1", sbuffer(15))
                                .AddWithValue("@CustomText2", sbuffer(16))
                                .AddWithValue("@Notes", sbuffer(17))
                                ' The parameter name must match the column chosen for the SQL text
                                ' above under the same partner test.
                                If (m_PMSPartner = "FHCP") Then
                                    .AddWithValue("@CustomText5", sbuffer(14))
                                Else
                                    .AddWithValue("@CustomNumber1", sbuffer(14))
                                End If
                                ' This test is case-sensitive, unlike the isMaster test; "y"
                                ' stores 0.
                                If sbuffer(18) = "Y" Then
                                    .AddWithValue("@TaxExempt", 1)
                                Else
                                    .AddWithValue("@TaxExempt", 0)
                                End If
                            End With
                            ' The return count is ignored, so an UPDATE that matches nothing goes
                            ' unnoticed.
                            command.ExecuteNonQuery()
                            sSQL = String.Empty
                        End Using

#End Region

                        'MasterAccountNumbers
                        If sbuffer.Length > 20 Then
                            ' The dependent section runs only when field 20 exists and is
                            ' non-empty. A field that holds just the space made by the replace
                            ' step passes this test and yields one blank account name after
                            ' trimming.
                            If sbuffer(20).Length > 0 Then
                                Dim slaves() As String
                                ' "1002, 1003" splits into "1002" and " 1003". The later Trim and
                                ' space removal make both usable as account numbers.
                                slaves = Split(sbuffer(20), ",")   'slaveAcct
                                Dim slavecnt As Integer
                                ' The text is built once and reused for every dependent. Each
                                ' dependent gets the master's credit limit and balance, the preset
                                ' zeros, and a link column set to the master's account number,
                                ' field 0.
                                sSQL = "UPDATE Customer SET "
                                sSQL = sSQL + "[CreditLimit] = @CreditLimit, "
                                sSQL = sSQL + "[AccountBalance] = @AccountBalance, "
                                sSQL = sSQL + "[StoreID] = @StoreID, "
                                sSQL = sSQL + "[AssessFinanceCharges] = @AssessFinanceCharges, "
                                sSQL = sSQL + "[LimitPurchase] = @LimitPurchase, "
                                If (m_PMSPartner = "FHCP") Then
                                    sSQL = sSQL + "[CustomText5] = @CustomText5 "
                                Else
                                    sSQL = sSQL + "[CustomNumber1] = @CustomNumber1 "
                                End If
                                sSQL = sSQL + "WHERE [AccountNumber] = @AccountNumber "
                                ' One command runs per listed dependent. A number with no Customer
                                ' row updates nothing and raises no error.
                                For slavecnt = 0 To slaves.Length - 1
                                    Using command As New SqlCommand()
                                        command.Connection = conn
                                        command.Transaction = tran
                                        command.CommandText = sSQL
                                        With command.Parameters
                                            .AddWithValue("@CreditLimit", sbuffer(12))    'CreditLimit
                                            .AddWithValue("@AccountBalance", sbuffer(13))    'AccountBalance
                                            .AddWithValue("@StoreID", 0)            'Preset
                                            .AddWithValue("@AssessFinanceCharges", 0) 'Preset
                                            .AddWithValue("@LimitPurchase", 0)          'Preset
                                            If (m_PMSPartner = "FHCP") Then
                                                .AddWithValue("@CustomText5", sbuffer(0))
                                            Else
                                                .AddWithValue("@CustomNumber1", sbuffer(0))
                                            End If
                                            ' Trim removes only leading and trailing spaces, while
                                            ' the lookup of dropped accounts removes every space.
                                            ' An entry such as "10 02" is therefore matched
                                            ' differently in the two places.
                                            .AddWithValue("@AccountNumber", Trim(slaves(slavecnt)))
                                        End With
                                        command.ExecuteNonQuery()
                                    End Using
                                Next
                                sSQL = String.Empty

                                'Deactivate/expire slave acct with zeroed balances

                                Dim dsCC As New DataSet
                                ' This lookup finds accounts still linked to this master that are
                                ' neither in the new dependent list nor the master itself, which
                                ' are the dependents that were dropped.
                                Dim adapterCC As New SqlDataAdapter
                                If (m_PMSPartner = "FHCP") Then
                                    sSQL = "SELECT * FROM Customer WHERE CustomText5 = @CustomText5 "
                                Else
                                    sSQL = "SELECT * FROM Customer WHERE CustomNumber1 = @CustomNumber1 "
                                End If
                                Dim notInNames As New List(Of String)
                                For slavecnt = 0 To slaves.Length - 1
                                    ' One placeholder is built per list entry, such as "@Slave0,
                                    ' @Slave1" for two dependents. The loop that adds values must
                                    ' use the same indexes.
                                    notInNames.Add("@Slave" & slavecnt)
                                Next
                                sSQL = sSQL + "AND AccountNumber NOT IN (" + String.Join(", ", notInNames) + ") "
                                sSQL = sSQL + "AND AccountNumber <> @AccountNumber "
                                Using command As New SqlCommand()
                                    command.Connection = conn
                                    command.Transaction = tran
                                    command.CommandText = sSQL
                                    If (m_PMSPartner = "FHCP") Then
                                        command.Parameters.AddWithValue("@CustomText5", sbuffer(0))
                                    Else
                                        command.Parameters.AddWithValue("@CustomNumber1", sbuffer(0))
                                    End If
                                    command.Parameters.AddWithValue("@AccountNumber", sbuffer(0))
                                    For slavecnt = 0 To slaves.Length - 1
                                        command.Parameters.AddWithValue("@Slave" & slavecnt, slaves(slavecnt).Replace(" ", ""))
                                    Next
                                    adapterCC.SelectCommand = command
                                    ' The Fill runs inside the transaction, so it already sees the
                                    ' dependent updates made above.
                                    adapterCC.Fill(dsCC)
                                End Using
                                sSQL = String.Empty

                                Dim Acstr As String = String.Empty
                                Dim identityQuery As String = String.Empty
                                Dim balance As Double = 0
                                Dim receivableTotal As Double = 0
                                Dim historyTotal As Double = 0
                                ' When no dropped accounts are found, the table has no rows, the
                                ' loop is skipped and nothing is zeroed.
                                If Not dsCC Is Nothing Then
                                    If Not dsCC.Tables(0) Is Nothing Then
                                        ' Each dropped account is handled in turn, with two reads
                                        ' to get its balance, an unlink, a new receivable entry
                                        ' and a history row.
                                        For Each drCC As DataRow In dsCC.Tables(0).Rows
                                            Using command As New SqlCommand()
                                                ' COALESCE turns an account with no receivables into
                                                ' 0 instead of NULL, so CDbl never receives DBNull.
                                                Acstr = "SELECT COALESCE(SUM(OriginalAmount),0) FROM [AccountReceivable] WHERE CustomerID = @CustID "

                                                command.CommandText = Acstr
                                                command.Parameters.AddWithValue("@CustID", drCC("ID"))
                                                command.Connection = conn
                                                command.Transaction = tran
                                                receivableTotal = CDbl(command.ExecuteScalar())
                                                Acstr = String.Empty
                                            End Using

                                            Using command As New SqlCommand()
                                                ' This sums every history amount recorded against
                                                ' this customer's receivable entries, and likewise
                                                ' gives 0 when there are none.
                                                Acstr = "SELECT COALESCE(SUM(Amount),0) FROM [AccountReceivableHistory] WHERE AccountReceivableId IN ( "
                                                Acstr = Acstr + "SELECT ID FROM AccountReceivable WHERE CustomerID = @CustID) "
                                                command.CommandText = Acstr
                                                command.Parameters.AddWithValue("@CustID", drCC("ID"))
                                                command.Connection = conn
                                                command.Transaction = tran
                                                historyTotal = CDbl(command.ExecuteScalar())
                                                Acstr = String.Empty
                                            End Using

                                            ' Example: receivable entries of 120 and 30, with 50
                                            ' recorded in history, give 150 - 50 = 100. The new
                                            ' entry below adds no amount, and its history
                                            ' adjustment of 100 brings the account to zero.
                                            balance = receivableTotal - historyTotal


                                            ' The link column is reset to 0, so a later SendCust
                                            ' for this master no longer selects the account,
                                            ' unless the master's own account number is 0. The
                                            ' balance and account type are cleared at the same
                                            ' time.
                                            Using command As New SqlCommand()
                                                Acstr = "UPDATE Customer SET "
                                                If (m_PMSPartner = "FHCP") Then
                                                    Acstr = Acstr + "[CustomText5] = @CustomText5, "
                                                Else
                                                    Acstr = Acstr + "[CustomNumber1] = @CustomNumber1, "
                                                End If
                                                Acstr = Acstr + "[AccountBalance] = @AccountBalance, "
                                                Acstr = Acstr + "[AccountTypeID] = @AccountTypeID "
                                                Acstr = Acstr + "WHERE [AccountNumber] = @AccountNumber "

                                                command.Connection = conn
                                                command.Transaction = tran
                                                command.CommandText = Acstr
                                                With command.Parameters
                                                    If (m_PMSPartner = "FHCP") Then
                                                        .AddWithValue("@CustomText5", 0)
                                                    Else
                                                        .AddWithValue("@CustomNumber1", 0)
                                                    End If
                                                    .AddWithValue("@AccountBalance", 0)
                                                    .AddWithValue("@AccountTypeID", 0)
                                                    .AddWithValue("@AccountNumber", drCC("AccountNumber"))
                                                End With
                                                command.ExecuteNonQuery()
                                            End Using

                                            mylogger.LogMessage(String.Format("HandleUpdateAR: Insert ACCOUNTRECEIVABLE"), Logger.msgPriority.Low, EventLogEntryType.Information)

                                            ' These values are fixed for every generated entry.
                                            Dim receivableID As Double = 0
                                            Dim ldStoreID As Double = 0
                                            Dim lBatchNumber As Double = 0
                                            Dim lCashierID As Double = -99
                                            ' One timestamp is shared by the receivable entry and
                                            ' its history row.
                                            Dim oHistDate As Date = Now
                                            Dim historyComment As String = "No longer dependent acct. Balances to zero."

                                            Using command As New SqlCommand()
                                                Acstr = "INSERT INTO [AccountReceivable] ([StoreID], [CustomerID], [Date], [DueDate], [OriginalAmount], [TransactionNumber], "
                                                Acstr = Acstr + "[Type], [Balance]) "
                                                Acstr = Acstr + "Values (@StoreID, @CustomerID, @Date, @DueDate, @OriginalAmount, @TransactionNumber, "
                                                Acstr = Acstr + "@Type, @Balance ) "
                                                identityQuery = "SELECT SCOPE_IDENTITY() as ARID"
                                                ' SCOPE_IDENTITY in the same batch returns the ID
                                                ' generated by this INSERT's scope. ExecuteScalar
                                                ' reads it because the INSERT produces no result set
                                                ' ahead of it.
                                                command.CommandText = Acstr + "; " + identityQuery
                                                command.Connection = conn
                                                command.Transaction = tran
                                                With command.Parameters
                                                    .Clear()
                                                    .AddWithValue("@StoreID", ldStoreID)
                                                    .AddWithValue("@CustomerID", drCC("ID"))
                                                    .AddWithValue("@Date", oHistDate)
                                                    ' DueDate is sent as the short date text of the same
                                                    ' moment, so it carries no time of day.
                                                    .AddWithValue("@DueDate", oHistDate.ToShortDateString)
                                                    .AddWithValue("@OriginalAmount", 0)
                                                    .AddWithValue("@TransactionNumber", 0)
                                                    .AddWithValue("@Type", 2)
                                                    .AddWithValue("@Balance", 0)
                                                End With
                                                ' SCOPE_IDENTITY yields a decimal; CDbl converts it
                                                ' so it can serve as the history row's receivable
                                                ' ID.
                                                receivableID = CDbl(command.ExecuteScalar())
                                                Acstr = String.Empty
                                                identityQuery = String.Empty
                                            End Using


                                            mylogger.LogMessage(String.Format("HandleUpdateAR: Insert ACCOUNTRECEIVABLEHISTORY"), Logger.msgPriority.Low, EventLogEntryType.Information)

                                            Using command As New SqlCommand()
                                                Acstr = "INSERT INTO [AccountReceivableHistory] ([StoreID], [AccountReceivableID], [BatchNumber], [Amount], [PaymentID], [Comment], "
                                                Acstr = Acstr + "[CashierID], [Date], [HistoryType], [TransferArID], [ReasonCodeID], [RemoteStoreID], [RemotePaymentID]) "
                                                Acstr = Acstr + "Values (@StoreID, @AccountReceivableID, @BatchNumber, @Amount, @PaymentID, @Comment, "
                                                Acstr = Acstr + "@CashierID, @Date, @HistoryType, @TransferArID, @ReasonCodeID, @RemoteStoreID, @RemotePaymentID ) "

                                                command.CommandText = Acstr
                                                command.Connection = conn
                                                command.Transaction = tran
                                                With command.Parameters
                                                    .Clear()
                                                    .AddWithValue("@StoreID", ldStoreID)
                                                    ' The history row is tied to the receivable entry
                                                    ' created just above, never to an older one.
                                                    .AddWithValue("@AccountReceivableID", receivableID)
                                                    .AddWithValue("@BatchNumber", lBatchNumber)
                                                    ' The history row is inserted even when the computed
                                                    ' balance is 0, so every dropped account gets both
                                                    ' new rows.
                                                    .AddWithValue("@Amount", balance)
                                                    .AddWithValue("@PaymentID", 0)
                                                    .AddWithValue("@Comment", historyComment)
                                                    .AddWithValue("@CashierID", lCashierID)
                                                    .AddWithValue("@Date", oHistDate)
                                                    .AddWithValue("@HistoryType", 5)        'PaymentAdjustment
                                                    .AddWithValue("@TransferArID", 0)
                                                    .AddWithValue("@ReasonCodeID", 11)      '11 = Discount
                                                    .AddWithValue("@RemoteStoreID", 0)
                                                    .AddWithValue("@RemotePaymentID", 0)
                                                End With
                                                command.ExecuteNonQuery()
                                                Acstr = String.Empty
                                            End Using

                                        Next
                                    End If
                                End If
                            End If
                        End If
                        ' The commit happens only after every dropped account has been processed;
                        ' any exception before this point leaves nothing committed.
                        tran.Commit()
                    Catch ex As Exception
                        ' The rollback undoes the customer upsert and all dependent changes
                        ' together. If the rollback itself throws, the outer Catch logs that
                        ' instead.
                        tran.Rollback()
                        mylogger.LogMessage(String.Format("ERROR! HandleSendCust - in connection: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)
                    End Try

                End Using

            End If
        Catch ex As Exception
            ' This last handler logs the full exception; HandleSendCust never passes an error on
            ' to its caller.
            mylogger.LogMessage(String.Format("ERROR! HandleSendCust: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)
        End Try
    End Sub

End Class
