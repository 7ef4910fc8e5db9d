' Takes the SendRx message held in commBuffer, cuts out its payload and splits it into positional
' fields, then either posts those fields to a web service or writes them into a SQL Server
' database, depending on posSystem. In the web-service branch the fields are mapped onto an
' AuditorWS.SendRx request and submitted in a single call. In the database branch one connection
' and one transaction carry three upserts in a fixed order: Item, then NLTransaction, then
' Customer. Each upsert is a SELECT COUNT(*) followed by an UPDATE or an INSERT, and the
' transaction commits only after all three succeed. Both branches read the same field positions,
' so a change to the message layout must be made in each. Failures are logged rather than
' rethrown.
Imports System.ServiceProcess

Partial Public Class Auditor
    Inherits ServiceBase

#Region "UpdateProcessing"


    ''' <summary>
    ''' Overwrites the shared commBuffer with the trimmed payload, so after this runs the buffer no
    ''' longer holds the whole message. Behaviour is driven by class settings fields such as
    ''' posSystem, m_AddCheckDigit, m_MessageFormat, m_PMSPartner and m_RxStoredAs.
    ''' </summary>
    Private Sub HandleSendRx()

        Dim commandString As String
        ' Becomes True only after an existing Item row is found, and is used only by the FHCP
        ' zero-quantity rule when the Item parameters are built.
        Dim bItemExists As Boolean = False
        ' Starts at 1 and is replaced by the stored quantity only when the Item row already
        ' exists.
        Dim iItemQty As Integer = 1
        Dim sCheckDigit As String
        Dim sNDC As String
        Dim msg() As String
        Dim SQLTransaction As SqlClient.SqlTransaction

        Try

            ' InStr is 1-based, so this drops everything up to and including "SendRx" plus one
            ' more character, the separator after it. For example, "XSendRx|a|b" has "SendRx" at
            ' position 2, so 11 - 2 - 6 = 3 characters are kept: "a|b". If "SendRx" is absent,
            ' InStr returns 0 and only the first six characters are dropped.
            commBuffer = Strings.Right(commBuffer, Len(commBuffer) - InStr(commBuffer, "SendRx") - 6)
            ' Keeps the text before EOFMarker minus one more character, the one just in front of
            ' the marker. If the marker sits at position 5, the first 3 characters are kept. If
            ' the marker is missing, InStr gives 0, Left receives -2 and throws, and the outer
            ' Catch logs the error.
            commBuffer = Strings.Left(commBuffer, InStr(commBuffer, EOFMarker) - 2)

            'Remove blank fields in buffer (if they are empty they do not have quotes)
            msg = Strings.Split(Strings.Replace(commBuffer, "||", "| |"), "|")

            ' Field 8 is the base of the item lookup code. A message with fewer than nine fields
            ' throws here and is handled by the outer Catch. Later lines read fields up to index
            ' 25, so shorter messages fail partway through.
            sNDC = msg(8)
            sCheckDigit = Mod10CheckDigit(sNDC)

            ' With the check digit turned off, every lookup code built below equals msg(8) alone.
            If Not m_AddCheckDigit Then
                sCheckDigit = ""
            End If

            mylogger.LogMessage(String.Format("HandleSendRx"), Logger.msgPriority.Medium, EventLogEntryType.Information)

            ' "CashierLive" posts to the web service. Any other value writes to the database
            ' reached through connString.
            Select Case posSystem

                Case "CashierLive"

                    ' Add tls1.2 supported protocol.
                    System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

                    ' With the WS, all we have to do is post

                    Dim WS_AUD As New AuditorWS.Auditor()
                    ' The proxy's default address is replaced with the configured m_WebServiceURL
                    ' before any call is made.
                    WS_AUD.Url = m_WebServiceURL

                    Dim SendRx As New AuditorWS.SendRx
                    Dim SendRx_Response As New AuditorWS.SendRx_Response

                    mylogger.LogMessage(String.Format("SendRx to WS: {0}", WS_AUD.Url), Logger.msgPriority.Low, EventLogEntryType.Information)

                    Try
                        With SendRx

                            ' No need to check for missing values (Nothing) since the empty values will still be a zero-length string  
                            .blnChargeAccount = YNtobln(msg(19))
                            ' In generated XML web-service proxies, each ...Specified flag tells
                            ' the serializer to send the matching optional value-type field. A
                            ' field whose flag is left unset is left out of the request.
                            .blnChargeAccountSpecified = True

                            .blnEZCap = YNtobln(msg(25))
                            .blnEZCapSpecified = True

                            .blnHIPAA = YNtobln(msg(24))
                            .blnHIPAASpecified = True

                            ' An unparseable date field, including a blank one (a single space),
                            ' is sent as 1/1/1900 rather than left empty.
                            If IsDate(msg(20)) Then
                                .dDate = CDate(msg(20))
                            Else
                                .dDate = CDate("1/1/1900")
                            End If
                            .dDateSpecified = True

                            If IsDate(msg(3)) Then
                                .dDateFilled = CDate(msg(3))
                            Else
                                ' A missing fill date falls back to today's date on the machine
                                ' running the service.
                                .dDateFilled = Today
                            End If
                            .dDateFilledSpecified = True

                            ' A blank field arrives as a single space, fails IsNumeric and is sent
                            ' as 0. A numeric string is converted implicitly to the field's type.
                            If IsNumeric(msg(22)) Then
                                .numBalance = msg(22)
                            Else
                                .numBalance = 0
                            End If
                            .numBalanceSpecified = True

                            ' Not default in Script DB
                            If msg.Length > 26 Then
                                ' Field 26 is optional. A message of only 26 fields skips this
                                ' block, leaving numCostSpecified unset so that no cost is sent.
                                If IsNumeric(msg(26)) Then
                                    .numCost = msg(26)
                                Else
                                    .numCost = 0
                                End If
                                .numCostSpecified = True
                            End If

                            If IsNumeric(msg(21)) Then
                                .numCreditLimit = msg(21)
                            Else
                                .numCreditLimit = 0
                            End If
                            .numCreditLimitSpecified = True

                            If IsNumeric(msg(7)) Then
                                .numPatientResp = msg(7)
                            Else
                                .numPatientResp = 0
                            End If
                            .numPatientRespSpecified = True

                            If IsNumeric(msg(6)) Then
                                .numTotalPrice = msg(6)
                            Else
                                .numTotalPrice = 0
                            End If
                            .numTotalPriceSpecified = True

                            ' sAccount and sMasterAccount both take field 9. sNDC receives plain
                            ' field 4 here, whereas the database branch stores field 4 only in
                            ' encrypted form.
                            .sAccount = msg(9)
                            .sAddress1 = msg(12)
                            .sAddress2 = msg(13)
                            .sCity = msg(14)
                            .sFirstName = msg(10)
                            .sLastName = msg(11)
                            ' The lookup code is the same msg(8) plus check digit that the
                            ' database branch uses as the Item key.
                            .sLookupCode = msg(8) & sCheckDigit
                            .sMasterAccount = msg(9)
                            .sNDC = msg(4)
                            .sPhone1 = msg(17)
                            .sPhone2 = msg(18)
                            .sQty = msg(5)
                            .sRefill = msg(1)
                            .sRowID = msg(23)
                            .sRx = msg(0)
                            .sState = msg(15)
                            .sZip = msg(16)

                        End With

                        ' The store id and key are passed with every call. The returned status is
                        ' only logged: it is not checked, and the call is not retried.
                        SendRx_Response = WS_AUD.SubmitSendRx(m_StoreID, True, m_StoreKey, SendRx)
                        mylogger.LogMessage("HandleSendRx - WS - Response: " & SendRx_Response.sStatus, Logger.msgPriority.Low, EventLogEntryType.Information)

                    Catch ex As Exception
                        ' Failures in this branch end with this log entry; nothing is written to
                        ' the local database as a fallback.
                        mylogger.LogMessage(String.Format("ERROR! HandleSendRx - WS: {0}", ex.ToString()), Logger.msgPriority.High, EventLogEntryType.Error)
                    End Try

                ' Database branch. Each command below is bound to the same connection and
                ' transaction, so the Item, NLTransaction and Customer writes succeed or fail
                ' together.
                Case Else

                    'Create Connection
                    Dim connection As New SqlClient.SqlConnection(connString)

                    Try
                        ' Open sits inside the Try, so the Finally below disposes the connection
                        ' even when opening fails.
                        connection.Open()

                        'Start Transaction in Database
                        SQLTransaction = connection.BeginTransaction()

                        Try

                            mylogger.LogMessage(String.Format("HandleSendRx: Insert/Update ITEM"), Logger.msgPriority.Low, EventLogEntryType.Information)
                            ' These values are logged before the FHCP lookups further down, which
                            ' may change the department and category actually written.
                            mylogger.LogMessage(String.Format("HandleSendRx: Dept:" & m_DeptID & "    Cat:" & m_CatID), Logger.msgPriority.Medium, EventLogEntryType.Information)

                            Dim edRijndael As New Encryptor(Encryptor.Providers.Rijndael)
                            Dim cipherTextRijndael As String
                            Dim phUser As String
                            Dim phPass As String

                            ' Field 4 is encrypted with the Encryptor's Rijndael provider, and
                            ' only the ciphertext is written, to NLTransaction.NDC.
                            cipherTextRijndael = edRijndael.Encrypt(msg(4), "ENCRYPTION_KEY_PLACEHOLDER")

                            ' The comparison ignores case, so "v1" also selects this layout. In V1
                            ' the account comes from field 9 and the second value from field 23.
                            ' Otherwise the account comes from field 2 and the second value from
                            ' field 9.
                            If m_MessageFormat.ToUpper = "V1" Then

                                phUser = msg(9)
                                phPass = msg(23)

                            Else

                                phUser = msg(2)
                                phPass = msg(9)

                            End If

                            Dim sqlQuery1 As SqlClient.SqlCommand = New SqlClient.SqlCommand()

                            Dim iCheck As Integer

                            Try

                                ' Existence test that decides between UPDATE and INSERT for Item.
                                ' It is keyed on msg(8) plus the check digit.
                                commandString = "SELECT COUNT(*) FROM [Item] WHERE ItemLookupCode = @Item "
                                sqlQuery1.CommandText = commandString
                                sqlQuery1.Connection = connection
                                sqlQuery1.Transaction = SQLTransaction
                                sqlQuery1.Parameters.AddWithValue("@Item", msg(8) & sCheckDigit)
                                ' ExecuteScalar returns an Object that is converted implicitly to
                                ' Integer. iCheck is reused for the NLTransaction and Customer
                                ' counts further down.
                                iCheck = sqlQuery1.ExecuteScalar()
                                commandString = String.Empty

                            Finally

                                If sqlQuery1 IsNot Nothing Then
                                    sqlQuery1.Dispose()
                                End If

                            End Try

                            If iCheck > 0 Then

                                Dim sqlQuery5 As SqlClient.SqlCommand = New SqlClient.SqlCommand()
                                Try

                                    commandString = "SELECT quantity FROM [Item] WHERE ItemLookupCode = @Item "
                                    sqlQuery5.CommandText = commandString
                                    sqlQuery5.Connection = connection
                                    sqlQuery5.Transaction = SQLTransaction
                                    sqlQuery5.Parameters.AddWithValue("@Item", msg(8) & sCheckDigit)
                                    ' Read only for existing items. A new item keeps the initial
                                    ' value of 1.
                                    iItemQty = sqlQuery5.ExecuteScalar()
                                    commandString = String.Empty

                                Finally

                                    If sqlQuery5 IsNot Nothing Then
                                        sqlQuery5.Dispose()
                                    End If

                                End Try

                                bItemExists = True

                                ' The UPDATE rewrites only these columns; all other Item columns
                                ' keep their stored values. ItemLookupCode is set to the same
                                ' value it is matched on, so the key does not change.
                                commandString = "UPDATE [Item] SET "
                                commandString &= "[Description] = @Description, "
                                commandString &= "[LastUpdated] = @LastUpdated, "
                                commandString &= "[ItemLookupCode] = @ItemLookupCode, "
                                commandString &= "[Price] = @Price, "
                                commandString &= "[Taxable] = @Taxable, "
                                commandString &= "[DateCreated] = @DateCreated, "
                                commandString &= "[SupplierID] = @SupplierID, "
                                commandString &= "[Quantity] = @Quantity, "
                                commandString &= "[DepartmentID] = @DepartmentID, "
                                commandString &= "[CategoryID] = @CategoryID, "
                                commandString &= "[Subdescription3] = @Subdescription3, "
                                commandString &= "[Subdescription2] = @Subdescription2, "
                                commandString &= "[Cost] = @Cost, "
                                commandString &= "[Inactive] = @Inactive "
                                commandString &= "WHERE [ItemLookupCode] = @ItemLookupCode "

                            Else

                                bItemExists = False

                                ' The INSERT names every placeholder listed here. Each one must
                                ' receive a parameter, and the ones beyond the shared set are
                                ' added only in the iCheck = 0 block further down.
                                commandString = "INSERT INTO [Item] ([Description],  [LastUpdated], [ItemLookupCode], [Price] , [Taxable], "
                                commandString &= "[DateCreated], [SupplierID], [Quantity], [DepartmentID], [CategoryID], [Subdescription3], [SubDescription2], "
                                commandString &= "[BinLocation], [BuyDownprice], [BuyDownQuantity], [CommissionAmount], [CommissionMaximum], "
                                commandString &= "[CommissionMode], [CommissionPercentProfit], [CommissionPercentSale], [FoodStampable], [HQID], "
                                commandString &= "[ItemNotDiscountable], [QuantityCommitted], [SerialNumberCount], [TareWeightPercent], [MessageID], "
                                commandString &= "[PriceA], [PriceB], [PriceC], [SalePrice], [QuantityDiscountID], "
                                commandString &= "[TaxID], [ItemType], [Cost], [ReorderPoint], [RestockLevel], "
                                commandString &= "[TareWeight], [TagAlongItem], [TagAlongQuantity], [ParentItem], [ParentQuantity], "
                                commandString &= "[BarcodeFormat], [PriceLowerBound], [PriceUpperBound], [PictureName], [ExtendedDescription], "
                                commandString &= "[SubDescription1], [UnitOfMeasure], [SubCategoryID], [QuantityEntryNotAllowed], "
                                commandString &= "[PriceMustBeEntered], [BlockSalesReason], [Weight], [LastCost], [ReplacementCost], "
                                commandString &= "[WebItem], [BlockSalesType], [BlockSalesScheduleID], [SaleType], [SaleScheduleID], "
                                commandString &= "[Consignment], [Inactive], [DoNotOrder], [MSRP], [Content], [UsuallyShip] "
                                commandString &= ") VALUES (@Description, @LastUpdated, @ItemLookupCode, @Price, @Taxable, @DateCreated, @SupplierID, @Quantity, "
                                commandString &= "@DepartmentID, @CategoryID, @Subdescription3, @Subdescription2, @BinLocation, @BuyDownprice, @BuyDownQuantity, @CommissionAmount, "
                                commandString &= "@CommissionMaximum, @CommissionMode, @CommissionPercentProfit, @CommissionPercentSale, @FoodStampable, @HQID, "
                                commandString &= "@ItemNotDiscountable, @QuantityCommitted, @SerialNumberCount, @TareWeightPercent, @MessageID, "
                                commandString &= "@PriceA, @PriceB, @PriceC, @SalePrice, @QuantityDiscountID, "
                                commandString &= "@TaxID, @ItemType, @Cost, @ReorderPoint, @RestockLevel, "
                                commandString &= "@TareWeight, @TagAlongItem, @TagAlongQuantity, @ParentItem, @ParentQuantity, "
                                commandString &= "@BarcodeFormat, @PriceLowerBound, @PriceUpperBound, @PictureName, @ExtendedDescription, "
                                commandString &= "@SubDescription1, @UnitOfMeasure, @SubCategoryID, @QuantityEntryNotAllowed, "
                                commandString &= "@PriceMustBeEntered, @BlockSalesReason, @Weight, @LastCost, @ReplacementCost, "
                                commandString &= "@WebItem, @BlockSalesType, @BlockSalesScheduleID, @SaleType, @SaleScheduleID, "
                                commandString &= "@Consignment, @Inactive, @DoNotOrder, @MSRP, @Content, @UsuallyShip"
                                commandString &= ") "

                            End If

                            Dim sqlQuery2 As SqlClient.SqlCommand = New SqlClient.SqlCommand()

                            Try

                                sqlQuery2.CommandText = commandString
                                sqlQuery2.Connection = connection
                                sqlQuery2.Transaction = SQLTransaction

                                With sqlQuery2.Parameters

                                    ' Rx number and refill number are joined into the description.
                                    ' For example, Rx "123456" with refill "2" gives
                                    ' m_RxDescription followed by " #123456-2".
                                    .AddWithValue("@Description", m_RxDescription & " #" & msg(0) & "-" & msg(1))
                                    ' The fill date from field 3 is passed as its raw string and
                                    ' converted by the server.
                                    .AddWithValue("@LastUpdated", msg(3))
                                    .AddWithValue("@ItemLookupCode", msg(8) & sCheckDigit)
                                    ' The price is field 7, the value the web-service branch sends
                                    ' as numPatientResp, not the total price in field 6.
                                    .AddWithValue("@Price", msg(7))
                                    .AddWithValue("@Taxable", 0)
                                    .AddWithValue("@DateCreated", Now)
                                    .AddWithValue("@SupplierID", 0)

                                    ' FHCP. quantity of zero for only RX's so they ring up with as "MISC" department
                                    If m_PMSPartner = "FHCP" And bItemExists And iItemQty = 0 Then
                                        ' Quantity is 0 only when the partner is FHCP, the item
                                        ' already exists and its stored quantity is already 0.
                                        ' Every other case, including every new item, writes 1.
                                        .AddWithValue("@Quantity", 0)
                                    Else
                                        .AddWithValue("@Quantity", 1)
                                    End If

                                    ' FHCP. set correct department for TEST and VACC RX. 
                                    ' Lookup correct RX category 
                                    If m_PMSPartner = "FHCP" Then
                                        ' Substring needs an Rx number of at least two characters.
                                        ' A shorter one throws, and the whole transaction is
                                        ' rolled back. For example, "10457" selects "10" and
                                        ' "02113" selects "02"; anything else selects "00".
                                        If msg(0).Substring(0, 2) = "10" Then
                                            LookupDeptFHCP("10")
                                        ElseIf msg(0).Substring(0, 2) = "02" Then
                                            LookupDeptFHCP("02")
                                        Else
                                            LookupDeptFHCP("00")
                                        End If

                                        ' m_DeptID is read after LookupDeptFHCP runs, so this call
                                        ' and the DepartmentID parameter see whatever value it
                                        ' holds then. CInt throws on a non-numeric value.
                                        LookupCatFHCP(CInt(m_DeptID))

                                    End If
                                    ' CLng throws on a non-numeric department or category value,
                                    ' which rolls back the transaction.
                                    .AddWithValue("@DepartmentID", CLng(m_DeptID))
                                    .AddWithValue("@CategoryID", CLng(m_CatID))
                                    ' The two flag fields are concatenated. Field 24 "Y" and field
                                    ' 25 "N" give "YN"; two blanks give two spaces.
                                    .AddWithValue("@Subdescription3", msg(24) & msg(25))
                                    .AddWithValue("@Subdescription2", "R")
                                    .AddWithValue("@Cost", 0)
                                    .AddWithValue("@Inactive", 0)
                                End With

                                ' Do the below only if the item is actually new
                                If iCheck = 0 Then
                                    ' iCheck still holds the Item count at this point. It is
                                    ' overwritten by the NLTransaction query below, so this test
                                    ' must stay ahead of that query. The extra parameters are
                                    ' never added to the UPDATE, which does not reference them.
                                    With sqlQuery2.Parameters

                                        .AddWithValue("@BinLocation", 0)
                                        .AddWithValue("@BuyDownprice", 0)
                                        .AddWithValue("@BuyDownQuantity", 0)
                                        .AddWithValue("@CommissionAmount", 0)
                                        .AddWithValue("@CommissionMaximum", 0)
                                        .AddWithValue("@CommissionMode", 0)
                                        .AddWithValue("@CommissionPercentProfit", 0)
                                        .AddWithValue("@CommissionPercentSale", 0)
                                        .AddWithValue("@FoodStampable", 0)
                                        .AddWithValue("@HQID", 0)
                                        .AddWithValue("@ItemNotDiscountable", m_ItemNotDiscountable)
                                        .AddWithValue("@QuantityCommitted", 0)
                                        .AddWithValue("@SerialNumberCount", 0)
                                        .AddWithValue("@TareWeightPercent", 0)
                                        .AddWithValue("@MessageID", 0)
                                        .AddWithValue("@PriceA", 0)
                                        .AddWithValue("@PriceB", 0)
                                        .AddWithValue("@PriceC", 0)
                                        .AddWithValue("@SalePrice", 0)
                                        .AddWithValue("@QuantityDiscountID", 0)
                                        .AddWithValue("@TaxID", 0)
                                        .AddWithValue("@ItemType", 0)
                                        .AddWithValue("@ReorderPoint", 0)
                                        .AddWithValue("@RestockLevel", 0)
                                        .AddWithValue("@TareWeight", 0)
                                        .AddWithValue("@TagAlongItem", 0)
                                        .AddWithValue("@TagAlongQuantity", 0)
                                        .AddWithValue("@ParentItem", 0)
                                        .AddWithValue("@ParentQuantity", 0)
                                        .AddWithValue("@BarcodeFormat", 0)
                                        .AddWithValue("@PriceLowerBound", 0)
                                        .AddWithValue("@PriceUpperBound", 0)
                                        .AddWithValue("@PictureName", "")
                                        .AddWithValue("@ExtendedDescription", "")
                                        .AddWithValue("@SubDescription1", "")
                                        .AddWithValue("@UnitOfMeasure", "")
                                        .AddWithValue("@SubCategoryID", 0)
                                        .AddWithValue("@QuantityEntryNotAllowed", 0)
                                        .AddWithValue("@PriceMustBeEntered", 0)
                                        .AddWithValue("@BlockSalesReason", "")
                                        .AddWithValue("@Weight", 0)
                                        .AddWithValue("@LastCost", 0)
                                        .AddWithValue("@ReplacementCost", 0)
                                        .AddWithValue("@WebItem", 0)
                                        .AddWithValue("@BlockSalesType", 0)
                                        .AddWithValue("@BlockSalesScheduleID", 0)
                                        .AddWithValue("@SaleType", 0)
                                        .AddWithValue("@SaleScheduleID", 0)
                                        .AddWithValue("@Consignment", 0)
                                        .AddWithValue("@DoNotOrder", 0)
                                        .AddWithValue("@MSRP", 0)
                                        .AddWithValue("@Content", "")
                                        .AddWithValue("@UsuallyShip", "")

                                    End With
                                End If


                                ' The affected-row count is kept in iUpdate1; nothing in this
                                ' method checks it.
                                iUpdate1 = sqlQuery2.ExecuteNonQuery()
                                commandString = String.Empty

                            Finally

                                If sqlQuery2 IsNot Nothing Then
                                    sqlQuery2.Dispose()
                                End If

                            End Try

                            mylogger.LogMessage(String.Format("HandleSendRx: Insert/Update NLTRANSACTION"), Logger.msgPriority.Low, EventLogEntryType.Information)

                            ' Insert into NLTransaction with same transaction from above.
                            Dim sqlQuery3 As SqlClient.SqlCommand = New SqlClient.SqlCommand()

                            Try

                                ' NLTransaction is keyed on msg(8) without the check digit, unlike
                                ' Item, so the two tables hold different lookup codes when
                                ' m_AddCheckDigit is set.
                                commandString = "SELECT COUNT(*) FROM NLTransaction WHERE ItemLookupCode= @ItemLookupCode"
                                sqlQuery3.Connection = connection
                                sqlQuery3.Transaction = SQLTransaction
                                sqlQuery3.CommandText = commandString
                                sqlQuery3.Parameters.AddWithValue("@ItemLookupCode", msg(8))
                                ' This replaces the Item count in iCheck, which is no longer
                                ' needed after the Item command has run.
                                iCheck = sqlQuery3.ExecuteScalar()
                                commandString = String.Empty

                            Finally

                                If sqlQuery3 IsNot Nothing Then
                                    sqlQuery3.Dispose()
                                End If

                            End Try


                            If iCheck > 0 Then

                                ' The UPDATE rewrites every column, including DateCreated, so an
                                ' existing row takes the latest message's values and creation
                                ' time.
                                commandString = "UPDATE NLTransaction SET "

                                commandString &= "[RxNumber] = @RxNumber, [RefillNumber]=@RefillNumber, [Account]=@Account, [DateFilled]=@DateFilled, [NDC]=@NDC, "
                                commandString &= "[Qty]=@Qty, [TotalPrice]=@TotalPrice, [PatientResp]=@PatientResp, [ItemLookupCode]=@ItemLookupCode, [DateCreated]=@DateCreated, [SubAcct]=@SubAcct  "
                                commandString &= "WHERE [ItemLookupCode] = @ItemLookupCode "

                            Else

                                commandString = "INSERT INTO NLTransaction ( "

                                commandString &= "[RxNumber], [RefillNumber], [Account], [DateFilled], [NDC], "
                                commandString &= "[Qty], [TotalPrice], [PatientResp], [ItemLookupCode], [DateCreated], [SubAcct] ) "
                                commandString &= "VALUES ( "
                                commandString &= "@RxNumber, @RefillNumber, @Account, @DateFilled, @NDC, "
                                commandString &= "@Qty, @TotalPrice, @PatientResp, @ItemLookupCode, @DateCreated, @SubAcct ) "

                            End If


                            Dim sqlQuery4 As SqlClient.SqlCommand = New SqlClient.SqlCommand()

                            Try

                                sqlQuery4.Connection = connection
                                sqlQuery4.Transaction = SQLTransaction
                                sqlQuery4.CommandText = commandString

                                With sqlQuery4.Parameters

                                    .AddWithValue("@RxNumber", msg(0))
                                    .AddWithValue("@RefillNumber", msg(1))
                                    ' With "MASTER" or "NONE", Account takes the second value
                                    ' (field 23 in V1, field 9 otherwise). With any other setting
                                    ' it takes the account value, so Account and SubAcct then hold
                                    ' the same value.
                                    If m_RxStoredAs = "MASTER" Or m_RxStoredAs = "NONE" Then
                                        .AddWithValue("@Account", phPass)
                                    Else
                                        .AddWithValue("@Account", phUser) ' will be 11 character master account        
                                    End If

                                    .AddWithValue("@DateFilled", msg(3))
                                    ' Only the encrypted form of field 4 is stored. Reading it
                                    ' back needs the same provider and key used above.
                                    .AddWithValue("@NDC", cipherTextRijndael)
                                    .AddWithValue("@Qty", msg(5))
                                    .AddWithValue("@TotalPrice", msg(6))
                                    .AddWithValue("@PatientResp", msg(7))
                                    ' No check digit is appended, so this matches the key used by
                                    ' the COUNT query and the UPDATE's WHERE clause.
                                    .AddWithValue("@ItemLookupCode", msg(8))
                                    .AddWithValue("@DateCreated", Now)
                                    ' SubAcct always receives the account value, whatever
                                    ' m_RxStoredAs is set to.
                                    .AddWithValue("@SubAcct", phUser) '  will be 11 character related account        

                                End With

                                iUpdate2 = sqlQuery4.ExecuteNonQuery()
                                commandString = String.Empty

                            Finally

                                If sqlQuery4 IsNot Nothing Then
                                    sqlQuery4.Dispose()
                                End If

                            End Try

                            mylogger.LogMessage(String.Format("HandleSendRx: Insert/Update CUSTOMER"), Logger.msgPriority.Low, EventLogEntryType.Information)

                            ' The customer is matched on the account value chosen by the message
                            ' format, not on the lookup code.
                            commandString = "SELECT COUNT(*) FROM Customer WHERE [AccountNumber] = @AccountNumber "

                            Dim sqlQuery6 As SqlClient.SqlCommand = New SqlClient.SqlCommand()

                            Try

                                sqlQuery6.Connection = connection
                                sqlQuery6.Transaction = SQLTransaction
                                sqlQuery6.CommandText = commandString
                                sqlQuery6.Parameters.AddWithValue("@AccountNumber", phUser)
                                iCheck = sqlQuery6.ExecuteScalar()
                                commandString = String.Empty

                            Finally

                                If sqlQuery6 IsNot Nothing Then
                                    sqlQuery6.Dispose()
                                End If

                            End Try

                            If iCheck > 0 Then

                                ' The UPDATE leaves Company and the Custom number and text columns
                                ' untouched, so the FHCP handling of the second value below
                                ' applies only when the customer is first created.
                                commandString = "UPDATE Customer SET  "
                                commandString &= "[AccountNumber]=@AccountNumber, [FirstName]=@FirstName, [LastName]=@LastName, [Address]=@Address, [Address2]=@Address2, "
                                commandString &= "[City]=@City, [State]=@State, [Zip]=@Zip, [PhoneNumber]=@PhoneNumber, [FaxNumber]=@FaxNumber, "
                                commandString &= "[AccountTypeID]=@AccountTypeID, [CustomDate1]=@CustomDate1, [CreditLimit]=@CreditLimit, [AccountBalance]=@AccountBalance, [Country]=@Country, "
                                commandString &= "[StoreID]=@StoreID, [AssessFinanceCharges]=@AssessFinanceCharges, [LimitPurchase]=@LimitPurchase  "
                                commandString &= "WHERE [AccountNumber] = @AccountNumber"

                            Else

                                commandString = "INSERT INTO Customer ( "
                                commandString &= "[AccountNumber], [FirstName], [LastName], [Address], [Address2], "
                                commandString &= "[City], [State], [Zip], [PhoneNumber], [FaxNumber], "
                                commandString &= "[AccountTypeID], [CustomDate1], [CreditLimit], [AccountBalance], [Country], "
                                commandString &= "[StoreID], [AssessFinanceCharges], [LimitPurchase], [Company], [CustomNumber1], "
                                commandString &= "[CustomNumber2], [CustomNumber3], [CustomNumber4], [CustomNumber5], [CustomText1], "
                                commandString &= "[CustomText2], [CustomText3], [CustomText4], [CustomText5], [GlobalCustomer], "
                                commandString &= "[HQID], [LastClosingBalance], [PrimaryShipToID], [LayawayCustomer], [Employee], "
                                commandString &= "[TotalSales], [LastVisit], [TotalSavings], [CurrentDiscount], [PriceLevel], "
                                commandString &= "[TaxExempt], [Title], [EmailAddress], [TaxNumber], [PictureName], "
                                commandString &= "[DefaultShippingServiceID], [CashierID], [SalesRepID] "
                                commandString &= ") VALUES ( "
                                commandString &= "@AccountNumber, @FirstName, @LastName, @Address, @Address2, "
                                commandString &= "@City, @State, @Zip, @PhoneNumber, @FaxNumber, "
                                commandString &= "@AccountTypeID, @CustomDate1, @CreditLimit, @AccountBalance, @Country, "
                                commandString &= "@StoreID, @AssessFinanceCharges, @LimitPurchase, @Company, @CustomNumber1, "
                                commandString &= "@CustomNumber2, @CustomNumber3, @CustomNumber4, @CustomNumber5, @CustomText1, "
                                commandString &= "@CustomText2, @CustomText3, @CustomText4, @CustomText5, @GlobalCustomer, "
                                commandString &= "@HQID, @LastClosingBalance, @PrimaryShipToID, @LayawayCustomer, @Employee, "
                                commandString &= "@TotalSales, @LastVisit, @TotalSavings, @CurrentDiscount, @PriceLevel, "
                                commandString &= "@TaxExempt, @Title, @EmailAddress, @TaxNumber, @PictureName, "
                                commandString &= "@DefaultShippingServiceID, @CashierID, @SalesRepID ) "

                            End If

                            Dim iIsNursingHome As Integer

                            ' Field 19 is the same flag the web-service branch sends as
                            ' blnChargeAccount. Only "Y" or "y" gives account type 1; a blank or
                            ' any other value gives 0.
                            If Strings.UCase(msg(19)) = "Y" Then
                                iIsNursingHome = 1
                            Else
                                iIsNursingHome = 0
                            End If

                            Dim datClosingDate As Date

                            ' Set Closing Date if it exists
                            If IsDate(msg(20)) AndAlso CDate(msg(20)) > CDate("12/31/1899") Then
                                datClosingDate = CDate(msg(20))
                            Else
                                datClosingDate = Date.Now
                            End If

                            Dim sqlQuery7 As SqlClient.SqlCommand = New SqlClient.SqlCommand()

                            Try

                                sqlQuery7.Connection = connection
                                sqlQuery7.Transaction = SQLTransaction
                                sqlQuery7.CommandText = commandString

                                With sqlQuery7.Parameters

                                    .AddWithValue("@AccountNumber", phUser)
                                    .AddWithValue("@FirstName", msg(10))
                                    .AddWithValue("@LastName", msg(11))
                                    .AddWithValue("@Address", msg(12))
                                    .AddWithValue("@Address2", msg(13))
                                    .AddWithValue("@City", msg(14))
                                    .AddWithValue("@State", msg(15))
                                    .AddWithValue("@Zip", msg(16))
                                    .AddWithValue("@PhoneNumber", msg(17))
                                    .AddWithValue("@FaxNumber", msg(18))
                                    .AddWithValue("@AccountTypeID", iIsNursingHome)
                                    .AddWithValue("@CustomDate1", datClosingDate)
                                    ' Credit limit and balance are passed as raw strings, without
                                    ' the IsNumeric fallback the web-service branch applies.
                                    .AddWithValue("@CreditLimit", msg(21))
                                    .AddWithValue("@AccountBalance", msg(22))
                                    ' Country, store, finance charges and purchase limit are fixed
                                    ' values, written on both insert and update.
                                    .AddWithValue("@Country", "USA")
                                    .AddWithValue("@StoreID", 0)
                                    .AddWithValue("@AssessFinanceCharges", 0)
                                    .AddWithValue("@LimitPurchase", 0)


                                End With
                                ' Do the below only if the customer is actually new
                                If iCheck = 0 Then
                                    ' These parameters fill the columns that only the INSERT
                                    ' names. iCheck here holds the Customer count.
                                    With sqlQuery7.Parameters
                                        .AddWithValue("@Company", "")

                                        ' For FHCP the phPass value goes to CustomText5 instead
                                        ' of CustomNumber1.
                                        If m_PMSPartner = "FHCP" Then
                                            ' For FHCP the second value goes into CustomText5
                                            ' below instead, and CustomNumber1 is set to 0.
                                            .AddWithValue("@CustomNumber1", 0)
                                        Else
                                            .AddWithValue("@CustomNumber1", phPass)
                                        End If

                                        .AddWithValue("@CustomNumber2", 0)
                                        .AddWithValue("@CustomNumber3", 0)
                                        .AddWithValue("@CustomNumber4", 0)
                                        .AddWithValue("@CustomNumber5", 0)
                                        .AddWithValue("@CustomText1", "")
                                        .AddWithValue("@CustomText2", "")
                                        .AddWithValue("@CustomText3", "")
                                        .AddWithValue("@CustomText4", "")

                                        ' FHCP save patient id in CustomText5
                                        If m_PMSPartner = "FHCP" Then
                                            ' The FHCP patient id is stored as text, so it is not
                                            ' subject to the numeric column conversion that
                                            ' CustomNumber1 would apply.
                                            .AddWithValue("@CustomText5", phPass)
                                        Else
                                            .AddWithValue("@CustomText5", "")
                                        End If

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

                                ' The affected-row count is kept in iUpdate3, as the earlier
                                ' commands' counts are kept in iUpdate1 and iUpdate2.
                                iUpdate3 = sqlQuery7.ExecuteNonQuery()
                                commandString = String.Empty

                            Finally

                                If sqlQuery7 IsNot Nothing Then
                                    sqlQuery7.Dispose()
                                End If

                            End Try

                            ' This is the only commit. All three upserts become visible together
                            ' here, or not at all.
                            SQLTransaction.Commit()

                        Catch ex As Exception
                            ' Undoes whatever Item, NLTransaction or Customer writes had already
                            ' run. The error is then logged and not rethrown. If Rollback itself
                            ' throws, the outer Catch logs that instead.
                            SQLTransaction.Rollback()
                            mylogger.LogMessage(String.Format("ERROR! HandleSendRx - in connection: {0}", ex.ToString()), Logger.msgPriority.High, EventLogEntryType.Error)

                        End Try

                    Finally
                        If connection IsNot Nothing Then
                            ' Disposing closes the connection on both success and failure, after
                            ' the transaction has been committed or rolled back.
                            connection.Dispose()
                        End If

                    End Try

            End Select

        Catch Ex As Exception

            ' Catches parsing and field-index failures, web-service setup errors, and anything
            ' that escapes the database branch's own handlers. The method then returns normally.
            mylogger.LogMessage(String.Format("ERROR! HandleSendRx: {0}", Ex.ToString()), Logger.msgPriority.High, EventLogEntryType.Error)

        End Try

    End Sub

#End Region

End Class
