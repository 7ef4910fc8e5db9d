' Handles a ChangeAccountNumber command held in the shared commBuffer. The command text is cut out
' and split on pipes into positional fields. The customer record is then either sent to a web
' service (when posSystem is CashierLive) or renamed or inserted in the Customer table through
' SQL. After either branch, ChangeAccountNbrNLtables moves related NL rows from the old account
' number (field 0) to the new one (field 21), and on the RNA partner path DisableAccount retires a
' customer row that already holds the new number. Shared state read here includes commBuffer,
' EOFMarker, posSystem, m_PMSPartner and connString; commBuffer is overwritten and ErrMsg may be
' set, and failures are logged through mylogger instead of being thrown.
Imports System.Data.SqlClient
Imports System.Net
Imports AuditorNET.AuditorWS

Partial Public Class Auditor
    Inherits System.ServiceProcess.ServiceBase

    'PMSPartner params
    '-----------------------------------------------------------------


#Region "  Change Account  "
    '----------------------------------------------------------------------
    '  FUNCTION NAME:  HandleChangeAccountNumber
    ' 
    '  DESCRIPTION:    This function handles the receipt of POSCustomer 
    '                  information from the POS.
    '----------------------------------------------------------------------
    Private Sub HandleChangeAccountNumber()
        ' Fields are read by fixed position up to index 21, so the command needs at least 22
        ' pipe-separated fields; a shorter one raises an index error at the first missing field,
        ' the outer Catch logs it, and every later step, including the NL table update, is
        ' skipped.
        Dim Elements() As String
        Dim AccountType As String
        Dim AccountCount As Integer
        Dim AccountCount2 As Integer
        Dim sqlTrans As SqlTransaction
        Dim sqltext As String

        ' Parsing trace: with commBuffer "XChangeAccountNumber|1001|Ann|...|2002|<EOF>", InStr
        ' finds the keyword at 2, so Len - 2 - 19 keeps everything after the first 21 characters
        ' (the prefix, the 19-character keyword and its pipe). Left then keeps the text up to two
        ' characters before the marker, dropping the trailing pipe. If the marker is missing,
        ' InStr returns 0, Left gets -2 and throws, and the outer Catch logs it. Replacing "||"
        ' with "| |" makes "A||B" split into "A", " ", "B", so an empty field becomes a single
        ' space.
        Try
            'Right part of command string, starting after "ChangeAccountNumber|"
            commBuffer = Right(commBuffer, Len(commBuffer) - InStr(commBuffer, "ChangeAccountNumber") - 19)

            'Left part of command string, ending before EOF marker
            commBuffer = Left(commBuffer, InStr(commBuffer, EOFMarker) - 2)

            'separate command into elements
            Elements = Split(Replace(commBuffer, "||", "| |"), "|")
            'Element 10 = Chargeable flag (Y/N), Element 19 = Active (Y/N) 
            'if not chargeable or not active then accountype = Cash  = 0;
            'else the accounttype = Credit Card = 1
            AccountType = UCase(Elements(10))
            ' AccountType ends as "Y" only when the chargeable flag (field 10) is Y and the active
            ' flag (field 19) is also Y. For example, 10 = "y" and 19 = "N" gives "N", which
            ' becomes AccountTypeID 0 below.
            If AccountType = "Y" Then
                AccountType = UCase(Elements(19))
            End If


            mylogger.LogMessage(String.Format("HandleChangeAccountNumber"), Logger.msgPriority.Medium, EventLogEntryType.Information)

            ' Only the exact value CashierLive takes the web service branch; any other posSystem
            ' writes directly to the Customer table. Both branches fall through to the NL table
            ' update at the end.
            If posSystem = "CashierLive" Then
                ' ServicePointManager.SecurityProtocol is process-wide, so this also sets TLS 1.2
                ' for any other outgoing HTTP connection the service makes afterwards.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                Dim svc As New AuditorWS.Auditor
                svc.Url = m_WebServiceURL
                Dim cust As New SendCust
                Dim rsp As New SendCust_Response
                Try
                    With cust
                        'element 19 account Y/N
                        .blnAccountActive = YNtobln(Elements(19))
                        ' In XmlSerializer-generated proxies, a value-type member is only
                        ' serialized when its companion Specified flag is True. Setting every flag
                        ' means the service always receives each boolean, date and number,
                        ' fallbacks included.
                        .blnAccountActiveSpecified = True
                        'element 10 chargeable account Y/N
                        .blnChargeAccount = YNtobln(Elements(10))
                        .blnChargeAccountSpecified = True
                        'element 16 EZCap Y/N/null    
                        .blnEZCap = YNtobln(Elements(16))
                        .blnEZCapSpecified = True
                        'element 15 HIPAA Y/N/null
                        .blnHIPAA = YNtobln(Elements(15))
                        .blnHIPAASpecified = True
                        'element 18 tax exempt  Y/N/null
                        .blnTaxExempt = YNtobln(Elements(18))
                        .blnTaxExemptSpecified = True
                        'element 11 DOB
                        If IsDate(Elements(11)) Then
                            .dDOB = CDate(Elements(11))
                        Else
                            ' A DOB that is not a date, such as the single space left by an empty
                            ' field, is sent as 1/1/1900. Any date IsDate accepts is sent
                            ' unchanged, without the 1899 lower bound the SQL branch applies.
                            .dDOB = CDate("1/1/1900")
                        End If
                        'element 11 DOB
                        .dDOBSpecified = True
                        'element 13 AR Balance
                        If IsNumeric(Elements(13)) Then
                            .numARBalance = CDbl(Elements(13))
                        Else
                            ' A non-numeric balance, such as " " from an empty field, is sent as
                            ' 0; the credit limit below uses the same fallback.
                            .numARBalance = 0
                        End If
                        .numARBalanceSpecified = True
                        'element 12 Credit limit
                        If IsNumeric(Elements(12)) Then
                            .numCreditLimit = CDbl(Elements(12))
                        Else
                            .numCreditLimit = 0
                        End If
                        .numCreditLimitSpecified = True
                        'element 0 Account number
                        .sAccount = Elements(0)
                        'element 3 address 1
                        .sAddress1 = Elements(3)
                        'element 4 address 2
                        .sAddress2 = Elements(4)
                        'element 5 city
                        .sCity = Elements(5)
                        'element 1 first name
                        .sFirstName = Elements(1)
                        'element 2 last name
                        .sLastName = Elements(2)
                        'element 14 Mastercustomer
                        .sMasterAccount = Elements(14)
                        'element 17 PatientNotes
                        .sPatientNotes = Elements(17)
                        'element 8 phone 1
                        .sPhone1 = Elements(8)
                        'element 9 phone 2
                        .sPhone2 = Elements(9)
                        'element 20 Source row ID
                        .sRowID = Elements(20)
                        'element 6 state
                        .sState = Elements(6)
                        'element 7 zip code
                        .sZip = Elements(7)
                    End With
                    ' The customer is identified to the service by field 0; the account number
                    ' change itself reaches the NL tables only through the call after this branch.
                    ' CInt(m_StoreID) throws on a non-integer store ID, and that error is handled
                    ' by the inner Catch.
                    rsp = svc.SubmitSendCust(CInt(m_StoreID), True, m_StoreKey, cust)
                    ' Only a status of exactly "FAIL" is logged; any other status counts as
                    ' success, and nothing is reported back to the caller either way.
                    If rsp.sStatus = "FAIL" Then
                        mylogger.LogMessage(String.Format("ERROR! HandleSendCust - WS: {0}", rsp.sMessage), Logger.msgPriority.High, EventLogEntryType.Error)
                    Else
                    End If
                Catch ex As Exception
                    ' Web service errors are logged and swallowed, so execution still continues to
                    ' ChangeAccountNbrNLtables.
                    mylogger.LogMessage(String.Format("ERROR! HandleSendCust - WS: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)
                End Try
            Else
                ' One connection and one transaction cover both existence counts and the final
                ' write, so the counts are read in the same transaction as the change.
                Using ConnObj As New SqlConnection(connString)
                    ConnObj.Open()
                    sqlTrans = ConnObj.BeginTransaction

                    Try
                        mylogger.LogMessage(String.Format("HandleChangeAccountNumber: Insert/Update CUSTOMER"), Logger.msgPriority.Low, EventLogEntryType.Information)

                        Using command As New SqlCommand()
                            sqltext = "SELECT COUNT(*) FROM Customer WHERE AccountNumber = @AccountNumber"
                            command.Connection = ConnObj
                            command.Transaction = sqlTrans
                            command.CommandText = sqltext
                            command.Parameters.AddWithValue("@AccountNumber", Elements(0))
                            ' AccountCount is the number of Customer rows with the old number; it
                            ' decides between UPDATE (above zero) and INSERT (zero) below.
                            AccountCount = CInt(command.ExecuteScalar())
                            sqltext = String.Empty
                        End Using

                        Using command As New SqlCommand()
                            sqltext = "SELECT COUNT(*) FROM Customer WHERE AccountNumber = @NewAccountNumber"
                            command.Connection = ConnObj
                            command.Transaction = sqlTrans
                            command.CommandText = sqltext
                            command.Parameters.AddWithValue("@NewAccountNumber", Elements(21))
                            ' AccountCount2 counts rows already holding the new number from field
                            ' 21. That is the collision check for both partner rules below.
                            AccountCount2 = CInt(command.ExecuteScalar())
                            sqltext = String.Empty
                        End Using

                        'RNA if the new account already exists, disable the account instead of aborting.
                        If m_PMSPartner = "RNA" Then
                            ' RNA keeps going on a collision: the existing holder is renamed with
                            ' a Disabled_ prefix and the change proceeds, so two rows can end up
                            ' with the new number. DisableAccount uses its own connection and
                            ' commits on its own, so its change is not undone by a rollback of
                            ' this transaction.
                            If AccountCount2 > 0 Then
                                mylogger.LogMessage(String.Format("HandleChangeAccountNumber: New Account number already in use"), Logger.msgPriority.Medium, EventLogEntryType.Information)
                                DisableAccount(Elements(21))
                                ErrMsg = "Existing account with New Account Number is disabled"
                                mylogger.LogMessage(String.Format("HandleChangeAccountNumber: " & ErrMsg), Logger.msgPriority.Low, EventLogEntryType.Information)
                                'RNA- change account should just change to new account number - even if same as existing accounts.
                            End If
                        Else
                            ' For every partner other than RNA, a collision stops the change
                            ' before anything is written.
                            If AccountCount2 > 0 Then
                                'new account already present. abort
                                mylogger.LogMessage(String.Format("HandleChangeAccountNumber: New Account number already in use"), Logger.msgPriority.Medium, EventLogEntryType.Information)
                                ErrMsg = "New Account number already in use"
                                ' Leaving through the Using disposes the connection, which
                                ' discards the uncommitted transaction. The NL tables are not
                                ' touched, and ErrMsg is the only trace left for the caller.
                                Exit Sub
                            End If
                        End If

                        ' Example: with old 1001 present and new 2002 free, the 1001 row is
                        ' rewritten in place as 2002 with every listed column refreshed. If 1001
                        ' is absent, a new row is inserted under 2002 instead.
                        If AccountCount > 0 Then
                            sqltext = "UPDATE [Customer] SET "
                            sqltext &= "[AccountNumber] = @NewAccountNumber, "
                            sqltext &= "[FirstName] = @FirstName, "
                            sqltext &= "[LastName] = @LastName, "
                            sqltext &= "[Address] = @Address, "
                            sqltext &= "[Address2] = @Address2, "
                            sqltext &= "[City] = @City, "
                            sqltext &= "[State] = @State, "
                            sqltext &= "[Zip] = @Zip, "
                            sqltext &= "[PhoneNumber] = @PhoneNumber, "
                            sqltext &= "[FaxNumber] = @FaxNumber, "
                            sqltext &= "[CustomDate1] = @CustomDate1, "
                            sqltext &= "[CreditLimit] = @CreditLimit, "
                            sqltext &= "[AccountBalance] = @AccountBalance, "
                            sqltext &= "[AccountTypeID] = @AccountTypeID, "
                            sqltext &= "[Country] = @Country, "
                            sqltext &= "[StoreID] = @StoreID, "
                            sqltext &= "[AssessFinanceCharges] = @AssessFinanceCharges, "
                            sqltext &= "[LimitPurchase] = @LimitPurchase, "
                            sqltext &= "[CustomText1] = @CustomText1, "
                            sqltext &= "[CustomText2] = @CustomText2, "
                            sqltext &= "[Notes] = @Notes, "
                            ' The master customer (field 14) goes to CustomText5 for FHCP and to
                            ' CustomNumber1 otherwise. This choice must match the parameter branch
                            ' further down, or the statement references an undefined parameter.
                            If m_PMSPartner = "FHCP" Then
                                sqltext &= "[CustomText5] = @CustomText5, "
                            Else
                                sqltext &= "[CustomNumber1] = @CustomNumber1, "
                            End If
                            sqltext &= "[TaxExempt] = @TaxExempt "
                            ' The WHERE matches on the old number, so every Customer row holding
                            ' it is renamed, not just one.
                            sqltext &= "WHERE [AccountNumber] = @AccountNumber "
                        Else
                            ' The insert writes the same columns the update sets, keyed by the new
                            ' number, so a first-time account change creates the customer directly
                            ' under field 21.
                            sqltext = "INSERT INTO [Customer] ("
                            sqltext &= "[AccountNumber], [FirstName], [LastName], [Address], [Address2], "
                            sqltext &= "[City], [State], [Zip], [PhoneNumber], [FaxNumber], "
                            sqltext &= "[CustomDate1], [CreditLimit], [AccountBalance], [AccountTypeID], [Country], "
                            If m_PMSPartner = "FHCP" Then
                                sqltext &= "[StoreID], [AssessFinanceCharges], [LimitPurchase], [CustomText1], [CustomText2], [Notes], [CustomText5], [TaxExempt] "
                            Else
                                sqltext &= "[StoreID], [AssessFinanceCharges], [LimitPurchase], [CustomText1], [CustomText2], [Notes], [CustomNumber1], [TaxExempt] "

                            End If
                            sqltext &= ") VALUES ("
                            sqltext &= "@NewAccountNumber, @FirstName, @LastName, @Address, @Address2, "
                            sqltext &= "@City, @State, @Zip, @PhoneNumber, @FaxNumber, "
                            sqltext &= "@CustomDate1, @CreditLimit, @AccountBalance, @AccountTypeID, @Country, "
                            If m_PMSPartner = "FHCP" Then
                                sqltext &= "@StoreID, @AssessFinanceCharges, @LimitPurchase, @CustomText1, @CustomText2, @Notes, @CustomText5, @TaxExempt ) "
                            Else
                                sqltext &= "@StoreID, @AssessFinanceCharges, @LimitPurchase, @CustomText1, @CustomText2, @Notes, @CustomNumber1, @TaxExempt ) "
                            End If
                        End If

                        ' One parameter set serves both statement shapes. @AccountNumber is
                        ' referenced only by the UPDATE; the INSERT leaves it unused.
                        Using command As New SqlCommand()
                            Dim dob As Date
                            command.Connection = ConnObj
                            command.Transaction = sqlTrans
                            command.CommandText = sqltext
                            ' The DOB must parse and also fall after 12/31/1899. For example,
                            ' "6/1/1850" or a blank field both store 1/1/1900.
                            If IsDate(Elements(11)) AndAlso CDate(Elements(11)) > CDate("12/31/1899") Then
                                dob = CDate(Elements(11))
                            Else
                                dob = CDate("1/1/1900")
                            End If
                            With command.Parameters
                                .AddWithValue("@AccountNumber", Elements(0))
                                .AddWithValue("@FirstName", Elements(1))
                                .AddWithValue("@LastName", Elements(2))
                                .AddWithValue("@Address", Elements(3))
                                .AddWithValue("@Address2", Elements(4))
                                .AddWithValue("@City", Elements(5))
                                .AddWithValue("@State", Elements(6))
                                .AddWithValue("@Zip", Elements(7))
                                .AddWithValue("@PhoneNumber", Elements(8))
                                .AddWithValue("@FaxNumber", Elements(9))
                                .AddWithValue("@CustomDate1", dob)
                                ' Credit limit and balance are passed as the raw field strings, so
                                ' conversion to the column type is left to the server. A value it
                                ' cannot convert fails the statement and lands in the Catch below.
                                .AddWithValue("@CreditLimit", Elements(12))
                                .AddWithValue("@AccountBalance", Elements(13))
                                ' Uses the combined chargeable-and-active result from the top of
                                ' the method: Y and Y gives 1, any other combination gives 0.
                                If AccountType = "Y" Then
                                    .AddWithValue("@AccountTypeID", 1)
                                Else
                                    .AddWithValue("@AccountTypeID", 0)
                                End If
                                ' Country, store, finance charge and purchase limit columns get
                                ' fixed values, not values from the command.
                                .AddWithValue("@Country", "USA")
                                .AddWithValue("@StoreID", 0)
                                .AddWithValue("@AssessFinanceCharges", 0)
                                .AddWithValue("@LimitPurchase", 0)
                                .AddWithValue("@CustomText1", Elements(15)) 'HIPAA
                                .AddWithValue("@CustomText2", Elements(16)) 'EZCAP
                                .AddWithValue("@Notes", Elements(17))
                                ' The new number from field 21 feeds @NewAccountNumber in both the
                                ' UPDATE and the INSERT.
                                .AddWithValue("@NewAccountNumber", Elements(21))
                                If m_PMSPartner = "FHCP" Then
                                    .AddWithValue("@CustomText5", Elements(14)) 'MasterCustomer
                                Else
                                    .AddWithValue("@CustomNumber1", Elements(14)) 'MasterCustomer
                                End If
                                ' Field 18 is compared as given, not uppercased: "Y" stores 1 and
                                ' other values store 0.
                                If Elements(18) = "Y" Then 'Tax Exempt
                                    .AddWithValue("@TaxExempt", 1)
                                Else
                                    .AddWithValue("@TaxExempt", 0)
                                End If
                            End With
                            command.ExecuteNonQuery()
                            sqltext = String.Empty
                        End Using

                    Catch ex As Exception
                        ' Any failure in the counts or the write undoes this transaction's work
                        ' and logs the exception with its stack.
                        sqlTrans.Rollback()
                        mylogger.LogMessage(String.Format("ERROR! HandleChangeAccountNumber - in connection: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)
                    End Try

                    ' Commits the counts and the single write together once the Try block has
                    ' finished.
                    sqlTrans.Commit()
                End Using
            End If

            'update NLTransaction to change subaccount

            Call ChangeAccountNbrNLtables(Elements(0), Elements(21), Elements(14))

        Catch ex As Exception
            ' Catches parse errors, short field lists and connection failures; nothing is
            ' rethrown.
            mylogger.LogMessage(String.Format("ERROR! HandleChangeAccountNumber: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)
        End Try

    End Sub
    ''' <summary>
    ''' Moves references from OldAccount to NewAccount across five NL tables, each in its own
    ''' connection and transaction. A failure is rolled back and logged for that table only, and the
    ''' remaining tables are still updated, so the tables can end up partly changed. Each step
    ''' relies only on its parameters, so the steps can be reordered without affecting each other.
    ''' </summary>
    Private Sub ChangeAccountNbrNLtables(ByVal OldAccount As String, ByVal NewAccount As String, ByVal MasterAccount As String)
        Dim sqlTrans As SqlTransaction
        Dim sqltext As String
        Try
            'NLTransaction
            '-----------------
            mylogger.LogMessage(String.Format("ChangeAccountNbrNLtables: "), Logger.msgPriority.Low, EventLogEntryType.Information)

            Using ConnObj As New SqlConnection(connString)
                ConnObj.Open()
                sqlTrans = ConnObj.BeginTransaction
                Try
                    sqltext = "UPDATE [NLTransaction] SET "
                    sqltext &= "[SubAcct] = @NewAccount, "
                    ' Besides renaming the sub account, each moved transaction is repointed to
                    ' MasterAccount, overwriting whatever Account value it had.
                    sqltext &= "[Account] = @MasterAccount "
                    sqltext &= "WHERE [SubAcct] = @OldAccount "

                    Using command As New SqlCommand()
                        command.Connection = ConnObj
                        command.Transaction = sqlTrans
                        command.CommandText = sqltext
                        command.Parameters.AddWithValue("@NewAccount", NewAccount)
                        command.Parameters.AddWithValue("@MasterAccount", MasterAccount)
                        command.Parameters.AddWithValue("@OldAccount", OldAccount)
                        command.ExecuteNonQuery()
                        sqltext = String.Empty
                    End Using
                    sqlTrans.Commit()
                Catch ex As Exception
                    ' Only the NLTransaction update is undone here; processing continues with the
                    ' archive table.
                    sqlTrans.Rollback()
                    mylogger.LogMessage(String.Format("ERROR! ChangeAccountNbrNLtables UPDATE [NLTransaction] - in connection: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)
                End Try
            End Using

            'NLSSTxnArchive
            '---------------------------------------------------------------------------------------------------------
            Using ConnObj As New SqlConnection(connString)
                ConnObj.Open()
                sqlTrans = ConnObj.BeginTransaction
                Try
                    sqltext = "UPDATE [NLSSTxnArchive] SET "
                    ' Rewrites the account number inside the pipe-delimited transaction text.
                    ' Example: OldAccount 1001 and NewAccount 2002 turn "...|1001|..." into
                    ' "...|2002|...", while "|10010|" is left alone because the pipes must sit on
                    ' both sides.
                    sqltext &= "[txn_text] = replace(txn_text,'|' + @OldAccount + '|','|' + @NewAccount + '|') "
                    ' Limits the update to rows whose text contains the pipe-delimited old number,
                    ' so rows without it are not rewritten.
                    sqltext &= "WHERE [txn_text] like '%|' + @OldAccount + '|%' "

                    Using command As New SqlCommand()
                        command.Connection = ConnObj
                        command.Transaction = sqlTrans
                        command.CommandText = sqltext
                        command.Parameters.AddWithValue("@OldAccount", OldAccount)
                        command.Parameters.AddWithValue("@NewAccount", NewAccount)
                        command.ExecuteNonQuery()
                        sqltext = String.Empty
                    End Using
                    sqlTrans.Commit()
                Catch ex As Exception
                    sqlTrans.Rollback()
                    mylogger.LogMessage(String.Format("ERROR! ChangeAccountNbrNLtables UPDATE [NLSSTxnArchive] - in connection: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)
                End Try
            End Using

            'NLSSSigCap
            '----------------
            Using ConnObj As New SqlConnection(connString)
                ConnObj.Open()
                sqlTrans = ConnObj.BeginTransaction
                Try
                    sqltext = "UPDATE [NLSSSigCap] SET "
                    ' Signature capture rows keyed by customer account move to the new number.
                    sqltext &= "[CustAcct] = @NewAccount "
                    sqltext &= "WHERE [CustAcct] = @OldAccount "

                    Using command As New SqlCommand()
                        command.Connection = ConnObj
                        command.Transaction = sqlTrans
                        command.CommandText = sqltext
                        command.Parameters.AddWithValue("@NewAccount", NewAccount)
                        command.Parameters.AddWithValue("@OldAccount", OldAccount)
                        command.ExecuteNonQuery()
                        sqltext = String.Empty
                    End Using
                    sqlTrans.Commit()
                Catch ex As Exception
                    sqlTrans.Rollback()
                    mylogger.LogMessage(String.Format("ERROR! ChangeAccountNbrNLtables UPDATE [NLSSSigCap] - in connection: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)
                End Try
            End Using


            'NLSSFeedback  
            '--------------
            Using ConnObj As New SqlConnection(connString)
                ConnObj.Open()
                sqlTrans = ConnObj.BeginTransaction
                Try
                    sqltext = "UPDATE [NLSSFeedback] SET "
                    ' Feedback rows keyed by account number move to the new number.
                    sqltext &= "[Acct_nbr] = @NewAccount "
                    sqltext &= "WHERE [Acct_nbr] = @OldAccount "

                    Using command As New SqlCommand()
                        command.Connection = ConnObj
                        command.Transaction = sqlTrans
                        command.CommandText = sqltext
                        command.Parameters.AddWithValue("@NewAccount", NewAccount)
                        command.Parameters.AddWithValue("@OldAccount", OldAccount)
                        command.ExecuteNonQuery()
                        sqltext = String.Empty
                    End Using
                    sqlTrans.Commit()
                Catch ex As Exception
                    sqlTrans.Rollback()
                    mylogger.LogMessage(String.Format("ERROR! ChangeAccountNbrNLtables UPDATE [NLSSFeedback] - in connection: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)
                End Try
            End Using

            'NLSubAccount
            '--------------
            Using ConnObj As New SqlConnection(connString)
                ConnObj.Open()
                sqlTrans = ConnObj.BeginTransaction
                Try
                    sqltext = "UPDATE [NLSubAccount] SET "
                    ' Sub accounts whose master customer is the old account now point to the new
                    ' one, keeping master/sub links intact after the rename.
                    sqltext &= "[MasterCustomer] = @NewAccount "
                    sqltext &= "WHERE [MasterCustomer] = @OldAccount "

                    Using command As New SqlCommand()
                        command.Connection = ConnObj
                        command.Transaction = sqlTrans
                        command.CommandText = sqltext
                        command.Parameters.AddWithValue("@NewAccount", NewAccount)
                        command.Parameters.AddWithValue("@OldAccount", OldAccount)
                        command.ExecuteNonQuery()
                        sqltext = String.Empty
                    End Using
                    sqlTrans.Commit()
                Catch ex As Exception
                    sqlTrans.Rollback()
                    mylogger.LogMessage(String.Format("ERROR! ChangeAccountNbrNLtables UPDATE [NLSubAccount] - in connection: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)
                End Try
            End Using

        Catch ex As Exception
            mylogger.LogMessage(String.Format("ERROR! HandleChangeAccountNumber: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)

        End Try
    End Sub
    ''' <summary>
    ''' Retires the customer rows holding accountNumber by prefixing the last name with Disabled_
    ''' and zeroing the account type and credit limit. It runs in its own transaction on a separate
    ''' connection, and failures are logged, not thrown.
    ''' </summary>
    Private Sub DisableAccount(ByVal accountNumber As String)
        Dim sqlTrans As SqlTransaction
        Dim sqltext As String
        Try
            mylogger.LogMessage(String.Format("ChangeAccountNbrNLtables: "), Logger.msgPriority.Low, EventLogEntryType.Information)

            Using ConnObj As New SqlConnection(connString)
                ConnObj.Open()
                sqlTrans = ConnObj.BeginTransaction
                Try
                    sqltext = "UPDATE [Customer] SET "
                    sqltext &= "[LastName] = 'Disabled_' + LastName, "
                    sqltext &= "[AccountTypeID] = 0, "
                    sqltext &= "[CreditLimit] = 0 "
                    ' The not-like guard makes repeated calls harmless to the name: a row already
                    ' named "Disabled_Smith" is not changed to "Disabled_Disabled_Smith".
                    sqltext &= "WHERE [AccountNumber] = @AccountNumber and [LastName] not like 'Disabled_%' "

                    Using command As New SqlCommand()
                        command.Connection = ConnObj
                        command.Transaction = sqlTrans
                        command.CommandText = sqltext
                        command.Parameters.AddWithValue("@AccountNumber", accountNumber)
                        command.ExecuteNonQuery()
                        sqltext = String.Empty
                    End Using
                    sqlTrans.Commit()
                Catch ex As Exception
                    ' A failed disable is rolled back and logged, but the calling RNA path has no
                    ' way to see it and continues with the account change.
                    sqlTrans.Rollback()
                    mylogger.LogMessage(String.Format("ERROR! ChangeAccountNbrNLtables UPDATE [NLTransaction] - in connection: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)
                End Try
            End Using

        Catch ex As Exception
            mylogger.LogMessage(String.Format("ERROR! HandleChangeAccountNumber: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)

        End Try
    End Sub
#End Region


End Class
