' Handles an UpdateAR message held in the service's command buffer. It cuts the pipe-delimited
' payload out of the buffer and inserts or updates the Customer row keyed by field 0, all inside
' one SQL transaction. When field 20 lists account numbers, each listed account gets the main
' account's credit limit and balance and is linked to it through CustomText5 or CustomNumber1,
' chosen by m_PMSPartner. Accounts still linked to the main account but missing from the list are
' unlinked and zeroed, and each gets a zero-amount receivable plus a history row for its computed
' balance. Every command shares one connection and transaction, so a failure rolls back all
' changes; errors are logged rather than rethrown.
Imports System.ServiceProcess
Imports System.Data.SqlClient

Partial Public Class Auditor
    Inherits System.ServiceProcess.ServiceBase



    ''' <summary>
    ''' Takes its input from Me.commBuffer rather than from a parameter, and overwrites that field
    ''' with the cut-out payload, so the buffer no longer holds the raw message after the call.
    ''' Payload fields read: 0 account number, 1-9 name, address and phone data, 10 charge flag, 11
    ''' date, 12 credit limit, 13 balance, 14 link value, 17 notes, 20 optional list of dependent
    ''' accounts.
    ''' </summary>
    Private Sub HandleUpdateAR()
        Dim SQLCmd1 As SqlCommand
        Dim SQLCmd2 As SqlCommand
        Dim SQLCmd3 As SqlCommand
        Dim SQLCmd4 As SqlCommand
        Dim SQLCmd5 As SqlCommand
        Dim sqlQuery As String
        Dim sqlUPQuery As String
        Dim sqlCNT As Integer
        Dim chargeAccount As String
        Dim custDate As DateTime
        Dim parser As String()
        Dim CustIDs As String()
        Dim balance As Double
        Dim totalspent As Double
        Dim totalPaid As Double
        Dim DataSet1 As DataSet
        Dim SQLDA As SqlDataAdapter

        Try
            ' Drops everything up to and including "UpdateAR", plus the one character after it,
            ' which is normally the field separator. Example: "UpdateAR|A|B" has length 12 and the
            ' keyword at position 1, so Right keeps 12 - 1 - 8 = 3 characters, "A|B". If the
            ' keyword is absent, InStr gives 0 and the first eight characters are dropped instead.
            Me.commBuffer = Right(Me.commBuffer, Len(Me.commBuffer) - InStr(Me.commBuffer, "UpdateAR", CompareMethod.Binary) - 8)
            ' Keeps only the text before EOFMarker and also drops the single character just before
            ' it. If the marker is missing, InStr returns 0 and Left is asked for -2 characters.
            ' Left then throws ArgumentException, which the outer handler logs before any
            ' connection is opened.
            Me.commBuffer = Left(Me.commBuffer, InStr(Me.commBuffer, EOFMarker, CompareMethod.Binary) - 2)

            ' A space is put between each adjacent pair of bars, so an empty field arrives as " "
            ' rather than "". Example: "1001||Smith" becomes "1001| |Smith" and splits to {"1001",
            ' " ", "Smith"}. Replace does not rescan its own output, so in "|||" only the first
            ' pair is widened and one empty field remains.
            parser = Split(Replace(Me.commBuffer, "||", "| |"), "|")
            ' Field 10 is upper-cased, so both "y" and "Y" select AccountTypeID 1 below. A payload
            ' with fewer than 11 fields throws here, outside the transaction, and lands in the
            ' outer handler.
            chargeAccount = UCase(parser(10))

            mylogger.LogMessage(String.Format("HandleUpdateAR"), Logger.msgPriority.Medium, EventLogEntryType.Information)

            ' This one connection and the transaction begun below carry every statement in the
            ' method. Each command must set both Connection and Transaction, because SqlClient
            ' refuses to run a command on a connection with a pending local transaction unless the
            ' command is enlisted in it.
            Dim objConnection As New SqlConnection(connString)

            Try
                objConnection.Open()

                Dim SQLTrans As SqlTransaction
                SQLTrans = objConnection.BeginTransaction()

                Try

                    'Insert or Update CUSTOMER
                    mylogger.LogMessage(String.Format("HandleUpdateAR: Insert/Update CUSTOMER"), Logger.msgPriority.Low, EventLogEntryType.Information)
                    ' Check if entry exists in the Customer Table
                    SQLCmd1 = New SqlCommand()

                    Try
                        ' Insert or Update Customer Table
                        sqlQuery = "SELECT COUNT(*) FROM Customer WHERE AccountNumber = @AccountNumber"

                        SQLCmd1.Connection = objConnection
                        SQLCmd1.Transaction = SQLTrans
                        SQLCmd1.CommandText = sqlQuery

                        SQLCmd1.Parameters.AddWithValue("@AccountNumber", parser(0))

                        ' COUNT(*) always returns exactly one row, so the scalar is never DBNull
                        ' and CInt needs no guard.
                        sqlCNT = CInt(SQLCmd1.ExecuteScalar())
                        sqlQuery = String.Empty
                    Finally
                        If Not SQLCmd1 Is Nothing Then
                            SQLCmd1.Dispose()
                        End If
                    End Try

                    ' Any count above zero selects UPDATE and zero selects INSERT. Both statements
                    ' bind the same parameter block below, so a column added to one must also be
                    ' added to the other and to that block.
                    If sqlCNT > 0 Then
                        sqlQuery = "UPDATE [Customer] SET "
                        sqlQuery += "[AccountNumber] = @AccountNumber, "
                        sqlQuery += "[FirstName] = @FirstName, "
                        sqlQuery += "[LastName] = @LastName, "
                        sqlQuery += "[Address] = @Address, "
                        sqlQuery += "[Address2] = @Address2, "
                        sqlQuery += "[City] = @City, "
                        sqlQuery += "[State] = @State, "
                        sqlQuery += "[Zip] = @Zip, "
                        sqlQuery += "[PhoneNumber] = @PhoneNumber, "
                        sqlQuery += "[FaxNumber] = @FaxNumber, "
                        sqlQuery += "[CustomDate1] = @CustomDate1, "
                        sqlQuery += "[CreditLimit] = @CreditLimit, "
                        sqlQuery += "[AccountBalance] = @AccountBalance, "
                        sqlQuery += "[AccountTypeID] = @AccountTypeID, "
                        sqlQuery += "[Country] = @Country, "
                        sqlQuery += "[StoreID] = @StoreID, "
                        sqlQuery += "[AssessFinanceCharges] = @AssessFinanceCharges, "
                        sqlQuery += "[LimitPurchase] = @LimitPurchase, "
                        sqlQuery += "[Notes] = @Notes, "
                        ' Every statement in this method picks the link column by this same test:
                        ' CustomText5 when m_PMSPartner equals "FHCP", CustomNumber1 otherwise.
                        ' The column name in the SQL text and the parameter bound later must come
                        ' from the same branch. Otherwise the server reports an undeclared
                        ' variable and the whole transaction rolls back.
                        If m_PMSPartner = "FHCP" Then
                            sqlQuery += "[CustomText5] = @CustomText5 "
                        Else
                            sqlQuery += "[CustomNumber1] = @CustomNumber1 "
                        End If
                        sqlQuery += "WHERE [AccountNumber] = @AccountNumber "
                    Else
                        sqlQuery = "INSERT INTO [Customer] ("
                        sqlQuery += "[AccountNumber], [FirstName], [LastName], [Address], [Address2], "
                        sqlQuery += "[City], [State], [Zip], [PhoneNumber], [FaxNumber], "
                        sqlQuery += "[CustomDate1], [CreditLimit], [AccountBalance], [AccountTypeID], [Country], "
                        If m_PMSPartner = "FHCP" Then
                            sqlQuery += "[StoreID], [AssessFinanceCharges], [LimitPurchase], [Notes], [CustomText5] "
                        Else
                            sqlQuery += "[StoreID], [AssessFinanceCharges], [LimitPurchase], [Notes], [CustomNumber1] "
                        End If
                        sqlQuery += ") VALUES ("
                        sqlQuery += "@AccountNumber, @FirstName, @LastName, @Address, @Address2, "
                        sqlQuery += "@City, @State, @Zip, @PhoneNumber, @FaxNumber, "
                        sqlQuery += "@CustomDate1, @CreditLimit, @AccountBalance, @AccountTypeID, @Country, "
                        If m_PMSPartner = "FHCP" Then
                            sqlQuery += "@StoreID, @AssessFinanceCharges, @LimitPurchase, @Notes, @CustomText5 ) "
                        Else
                            sqlQuery += "@StoreID, @AssessFinanceCharges, @LimitPurchase, @Notes, @CustomNumber1 ) "
                        End If
                    End If

                    SQLCmd2 = New SqlCommand()

                    Try
                        SQLCmd2.Connection = objConnection
                        SQLCmd2.Transaction = SQLTrans
                        SQLCmd2.CommandText = sqlQuery

                        ' An unparseable date becomes 1/1/1900, as on the SendCust path.
                        If IsDate(parser(11)) Then
                            custDate = CDate(parser(11))
                        Else
                            custDate = CDate("1/1/1900")
                        End If

                        ' AddWithValue infers the SQL type from the .NET value, so text fields
                        ' such as credit limit and balance reach the server as strings. Any
                        ' conversion to the column's type happens there, and a conversion error
                        ' raises a SqlException that rolls back the transaction.
                        With SQLCmd2.Parameters
                            .AddWithValue("@AccountNumber", parser(0))
                            .AddWithValue("@FirstName", parser(1))
                            .AddWithValue("@LastName", parser(2))
                            .AddWithValue("@Address", parser(3))
                            .AddWithValue("@Address2", parser(4))
                            .AddWithValue("@City", parser(5))
                            .AddWithValue("@State", parser(6))
                            .AddWithValue("@Zip", parser(7))
                            .AddWithValue("@PhoneNumber", parser(8))
                            .AddWithValue("@FaxNumber", parser(9))
                            .AddWithValue("@CustomDate1", custDate)
                            .AddWithValue("@CreditLimit", parser(12))
                            .AddWithValue("@AccountBalance", parser(13))
                            If (chargeAccount = "Y") Then
                                .AddWithValue("@AccountTypeID", 1)
                            Else
                                .AddWithValue("@AccountTypeID", 0)
                            End If
                            ' Country, store, finance-charge and purchase-limit columns get these
                            ' fixed values whatever the payload carries.
                            .AddWithValue("@Country", "USA")
                            .AddWithValue("@StoreID", 0)
                            .AddWithValue("@AssessFinanceCharges", 0)
                            .AddWithValue("@LimitPurchase", 0)
                            ' Reading field 17 means the payload needs at least 18 fields. A
                            ' shorter one throws IndexOutOfRangeException inside the transaction,
                            ' after the existence check has run, and everything rolls back.
                            .AddWithValue("@Notes", parser(17))

                            If m_PMSPartner = "FHCP" Then
                                .AddWithValue("@CustomText5", parser(14))
                            Else
                                .AddWithValue("@CustomNumber1", parser(14))
                            End If

                        End With

                        SQLCmd2.ExecuteNonQuery()
                        sqlQuery = String.Empty

                    Finally
                        If Not SQLCmd2 Is Nothing Then
                            SQLCmd2.Dispose()
                        End If
                    End Try

                    ' Field 20 is optional, and payloads with 20 or fewer fields skip the
                    ' dependent-account handling. An empty field 20 that sat between two bars
                    ' arrives as a single space after the replace above. It passes the length
                    ' check and yields one ID, which Trim reduces to an empty string.
                    If parser.Length > 20 Then
                        If parser(20).Length > 0 Then
                            ' Example: "1002, 1003" splits to {"1002", " 1003"}; the update loop
                            ' trims each entry before using it as an account number.
                            CustIDs = Split(parser(20), ",")

                            ' Each listed account gets the main account's credit limit and
                            ' balance. It is linked to the main account by writing the main
                            ' account number, field 0, into the partner's link column.
                            sqlQuery = "UPDATE Customer SET "
                            sqlQuery += "[CreditLimit] = @CreditLimit, "
                            sqlQuery += "[AccountBalance] = @AccountBalance, "
                            sqlQuery += "[StoreID] = @StoreID, "
                            sqlQuery += "[AssessFinanceCharges] = @AssessFinanceCharges, "
                            sqlQuery += "[LimitPurchase] = @LimitPurchase, "
                            If m_PMSPartner = "FHCP" Then
                                sqlQuery += "[CustomText5] = @CustomText5 "
                            Else
                                sqlQuery += "[CustomNumber1] = @CustomNumber1 "
                            End If
                            sqlQuery += "WHERE [AccountNumber] = @AccountNumber "

                            ' Runs one UPDATE per listed account. A listed number with no Customer
                            ' row matches nothing and raises no error.
                            For i As Integer = 0 To CustIDs.Length - 1
                                SQLCmd2 = New SqlCommand()

                                Try
                                    SQLCmd2.Connection = objConnection
                                    SQLCmd2.Transaction = SQLTrans
                                    SQLCmd2.CommandText = sqlQuery

                                    With SQLCmd2.Parameters
                                        .AddWithValue("@CreditLimit", parser(12))
                                        .AddWithValue("@AccountBalance", parser(13))
                                        .AddWithValue("@StoreID", 0)
                                        .AddWithValue("@AssessFinanceCharges", 0)
                                        .AddWithValue("@LimitPurchase", 0)
                                        If m_PMSPartner = "FHCP" Then
                                            .AddWithValue("@CustomText5", parser(0))
                                        Else
                                            .AddWithValue("@CustomNumber1", parser(0))
                                        End If
                                        .AddWithValue("@AccountNumber", Trim(CustIDs(i)))
                                    End With

                                    SQLCmd2.ExecuteNonQuery()

                                Finally
                                    If Not SQLCmd2 Is Nothing Then
                                        SQLCmd2.Dispose()
                                    End If
                                End Try
                            Next


                            sqlQuery = String.Empty

                            SQLDA = New SqlDataAdapter()
                            DataSet1 = New DataSet()

                            ' Finds accounts still linked to the main account that are neither in
                            ' the current list nor the main account itself; these are unlinked and
                            ' zeroed below.
                            If m_PMSPartner = "FHCP" Then
                                sqlQuery = "SELECT * FROM Customer WHERE CustomText5 = @CustomText5 "
                            Else
                                sqlQuery = "SELECT * FROM Customer WHERE CustomNumber1 = @CustomNumber1 "
                            End If
                            Dim notInParams As New List(Of String)
                            For idx As Integer = 0 To CustIDs.Length - 1
                                ' Builds one named parameter per listed ID for the NOT IN list;
                                ' two IDs give "NOT IN (@NotInID0, @NotInID1)". The list is never
                                ' empty, because splitting a non-empty field 20 gives at least one
                                ' element.
                                notInParams.Add("@NotInID" & idx)
                            Next
                            sqlQuery = sqlQuery & "AND AccountNumber NOT IN (" & String.Join(", ", notInParams) & ") "
                            sqlQuery = sqlQuery & "AND AccountNumber <> @AccountNumber "

                            SQLCmd5 = New SqlCommand()

                            Try
                                SQLCmd5.Connection = objConnection
                                SQLCmd5.Transaction = SQLTrans
                                SQLCmd5.CommandText = sqlQuery

                                If m_PMSPartner = "FHCP" Then
                                    SQLCmd5.Parameters.AddWithValue("@CustomText5", parser(0))
                                Else
                                    SQLCmd5.Parameters.AddWithValue("@CustomNumber1", parser(0))
                                End If
                                SQLCmd5.Parameters.AddWithValue("@AccountNumber", parser(0))
                                For idx As Integer = 0 To CustIDs.Length - 1
                                    ' Here every space is removed, not just the outer ones that
                                    ' Trim strips in the update loop. For an ID with inner spaces,
                                    ' the two comparisons therefore use different strings.
                                    SQLCmd5.Parameters.AddWithValue("@NotInID" & idx, Replace(CustIDs(idx), " ", ""))
                                Next

                                SQLDA.SelectCommand = SQLCmd5
                                ' Fill loads the matches into Tables(0); when nothing matches, the
                                ' row loop below runs zero times.
                                SQLDA.Fill(DataSet1)
                                SQLDA = Nothing

                            Finally
                                If Not SQLCmd5 Is Nothing Then
                                    SQLCmd5.Dispose()
                                End If
                            End Try


                            sqlQuery = String.Empty
                            ' The totals are reassigned for every row below, so these lines only
                            ' set starting values.
                            totalspent = 0
                            totalPaid = 0
                            balance = 0

                            ' DataSet1 was created just above, so this outer test always passes.
                            If (Not DataSet1 Is Nothing) Then
                                If (Not DataSet1.Tables(0) Is Nothing) Then
                                    ' For each former dependent: compute its outstanding balance,
                                    ' unlink it and zero it, then write a receivable and a history
                                    ' row that offset that balance.
                                    For Each row As DataRow In DataSet1.Tables(0).Rows
                                        SQLCmd1 = New SqlCommand()

                                        Try
                                            sqlQuery = "SELECT COALESCE(SUM(OriginalAmount),0) FROM [AccountReceivable] WHERE CustomerID = @CustID "
                                            SQLCmd1.CommandText = sqlQuery
                                            SQLCmd1.Parameters.AddWithValue("@CustID", row("ID"))
                                            SQLCmd1.Connection = objConnection
                                            SQLCmd1.Transaction = SQLTrans
                                            ' COALESCE turns a SUM over no rows into 0, so a
                                            ' customer with no receivables yields 0 instead of
                                            ' DBNull, which CDbl could not convert.
                                            totalspent = CDbl(SQLCmd1.ExecuteScalar())
                                            sqlQuery = String.Empty
                                        Finally
                                            If Not SQLCmd1 Is Nothing Then
                                                SQLCmd1.Dispose()
                                            End If
                                        End Try

                                        SQLCmd2 = New SqlCommand()

                                        Try
                                            ' Payments are summed through the customer's
                                            ' receivable IDs, because the history rows reference
                                            ' receivables rather than customers.
                                            sqlQuery = "SELECT COALESCE(SUM(Amount),0) FROM [AccountReceivableHistory] WHERE AccountReceivableId IN ( "
                                            sqlQuery += "SELECT ID FROM AccountReceivable WHERE CustomerID = @CustID) "
                                            SQLCmd2.CommandText = sqlQuery
                                            SQLCmd2.Parameters.AddWithValue("@CustID", row("ID"))
                                            SQLCmd2.Connection = objConnection
                                            SQLCmd2.Transaction = SQLTrans

                                            totalPaid = CDbl(SQLCmd2.ExecuteScalar())
                                            sqlQuery = String.Empty
                                        Finally
                                            If Not SQLCmd2 Is Nothing Then
                                                SQLCmd2.Dispose()
                                            End If
                                        End Try

                                        ' Example: receivables of 150 and payments of 100 give a
                                        ' balance of 50. The history row below then adds 50
                                        ' against a new receivable whose OriginalAmount is 0. Both
                                        ' sums become 150, so recomputing the same way gives 0. An
                                        ' overpaid account yields a negative balance, which is
                                        ' written the same way.
                                        balance = totalspent - totalPaid


                                        SQLCmd4 = New SqlCommand()

                                        Try
                                            ' Clears the link column, AccountBalance and
                                            ' AccountTypeID. The row is matched on account number,
                                            ' while the sums above used the row's ID.
                                            sqlQuery = "UPDATE Customer SET "
                                            If m_PMSPartner = "FHCP" Then
                                                sqlQuery += "[CustomText5] = @CustomText5, "
                                            Else
                                                sqlQuery += "[CustomNumber1] = @CustomNumber1, "
                                            End If
                                            sqlQuery += "[AccountBalance] = @AccountBalance, "
                                            sqlQuery += "[AccountTypeID] = @AccountTypeID "
                                            sqlQuery += "WHERE [AccountNumber] = @AccountNumber "

                                            SQLCmd4.Connection = objConnection
                                            SQLCmd4.Transaction = SQLTrans

                                            SQLCmd4.CommandText = sqlQuery

                                            With SQLCmd4.Parameters
                                                If m_PMSPartner = "FHCP" Then
                                                    .AddWithValue("@CustomText5", 0)
                                                Else
                                                    .AddWithValue("@CustomNumber1", 0)
                                                End If
                                                .AddWithValue("@AccountBalance", 0)
                                                .AddWithValue("@AccountTypeID", 0)
                                                .AddWithValue("@AccountNumber", row("AccountNumber"))
                                            End With

                                            SQLCmd4.ExecuteNonQuery()
                                        Finally
                                            If Not SQLCmd4 Is Nothing Then
                                                SQLCmd4.Dispose()
                                            End If
                                        End Try

                                        mylogger.LogMessage(String.Format("HandleUpdateAR: Insert ACCOUNTRECEIVABLE"), Logger.msgPriority.Low, EventLogEntryType.Information)
                                        Dim historyType As Integer = 0
                                        ' Batch number, cashier ID and history type are fixed
                                        ' values here, not looked up from existing data.
                                        Dim LatestARID As Double = 0
                                        Dim LatestBatchNumber As Double = 0
                                        Dim LatestCashierID As Integer = -99
                                        Dim LatestDate As DateTime
                                        ' This one timestamp, taken once per former dependent,
                                        ' serves as the receivable's Date, the source of its
                                        ' DueDate and the history row's Date.
                                        LatestDate = System.DateTime.Now()
                                        Dim Note As String = "No longer dependent acct. Balances to zero."


                                        ' A receivable row that adds no amount. The history row
                                        ' below takes the computed balance off it, which brings
                                        ' the account to zero.
                                        SQLCmd3 = New SqlCommand()

                                        Try
                                            sqlQuery = "INSERT INTO [AccountReceivable] ([StoreID], [CustomerID], [Date], [DueDate], [OriginalAmount], [TransactionNumber], "
                                            sqlQuery += "[Type], [Balance]) "
                                            sqlQuery += "Values (@StoreID, @CustomerID, @Date, @DueDate, @OriginalAmount, @TransactionNumber, "
                                            sqlQuery += "@Type, @Balance ) "
                                            sqlUPQuery = "SELECT SCOPE_IDENTITY() as ARID"
                                            ' The INSERT and SELECT SCOPE_IDENTITY() run as one
                                            ' batch. The returned ID is therefore the identity
                                            ' made by this insert in this scope, not one made by a
                                            ' trigger or another session.
                                            SQLCmd3.CommandText = sqlQuery & "; " & sqlUPQuery

                                            SQLCmd3.Connection = objConnection
                                            SQLCmd3.Transaction = SQLTrans

                                            With SQLCmd3.Parameters
                                                .Clear()
                                                .AddWithValue("@StoreID", 0)
                                                .AddWithValue("@CustomerID", row("ID"))
                                                .AddWithValue("@Date", LatestDate)
                                                ' DueDate is sent as the current culture's short
                                                ' date text, so the time part is dropped and the
                                                ' server must parse that text.
                                                .AddWithValue("@DueDate", LatestDate.ToShortDateString())
                                                .AddWithValue("@OriginalAmount", 0)
                                                .AddWithValue("@TransactionNumber", 0)
                                                .AddWithValue("@Type", 2)
                                                .AddWithValue("@Balance", 0)
                                            End With

                                            ' SCOPE_IDENTITY() returns a decimal, and CDbl
                                            ' converts it for the history row's
                                            ' AccountReceivableID.
                                            LatestARID = CDbl(SQLCmd3.ExecuteScalar())

                                            sqlQuery = String.Empty
                                            sqlUPQuery = String.Empty
                                        Finally
                                            If Not SQLCmd3 Is Nothing Then
                                                SQLCmd3.Dispose()
                                            End If
                                        End Try

                                        ' Insert into AccountReceivableHistory
                                        mylogger.LogMessage(String.Format("HandleUpdateAR: Insert ACCOUNTRECEIVABLEHISTORY"), Logger.msgPriority.Low, EventLogEntryType.Information)

                                        ' A history row for the computed balance on the new receivable,
                                        ' carrying the fixed note.
                                        Dim SQLCmd6 As SqlCommand = New SqlCommand()

                                        Try
                                            sqlQuery = "INSERT INTO [AccountReceivableHistory] ([StoreID], [AccountReceivableID], [BatchNumber], [Amount], [PaymentID], [Comment], "
                                            sqlQuery += "[CashierID], [Date], [HistoryType], [TransferArID], [ReasonCodeID], [RemoteStoreID], [RemotePaymentID]) "
                                            sqlQuery += "Values (@StoreID, @AccountReceivableID, @BatchNumber, @Amount, @PaymentID, @Comment, "
                                            sqlQuery += "@CashierID, @Date, @HistoryType, @TransferArID, @ReasonCodeID, @RemoteStoreID, @RemotePaymentID ) "
                                            SQLCmd6.CommandText = sqlQuery

                                            SQLCmd6.Connection = objConnection
                                            SQLCmd6.Transaction = SQLTrans

                                            With SQLCmd6.Parameters
                                                .Clear()
                                                .AddWithValue("@StoreID", 0)
                                                .AddWithValue("@AccountReceivableID", LatestARID)
                                                .AddWithValue("@BatchNumber", LatestBatchNumber)
                                                ' The computed balance is written unchanged; see the
                                                ' worked example at the balance calculation.
                                                .AddWithValue("@Amount", balance)
                                                .AddWithValue("@PaymentID", 0)
                                                .AddWithValue("@Comment", Note)
                                                .AddWithValue("@CashierID", LatestCashierID)
                                                .AddWithValue("@Date", LatestDate)
                                                .AddWithValue("@HistoryType", historyType)
                                                .AddWithValue("@TransferArID", 0)
                                                .AddWithValue("@ReasonCodeID", 11)
                                                .AddWithValue("@RemoteStoreID", 0)
                                                .AddWithValue("@RemotePaymentID", 0)
                                            End With

                                            SQLCmd6.ExecuteNonQuery()
                                            sqlQuery = String.Empty
                                        Finally
                                            If Not SQLCmd6 Is Nothing Then
                                                SQLCmd6.Dispose()
                                            End If
                                        End Try
                                    Next
                                End If
                            End If

                        End If
                    End If
                    ' Reached only when every statement succeeded. The customer insert or update,
                    ' the dependent updates and all unlink records commit together.
                    SQLTrans.Commit()
                Catch ex As Exception
                    ' Any failure inside the transaction, including a missing payload field,
                    ' undoes every statement run so far. The error is logged and not rethrown, so
                    ' the method returns normally.
                    SQLTrans.Rollback()
                    mylogger.LogMessage(String.Format("ERROR! HandleUpdateAR - in connection: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)
                End Try

            Finally
                If Not objConnection Is Nothing Then
                    ' Disposing the connection also closes it, on both success and failure.
                    objConnection.Dispose()
                End If
            End Try


        Catch ex As Exception
            ' Catches failures outside the transaction: a malformed buffer, too few fields for the
            ' charge flag, a connection that cannot open, or a rollback that itself throws.
            mylogger.LogMessage(String.Format("ERROR! HandleUpdateAR: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)
        End Try

    End Sub


End Class
