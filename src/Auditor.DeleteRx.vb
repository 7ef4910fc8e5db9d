' Processes a "DeleteRx" message held in the shared commBuffer. It cuts the command prefix and end
' marker from the buffer, splits the pipe-delimited record into fields, and reads each field by a
' fixed position. If posSystem is "CashierLive", the record goes to a web service. Otherwise, a
' single SQL transaction marks the matching item inactive and then inserts or updates the customer
' account. Failures are logged and never rethrown, and the SQL path rolls back first.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports NLRegTalk
Imports System.Net

Imports System.Data.OleDb


Imports System.Security
Imports System.Security.Cryptography


Partial Public Class Auditor
    Inherits System.ServiceProcess.ServiceBase


#Region "Partial Handlers"

    Private Sub HandleDeleteRx()
        Try
            ' InStr is 1-based, so removing InStr + 8 characters from the left drops everything
            ' through "DeleteRx" plus one more character. For "XXDeleteRx|a|b" (14 chars), InStr
            ' is 3, Right keeps 14-3-8 = 3 characters, giving "a|b".
            commBuffer = Right(commBuffer, Len(commBuffer) - InStr(commBuffer, "DeleteRx") - 8)

            ' Keeps text ending two characters before EOFMarker, so the character just before the
            ' marker is dropped as well. If the marker is absent, InStr returns 0, the length
            ' becomes -2 and Left raises an error, which the outer Catch logs.
            commBuffer = Left(commBuffer, InStr(commBuffer, EOFMarker) - 2)
            ' Widening "||" to "| |" turns each empty field into a single space, so "a||b" splits
            ' into "a", " ", "b". Every field below is read by its fixed position in this array.
            Dim aryDeletedRx() As String = Split(Replace(commBuffer, "||", "| |"), "|")

            ' Field 8 is the base lookup code. A record with fewer than nine fields throws here,
            ' which ends the whole handler through the outer Catch.
            Dim strDeletedNDC As String = aryDeletedRx(8)

            Dim sMod10CheckDigit As String = Mod10CheckDigit(strDeletedNDC)
            ' The check digit is always computed but is cleared when m_AddCheckDigit is off. Both
            ' paths then use the bare field 8 as the lookup code.
            If Not m_AddCheckDigit Then sMod10CheckDigit = ""

            mylogger.LogMessage(String.Format("HandleDeleteRx"), Logger.msgPriority.Medium, EventLogEntryType.Information)
            If posSystem = "CashierLive" Then
                ' This setting is process-wide on ServicePointManager, so it also applies to every
                ' later HTTPS call made from this service.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                ' TLS 1.2 

                Dim WS As New AuditorWS.Auditor
                WS.Url = m_WebServiceURL
                Dim oSendRx As New AuditorWS.SendRx
                Dim oSendRxResponse As New AuditorWS.SendRx_Response
                Try
                    With oSendRx
                        .blnChargeAccount = YNtobln(aryDeletedRx(19))
                        ' Each *Specified flag is set so that XML serialization emits the matching
                        ' optional value type. Without it, the value would be left out of the
                        ' request.
                        .blnChargeAccountSpecified = True
                        .blnEZCap = YNtobln(aryDeletedRx(25))
                        .blnEZCapSpecified = True
                        .blnHIPAA = YNtobln(aryDeletedRx(24))
                        .blnHIPAASpecified = True
                        ' Unparseable or blank dates fall back to today's date rather than failing
                        ' the submission.
                        If IsDate(aryDeletedRx(20)) Then .dDate = aryDeletedRx(20) Else .dDate = Today
                        .dDateSpecified = True
                        If IsDate(aryDeletedRx(3)) Then .dDateFilled = aryDeletedRx(3) Else .dDateFilled = Today
                        .dDateFilledSpecified = True
                        ' Non-numeric amounts, including the " " that the split makes from an
                        ' empty field, are sent as 0.
                        If IsNumeric(aryDeletedRx(22)) Then .numBalance = aryDeletedRx(22) Else .numBalance = 0
                        .numBalanceSpecified = True
                        ' Cost is an optional 27th field. With 26 or fewer fields, numCost is
                        ' never set and its Specified flag stays unset, so it is omitted.
                        If aryDeletedRx.Length > 26 Then
                            If IsNumeric(aryDeletedRx(26)) Then .numCost = aryDeletedRx(26) Else .numCost = 0
                            .numCostSpecified = True
                        End If
                        If IsNumeric(aryDeletedRx(21)) Then .numCreditLimit = aryDeletedRx(21) Else .numCreditLimit = 0
                        .numCreditLimitSpecified = True
                        If IsNumeric(aryDeletedRx(7)) Then .numPatientResp = aryDeletedRx(7) Else .numPatientResp = 0
                        .numPatientRespSpecified = True
                        If IsNumeric(aryDeletedRx(6)) Then .numTotalPrice = aryDeletedRx(6) Else .numTotalPrice = 0
                        .numTotalPriceSpecified = True
                        .sAccount = aryDeletedRx(2)
                        .sAddress1 = aryDeletedRx(12)
                        .sAddress2 = aryDeletedRx(13)
                        .sCity = aryDeletedRx(14)
                        .sFirstName = aryDeletedRx(10)
                        .sLastName = aryDeletedRx(11)
                        ' The lookup code here equals the ItemLookupCode used by the SQL path, so
                        ' both paths identify the same item.
                        .sLookupCode = aryDeletedRx(8) & sMod10CheckDigit
                        .sMasterAccount = aryDeletedRx(9)
                        .sNDC = aryDeletedRx(4)
                        .sPhone1 = aryDeletedRx(17)
                        .sPhone2 = aryDeletedRx(18)
                        ' Quantity is always sent as 1, whatever the record contains.
                        .sQty = 1
                        .sRefill = aryDeletedRx(1)
                        .sRowID = aryDeletedRx(23)
                        .sRx = aryDeletedRx(0)
                        .sState = aryDeletedRx(15)
                        .sZip = aryDeletedRx(16)
                    End With
                    ' The response is stored but not examined further. Web service errors are
                    ' logged by the inner Catch, so they never reach the outer one.
                    oSendRxResponse = WS.SubmitDeleteRx(m_StoreID, True, m_StoreKey, oSendRx)
                Catch ex As Exception
                    mylogger.LogMessage(String.Format("ERROR! HandleDeleteRx - WS: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)
                End Try
            Else
                ' use SQL direct to update the system database
                Using myCon As New SqlConnection(connString)
                    myCon.Open()
                    ' One transaction covers both the item deactivation and the customer write, so
                    ' either both persist or neither does.
                    Dim myTrans As SqlTransaction = myCon.BeginTransaction()
                    Try
                        Dim sSql As String

                        mylogger.LogMessage(String.Format("HandleDeleteRx: Delete from ITEM"), Logger.msgPriority.Low, EventLogEntryType.Information)

                        Using myCmdItemDelete As New SqlCommand
                            ' The item is flagged Inactive rather than removed. The row stays, and
                            ' only its Inactive column changes.
                            sSql = "UPDATE [Item] SET [Inactive] = 1 WHERE ItemLookupCode = @Item "

                            myCmdItemDelete.CommandText = sSql
                            myCmdItemDelete.Connection = myCon
                            myCmdItemDelete.Transaction = myTrans
                            myCmdItemDelete.Parameters.AddWithValue("@Item", aryDeletedRx(8) & sMod10CheckDigit)
                            ' iDelete1 receives the number of rows matched. It is 0 when no item
                            ' has this lookup code, which is not treated as an error.
                            iDelete1 = myCmdItemDelete.ExecuteNonQuery()

                            sSql = String.Empty
                        End Using

                        Dim myAcctNum As String
                        ' Message format "V1" (compared case-insensitively) keys the customer by
                        ' field 9. Every other format uses field 2.
                        If m_MessageFormat.ToUpper = "V1" Then myAcctNum = aryDeletedRx(9) Else myAcctNum = aryDeletedRx(2)

                        '==============================================================================================================================================================
                        ' start INSERT/UPDATE customer
                        mylogger.LogMessage(String.Format("HandleDeleteRx: Insert/Update CUSTOMER"), Logger.msgPriority.Low, EventLogEntryType.Information)

                        Dim iCustCount As Integer
                        sSql = "SELECT COUNT(*) FROM Customer WHERE [AccountNumber] = @AccountNumber "
                        Dim iCustType As Integer

                        Using myCmd1 As New SqlCommand
                            myCmd1.Connection = myCon
                            myCmd1.CommandText = sSql
                            myCmd1.Transaction = myTrans
                            myCmd1.Parameters.AddWithValue("@AccountNumber", myAcctNum)
                            ' ExecuteScalar returns an Object holding the count, which is
                            ' converted implicitly to Integer.
                            iCustCount = myCmd1.ExecuteScalar()

                            sSql = String.Empty
                        End Using

                        ' The existence check decides the statement. An account with any existing
                        ' row is updated in place, and otherwise a new row is inserted.
                        If iCustCount > 0 Then
                            sSql = "UPDATE Customer SET "
                            sSql &= "[AccountNumber]=@AccountNumber, [FirstName]=@FirstName, [LastName]=@LastName, [Address]=@Address, [Address2]=@Address2, "
                            sSql &= "[City]=@City, [State]=@State, [Zip]=@Zip, [PhoneNumber]=@PhoneNumber, [FaxNumber]=@FaxNumber, "
                            sSql &= "[AccountTypeID]=@AccountTypeID, [CustomDate1]=@CustomDate1, [CreditLimit]=@CreditLimit, [AccountBalance]=@AccountBalance, [Country]=@Country, "
                            sSql &= "[StoreID]=@StoreID, [AssessFinanceCharges]=@AssessFinanceCharges, [LimitPurchase]=@LimitPurchase "
                            sSql &= "WHERE [AccountNumber] = @AccountNumber"
                        Else
                            ' The INSERT also fills many columns that the UPDATE leaves untouched.
                            ' Their parameters are added only in the iCustCount = 0 branch below,
                            ' so both statements find every placeholder they reference.
                            sSql = "INSERT INTO Customer ( "
                            sSql &= "[AccountNumber], [FirstName], [LastName], [Address], [Address2], "
                            sSql &= "[City], [State], [Zip], [PhoneNumber], [FaxNumber], "
                            sSql &= "[AccountTypeID], [CustomDate1], [CreditLimit], [AccountBalance], [Country], "
                            sSql &= "[StoreID], [AssessFinanceCharges], [LimitPurchase], [Company], [CustomNumber1], "
                            sSql &= "[CustomNumber2], [CustomNumber3], [CustomNumber4], [CustomNumber5], [CustomText1], "
                            sSql &= "[CustomText2], [CustomText3], [CustomText4], [CustomText5], [GlobalCustomer], "
                            sSql &= "[HQID], [LastClosingBalance], [PrimaryShipToID], [LayawayCustomer], [Employee], "
                            sSql &= "[TotalSales], [LastVisit], [TotalSavings], [CurrentDiscount], [PriceLevel], "
                            sSql &= "[TaxExempt], [Title], [EmailAddress], [TaxNumber], [PictureName], "
                            sSql &= "[DefaultShippingServiceID], [CashierID], [SalesRepID] "
                            sSql &= ") VALUES ( "
                            sSql &= "@AccountNumber, @FirstName, @LastName, @Address, @Address2, "
                            sSql &= "@City, @State, @Zip, @PhoneNumber, @FaxNumber, "
                            sSql &= "@AccountTypeID, @CustomDate1, @CreditLimit, @AccountBalance, @Country, "
                            sSql &= "@StoreID, @AssessFinanceCharges, @LimitPurchase, @Company, @CustomNumber1, "
                            sSql &= "@CustomNumber2, @CustomNumber3, @CustomNumber4, @CustomNumber5, @CustomText1, "
                            sSql &= "@CustomText2, @CustomText3, @CustomText4, @CustomText5, @GlobalCustomer, "
                            sSql &= "@HQID, @LastClosingBalance, @PrimaryShipToID, @LayawayCustomer, @Employee, "
                            sSql &= "@TotalSales, @LastVisit, @TotalSavings, @CurrentDiscount, @PriceLevel, "
                            sSql &= "@TaxExempt, @Title, @EmailAddress, @TaxNumber, @PictureName, "
                            sSql &= "@DefaultShippingServiceID, @CashierID, @SalesRepID )"
                        End If


                        ' The account type comes from the same field 19 charge flag that the web
                        ' path sends. "Y" in any case gives 1, and anything else gives 0.
                        If UCase(aryDeletedRx(19)) = "Y" Then
                            iCustType = 1
                        Else
                            iCustType = 0
                        End If

                        Dim dtCustDate As Date
                        ' A date is kept only if it parses and falls after 12/31/1899. For
                        ' example, "01/01/1900" is kept, while "12/31/1899" or a blank field is
                        ' replaced by the current date and time.
                        If IsDate(aryDeletedRx(20)) AndAlso CDate(aryDeletedRx(20)) > CDate("12/31/1899") Then
                            dtCustDate = aryDeletedRx(20)
                        Else
                            dtCustDate = Date.Now
                        End If

                        Using myCmdCust As New SqlCommand
                            myCmdCust.Connection = myCon
                            myCmdCust.Transaction = myTrans

                            myCmdCust.CommandText = sSql
                            With myCmdCust.Parameters
                                .AddWithValue("@AccountNumber", myAcctNum)
                                .AddWithValue("@FirstName", aryDeletedRx(10))
                                .AddWithValue("@LastName", aryDeletedRx(11))
                                .AddWithValue("@Address", aryDeletedRx(12))
                                .AddWithValue("@Address2", aryDeletedRx(13))
                                .AddWithValue("@City", aryDeletedRx(14))
                                .AddWithValue("@State", aryDeletedRx(15))
                                .AddWithValue("@Zip", aryDeletedRx(16))
                                .AddWithValue("@PhoneNumber", aryDeletedRx(17))
                                .AddWithValue("@FaxNumber", aryDeletedRx(18))
                                .AddWithValue("@AccountTypeID", iCustType)
                                .AddWithValue("@CustomDate1", dtCustDate)
                                ' Credit limit and balance are passed as raw field text, without
                                ' the numeric fallback to 0 that the web path applies.
                                .AddWithValue("@CreditLimit", aryDeletedRx(21))
                                .AddWithValue("@AccountBalance", aryDeletedRx(22))
                                ' Country, store and finance settings are fixed values rather than
                                ' fields from the record.
                                .AddWithValue("@Country", "USA")
                                .AddWithValue("@StoreID", 0)
                                .AddWithValue("@AssessFinanceCharges", 0)
                                .AddWithValue("@LimitPurchase", 0)
                            End With

                            ' These defaults apply only to a newly inserted customer. An existing
                            ' customer keeps its current values in these columns.
                            If iCustCount = 0 Then
                                With myCmdCust.Parameters
                                    .AddWithValue("@Company", "")
                                    .AddWithValue("@CustomNumber1", 0)
                                    .AddWithValue("@CustomNumber2", 0)
                                    .AddWithValue("@CustomNumber3", 0)
                                    .AddWithValue("@CustomNumber4", 0)
                                    .AddWithValue("@CustomNumber5", 0)
                                    .AddWithValue("@CustomText1", "")
                                    .AddWithValue("@CustomText2", "")
                                    .AddWithValue("@CustomText3", "")
                                    .AddWithValue("@CustomText4", "")
                                    .AddWithValue("@CustomText5", "")
                                    .AddWithValue("@GlobalCustomer", 0)
                                    .AddWithValue("@HQID", 0)
                                    .AddWithValue("@LastClosingBalance", 0)
                                    .AddWithValue("@PrimaryShipToID", 0)
                                    .AddWithValue("@LayawayCustomer", 0)
                                    .AddWithValue("@Employee", 0)
                                    .AddWithValue("@TotalSales", 0)
                                    .AddWithValue("@LastVisit", 0)
                                    .AddWithValue("@TotalSavings", 0)
                                    .AddWithValue("@CurrentDiscount", 0)
                                    .AddWithValue("@PriceLevel", 0)
                                    .AddWithValue("@TaxExempt", 0)
                                    .AddWithValue("@Title", "")
                                    .AddWithValue("@EmailAddress", "")
                                    .AddWithValue("@TaxNumber", "")
                                    .AddWithValue("@PictureName", "")
                                    .AddWithValue("@DefaultShippingServiceID", 0)
                                    .AddWithValue("@CashierID", 0)
                                    .AddWithValue("@SalesRepID", 0)
                                End With
                            End If

                            ' iUpdate1 receives the rows affected by whichever statement was
                            ' chosen, the UPDATE or the INSERT.
                            iUpdate1 = myCmdCust.ExecuteNonQuery()

                            sSql = String.Empty
                        End Using
                        ' The commit is reached only after the item and customer statements have
                        ' both succeeded.
                        myTrans.Commit()
                    Catch ex As Exception
                        ' Rolling back also undoes the item deactivation. The error is logged and
                        ' not rethrown, so the caller sees a normal return.
                        myTrans.Rollback()
                        mylogger.LogMessage(String.Format("ERROR! HandleDeleteRx - in connection: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)
                    End Try
                End Using
            End If


        Catch ex As Exception
            ' This catches parsing failures, such as a missing marker or too few fields, and any
            ' errors that escape the inner handlers. It logs them at high priority and returns
            ' normally.
            mylogger.LogMessage(String.Format("ERROR! HandleDeleteRx: {0}", ex.ToString), Logger.msgPriority.High, EventLogEntryType.Error)
        End Try
    End Sub

#End Region


End Class
