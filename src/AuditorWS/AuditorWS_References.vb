Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace AuditorWS

    ''' <summary>
    ''' Request body for one prescription record. The XmlType namespace must match the service's
    ''' contract namespace, or the service will not bind these elements to its type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/CashRegister2")> _
    Public Class SendRx

        ''' <summary>
        ''' Backing store for sRx. XmlSerializer skips private fields, so the element name sent
        ''' comes from the public property sRx and not from this field. Renaming the field changes
        ''' nothing on the wire; renaming the property changes the element name.
        ''' </summary>
        Private sRxField As String

        ''' <summary>
        ''' Holds sNDC as free text. Nothing in this class checks its length or format before it is
        ''' serialized.
        ''' </summary>
        Private sNDCField As String

        ''' <summary>
        ''' sLookupCode passes from setter to serializer unchanged, with no trimming or case change.
        ''' </summary>
        Private sLookupCodeField As String

        ''' <summary>
        ''' sAccount and sMasterAccount are separate strings. This class does not link them or
        ''' require either one, so a record may carry one, both or neither.
        ''' </summary>
        Private sAccountField As String

        Private sMasterAccountField As String

        Private sFirstNameField As String

        Private sLastNameField As String

        ''' <summary>
        ''' sQty and sRefill are strings, not numbers. A value such as "30" is sent exactly as
        ''' typed, and non-numeric text goes out just as readily, so any parsing or range check is
        ''' left to the receiver.
        ''' </summary>
        Private sQtyField As String

        Private sRefillField As String

        ''' <summary>
        ''' Each address and phone string below becomes its own element. For example, sAddress2 = ""
        ''' is sent as an empty element, while sAddress2 = Nothing is sent as an element marked nil.
        ''' </summary>
        Private sAddress1Field As String

        Private sAddress2Field As String

        Private sCityField As String

        Private sStateField As String

        ''' <summary>
        ''' sZip is text, so leading zeros in a value such as "01234" survive; a numeric type would
        ''' have dropped them.
        ''' </summary>
        Private sZipField As String

        Private sPhone1Field As String

        Private sPhone2Field As String

        ''' <summary>
        ''' Each value-type field below is paired with a ...FieldSpecified flag. Strings need no
        ''' flag because a null string already means "no value".
        ''' </summary>
        Private dDateField As Date

        ''' <summary>
        ''' Starts False, so a new SendRx sends no dDate element until dDateSpecified is set to
        ''' True.
        ''' </summary>
        Private dDateFieldSpecified As Boolean

        ''' <summary>
        ''' A Double is written in invariant form with a period as the decimal mark, whatever the
        ''' machine's locale. So 12.5 goes out as 12.5 even where the local display would be 12,5.
        ''' </summary>
        Private numTotalPriceField As Double

        Private numTotalPriceFieldSpecified As Boolean

        ''' <summary>
        ''' numCost has its own flag, separate from numTotalPrice, so one can be sent without the
        ''' other.
        ''' </summary>
        Private numCostField As Double

        Private numCostFieldSpecified As Boolean

        ''' <summary>
        ''' numBalance is stored with Double precision. A value such as 0.1 + 0.2 is written with
        ''' the binary rounding error it carries, not as a rounded currency amount.
        ''' </summary>
        Private numBalanceField As Double

        Private numBalanceFieldSpecified As Boolean

        Private numCreditLimitField As Double

        Private numCreditLimitFieldSpecified As Boolean

        Private numPatientRespField As Double

        Private numPatientRespFieldSpecified As Boolean

        ''' <summary>
        ''' Once its flag is set, blnEZCapField serializes as the XML text true or false.
        ''' </summary>
        Private blnEZCapField As Boolean

        Private blnEZCapFieldSpecified As Boolean

        ''' <summary>
        ''' Dates carry a time of day. With no DataType on the element, the serializer writes a full
        ''' xs:dateTime, so a date-only value still goes out with a midnight time and, when its Kind
        ''' is Local, the local offset.
        ''' </summary>
        Private dDateFilledField As Date

        Private dDateFilledFieldSpecified As Boolean

        Private blnChargeAccountField As Boolean

        Private blnChargeAccountFieldSpecified As Boolean

        Private blnHIPAAField As Boolean

        Private blnHIPAAFieldSpecified As Boolean

        ''' <summary>
        ''' String backing for sRowID, so it needs no presence flag; Nothing is its empty state.
        ''' </summary>
        Private sRowIDField As String

        ''' <summary>
        ''' IsNullable=True makes a Nothing string go out as an element marked xsi:nil instead of
        ''' being left out. The service therefore sees an explicit null for every string member.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sRx() As String
            Get
                ' The getter hands back the stored reference unchanged, so what a caller reads is
                ' exactly what will be serialized.
                Return Me.sRxField
            End Get
            Set(ByVal value As String)
                ' The setter takes any value, including Nothing and "", with no validation. The
                ' difference between those two shows only in the XML, as nil versus an empty
                ' element.
                Me.sRxField = value
            End Set
        End Property

        ''' <summary>
        ''' sNDC follows the same nil rule as sRx: Nothing is sent as an explicit nil element, not
        ''' left out.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sNDC() As String
            Get
                Return Me.sNDCField
            End Get
            Set(ByVal value As String)
                Me.sNDCField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sLookupCode() As String
            Get
                Return Me.sLookupCodeField
            End Get
            Set(ByVal value As String)
                Me.sLookupCodeField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sAccount() As String
            Get
                Return Me.sAccountField
            End Get
            Set(ByVal value As String)
                Me.sAccountField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sMasterAccount() As String
            Get
                Return Me.sMasterAccountField
            End Get
            Set(ByVal value As String)
                Me.sMasterAccountField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sFirstName() As String
            Get
                Return Me.sFirstNameField
            End Get
            Set(ByVal value As String)
                Me.sFirstNameField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sLastName() As String
            Get
                Return Me.sLastNameField
            End Get
            Set(ByVal value As String)
                Me.sLastNameField = value
            End Set
        End Property

        ''' <summary>
        ''' A fractional quantity such as 2.5 must be formatted by the caller before assignment. The
        ''' serializer copies the string verbatim and applies no culture rules to it.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sQty() As String
            Get
                Return Me.sQtyField
            End Get
            Set(ByVal value As String)
                Me.sQtyField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sRefill() As String
            Get
                Return Me.sRefillField
            End Get
            Set(ByVal value As String)
                Me.sRefillField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sAddress1() As String
            Get
                Return Me.sAddress1Field
            End Get
            Set(ByVal value As String)
                Me.sAddress1Field = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sAddress2() As String
            Get
                Return Me.sAddress2Field
            End Get
            Set(ByVal value As String)
                Me.sAddress2Field = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sCity() As String
            Get
                Return Me.sCityField
            End Get
            Set(ByVal value As String)
                Me.sCityField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sState() As String
            Get
                Return Me.sStateField
            End Get
            Set(ByVal value As String)
                Me.sStateField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sZip() As String
            Get
                Return Me.sZipField
            End Get
            Set(ByVal value As String)
                Me.sZipField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sPhone1() As String
            Get
                Return Me.sPhone1Field
            End Get
            Set(ByVal value As String)
                Me.sPhone1Field = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sPhone2() As String
            Get
                Return Me.sPhone2Field
            End Get
            Set(ByVal value As String)
                Me.sPhone2Field = value
            End Set
        End Property

        ''' <summary>
        ''' This is written to the XML only when dDateSpecified is True. Assigning a date without
        ''' setting the flag sends nothing, and the service never sees the date.
        ''' </summary>
        Public Property dDate() As Date
            Get
                ' For a new object this returns the default Date value, not a meaningful date.
                ' After a reply is read, check dDateSpecified before trusting it.
                Return Me.dDateField
            End Get
            Set(ByVal value As Date)
                ' Assigning dDate leaves dDateSpecified as it was; both must be set for the value
                ' to reach the service.
                Me.dDateField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlSerializer treats a Boolean named &lt;member&gt;Specified as the presence flag for
        ''' &lt;member&gt;. XmlIgnore keeps the flag itself from being written as an element. When a
        ''' response is read, the serializer sets the flag to True if the element was present.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property dDateSpecified() As Boolean
            Get
                Return Me.dDateFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                ' Setting this True while dDate still holds its default sends that default Date as
                ' a real value.
                Me.dDateFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' For example, numTotalPrice = 12.5 with numTotalPriceSpecified still False sends no
        ''' numTotalPrice element. Setting the flag to True with the value left at 0 sends an
        ''' explicit 0.
        ''' </summary>
        Public Property numTotalPrice() As Double
            Get
                ' This returns 0 when nothing was assigned. After a reply is read,
                ' numTotalPriceSpecified is what tells an absent element from a real 0.
                Return Me.numTotalPriceField
            End Get
            Set(ByVal value As Double)
                Me.numTotalPriceField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property numTotalPriceSpecified() As Boolean
            Get
                Return Me.numTotalPriceFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.numTotalPriceFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' numCost follows the same rule as numTotalPrice and is sent only while numCostSpecified
        ''' is True.
        ''' </summary>
        Public Property numCost() As Double
            Get
                Return Me.numCostField
            End Get
            Set(ByVal value As Double)
                Me.numCostField = value
            End Set
        End Property

        ''' <summary>
        ''' This flag governs numCost alone. Setting numTotalPriceSpecified has no effect on whether
        ''' numCost is written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property numCostSpecified() As Boolean
            Get
                Return Me.numCostFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.numCostFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' numBalance, numCreditLimit and numPatientResp below all default to 0 and are omitted
        ''' until their ...Specified flag is True.
        ''' </summary>
        Public Property numBalance() As Double
            Get
                ' For example, numBalance = 50 with numBalanceSpecified = True, while
                ' numCreditLimitSpecified stays False, sends a balance element and no credit-limit
                ' element.
                Return Me.numBalanceField
            End Get
            Set(ByVal value As Double)
                Me.numBalanceField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property numBalanceSpecified() As Boolean
            Get
                Return Me.numBalanceFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.numBalanceFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' Like numBalance, a credit limit of 0 is sent only when numCreditLimitSpecified is True;
        ''' otherwise the element is left out entirely.
        ''' </summary>
        Public Property numCreditLimit() As Double
            Get
                Return Me.numCreditLimitField
            End Get
            Set(ByVal value As Double)
                Me.numCreditLimitField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property numCreditLimitSpecified() As Boolean
            Get
                Return Me.numCreditLimitFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.numCreditLimitFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' numPatientResp keeps its own flag, so it can be sent even when the price and cost
        ''' members are left unspecified.
        ''' </summary>
        Public Property numPatientResp() As Double
            Get
                Return Me.numPatientRespField
            End Get
            Set(ByVal value As Double)
                Me.numPatientRespField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property numPatientRespSpecified() As Boolean
            Get
                Return Me.numPatientRespFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.numPatientRespFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' An unset Boolean is False. Without blnEZCapSpecified the service cannot tell False from
        ''' absent, so set the flag whenever False is meant.
        ''' </summary>
        Public Property blnEZCap() As Boolean
            Get
                ' When a reply lacks the element, reading blnEZCap gives False. blnEZCapSpecified
                ' is the only way to tell that from a real False.
                Return Me.blnEZCapField
            End Get
            Set(ByVal value As Boolean)
                Me.blnEZCapField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property blnEZCapSpecified() As Boolean
            Get
                Return Me.blnEZCapFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.blnEZCapFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' Like dDate, this is only sent while dDateFilledSpecified is True.
        ''' </summary>
        Public Property dDateFilled() As Date
            Get
                ' Reading this before dDateFilledSpecified is True returns the default Date value.
                Return Me.dDateFilledField
            End Get
            Set(ByVal value As Date)
                ' Set this together with dDateFilledSpecified. Setting dDate or its flag does not
                ' affect this member.
                Me.dDateFilledField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property dDateFilledSpecified() As Boolean
            Get
                Return Me.dDateFilledFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.dDateFilledFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' This has the same False-versus-absent rule as blnEZCap.
        ''' </summary>
        Public Property blnChargeAccount() As Boolean
            Get
                ' An unset blnChargeAccount reads as False. When False is the intended value, set
                ' blnChargeAccountSpecified to True so the service receives it.
                Return Me.blnChargeAccountField
            End Get
            Set(ByVal value As Boolean)
                Me.blnChargeAccountField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property blnChargeAccountSpecified() As Boolean
            Get
                Return Me.blnChargeAccountFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.blnChargeAccountFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' This has the same False-versus-absent rule as blnEZCap.
        ''' </summary>
        Public Property blnHIPAA() As Boolean
            Get
                ' blnHIPAA sends only once blnHIPAASpecified is True, so both must be set for an
                ' explicit true or false.
                Return Me.blnHIPAAField
            End Get
            Set(ByVal value As Boolean)
                Me.blnHIPAAField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property blnHIPAASpecified() As Boolean
            Get
                Return Me.blnHIPAAFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.blnHIPAAFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' sRowID comes last. Reordering these properties can change the element order the service
        ''' receives.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sRowID() As String
            Get
                ' Like the other strings, this returns Nothing until something is assigned or a
                ' reply supplies a value.
                Return Me.sRowIDField
            End Get
            Set(ByVal value As String)
                Me.sRowIDField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' This is the reply to a customer submission. sStatus and sMessage are plain strings with no
    ''' fixed set of values here, and any of these members may be Nothing when the service returns
    ''' nil.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
       System.SerializableAttribute(), _
       System.Diagnostics.DebuggerStepThroughAttribute(), _
       System.ComponentModel.DesignerCategoryAttribute("code"), _
       System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/CashRegister2")> _
    Public Class SendCust_Response

        ''' <summary>
        ''' Holds the account number as the reply gives it. It stays Nothing when the reply marks it
        ''' nil or omits it.
        ''' </summary>
        Private sCustAcctNumField As String

        Private sFirstNameField As String

        Private sLastNameField As String

        Private sMasterAccountField As String

        ''' <summary>
        ''' sMessage is free text from the reply, and this class gives no meaning to its content.
        ''' </summary>
        Private sMessageField As String

        Private sRowIDField As String

        ''' <summary>
        ''' sStatus carries the outcome as text. Callers compare it themselves; no enum or constant
        ''' here constrains it.
        ''' </summary>
        Private sStatusField As String

        ''' <summary>
        ''' Members are listed in alphabetical order. Keep that order if members are added, so the
        ''' element sequence stays the same.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sCustAcctNum() As String
            Get
                ' Returns the value read from the reply, with no trimming or conversion.
                Return Me.sCustAcctNumField
            End Get
            Set(ByVal value As String)
                Me.sCustAcctNumField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sFirstName() As String
            Get
                Return Me.sFirstNameField
            End Get
            Set(ByVal value As String)
                Me.sFirstNameField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sLastName() As String
            Get
                Return Me.sLastNameField
            End Get
            Set(ByVal value As String)
                Me.sLastNameField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sMasterAccount() As String
            Get
                Return Me.sMasterAccountField
            End Get
            Set(ByVal value As String)
                Me.sMasterAccountField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sMessage() As String
            Get
                ' sMessage may be Nothing even when sStatus is set, so check it before use.
                Return Me.sMessageField
            End Get
            Set(ByVal value As String)
                Me.sMessageField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sRowID() As String
            Get
                Return Me.sRowIDField
            End Get
            Set(ByVal value As String)
                Me.sRowIDField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sStatus() As String
            Get
                ' Handle a Nothing status, which a reply can give when the element is nil.
                Return Me.sStatusField
            End Get
            Set(ByVal value As String)
                Me.sStatusField = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' This is handed to SubmitSendCustCompletedEventHandler when an asynchronous call ends. It
    ''' carries the service's result, or the error or cancellation in its place.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/CashRegister2")> _
    Public Class SendCust

        ''' <summary>
        ''' Each Boolean, Date and Double in SendCust is paired with a ...FieldSpecified field. A
        ''' new value-type member needs the same pairing, or its default will be sent every time.
        ''' </summary>
        Private blnAccountActiveField As Boolean

        Private blnAccountActiveFieldSpecified As Boolean

        Private blnChargeAccountField As Boolean

        Private blnChargeAccountFieldSpecified As Boolean

        Private blnEZCapField As Boolean

        Private blnEZCapFieldSpecified As Boolean

        Private blnHIPAAField As Boolean

        Private blnHIPAAFieldSpecified As Boolean

        Private blnTaxExemptField As Boolean

        Private blnTaxExemptFieldSpecified As Boolean

        ''' <summary>
        ''' The date of birth is serialized as a full xs:dateTime, so its time part and Kind travel
        ''' with it.
        ''' </summary>
        Private dDOBField As Date

        Private dDOBFieldSpecified As Boolean

        ''' <summary>
        ''' numARBalance is a Double and is written in invariant format, such as 125.75.
        ''' </summary>
        Private numARBalanceField As Double

        Private numARBalanceFieldSpecified As Boolean

        Private numCreditLimitField As Double

        Private numCreditLimitFieldSpecified As Boolean

        Private sAccountField As String

        Private sAddress1Field As String

        Private sAddress2Field As String

        Private sCityField As String

        Private sFirstNameField As String

        Private sLastNameField As String

        Private sMasterAccountField As String

        ''' <summary>
        ''' sPatientNotes is free text. Nothing here limits its length or content before it is
        ''' serialized.
        ''' </summary>
        Private sPatientNotesField As String

        Private sPhone1Field As String

        Private sPhone2Field As String

        Private sRowIDField As String

        Private sStateField As String

        Private sZipField As String

        ''' <summary>
        ''' An account meant to be inactive must set blnAccountActive to False and
        ''' blnAccountActiveSpecified to True; with the flag left False, no active-state element is
        ''' sent.
        ''' </summary>
        Public Property blnAccountActive() As Boolean
            Get
                Return Me.blnAccountActiveField
            End Get
            Set(ByVal value As Boolean)
                Me.blnAccountActiveField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property blnAccountActiveSpecified() As Boolean
            Get
                Return Me.blnAccountActiveFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.blnAccountActiveFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' This blnChargeAccount belongs to SendCust and is separate from the one on SendRx, so
        ''' setting one does not set the other.
        ''' </summary>
        Public Property blnChargeAccount() As Boolean
            Get
                Return Me.blnChargeAccountField
            End Get
            Set(ByVal value As Boolean)
                Me.blnChargeAccountField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property blnChargeAccountSpecified() As Boolean
            Get
                Return Me.blnChargeAccountFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.blnChargeAccountFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' Like every Boolean in this class, blnEZCap is sent only while its Specified flag is
        ''' True.
        ''' </summary>
        Public Property blnEZCap() As Boolean
            Get
                Return Me.blnEZCapField
            End Get
            Set(ByVal value As Boolean)
                Me.blnEZCapField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property blnEZCapSpecified() As Boolean
            Get
                Return Me.blnEZCapFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.blnEZCapFieldSpecified = value
            End Set
        End Property

        Public Property blnHIPAA() As Boolean
            Get
                Return Me.blnHIPAAField
            End Get
            Set(ByVal value As Boolean)
                Me.blnHIPAAField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property blnHIPAASpecified() As Boolean
            Get
                Return Me.blnHIPAAFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.blnHIPAAFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' A tax-exempt value of False reaches the service only when blnTaxExemptSpecified is True.
        ''' </summary>
        Public Property blnTaxExempt() As Boolean
            Get
                Return Me.blnTaxExemptField
            End Get
            Set(ByVal value As Boolean)
                Me.blnTaxExemptField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property blnTaxExemptSpecified() As Boolean
            Get
                Return Me.blnTaxExemptFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.blnTaxExemptFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' This returns the default Date until a value is assigned. Check dDOBSpecified to see
        ''' whether a reply carried a birth date.
        ''' </summary>
        Public Property dDOB() As Date
            Get
                Return Me.dDOBField
            End Get
            Set(ByVal value As Date)
                Me.dDOBField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property dDOBSpecified() As Boolean
            Get
                Return Me.dDOBFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.dDOBFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' For example, numARBalance = 0 with numARBalanceSpecified = True sends an explicit zero
        ''' balance, whereas leaving the flag False sends nothing.
        ''' </summary>
        Public Property numARBalance() As Double
            Get
                Return Me.numARBalanceField
            End Get
            Set(ByVal value As Double)
                Me.numARBalanceField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property numARBalanceSpecified() As Boolean
            Get
                Return Me.numARBalanceFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.numARBalanceFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' numCreditLimit here is independent of SendRx.numCreditLimit, and each type has its own
        ''' flag.
        ''' </summary>
        Public Property numCreditLimit() As Double
            Get
                Return Me.numCreditLimitField
            End Get
            Set(ByVal value As Double)
                Me.numCreditLimitField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property numCreditLimitSpecified() As Boolean
            Get
                Return Me.numCreditLimitFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.numCreditLimitFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' Every string member of SendCust is nullable, so a Nothing value goes out as nil instead
        ''' of being left out.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sAccount() As String
            Get
                Return Me.sAccountField
            End Get
            Set(ByVal value As String)
                Me.sAccountField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sAddress1() As String
            Get
                Return Me.sAddress1Field
            End Get
            Set(ByVal value As String)
                Me.sAddress1Field = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sAddress2() As String
            Get
                Return Me.sAddress2Field
            End Get
            Set(ByVal value As String)
                Me.sAddress2Field = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sCity() As String
            Get
                Return Me.sCityField
            End Get
            Set(ByVal value As String)
                Me.sCityField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sFirstName() As String
            Get
                Return Me.sFirstNameField
            End Get
            Set(ByVal value As String)
                Me.sFirstNameField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sLastName() As String
            Get
                Return Me.sLastNameField
            End Get
            Set(ByVal value As String)
                Me.sLastNameField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sMasterAccount() As String
            Get
                Return Me.sMasterAccountField
            End Get
            Set(ByVal value As String)
                Me.sMasterAccountField = value
            End Set
        End Property

        ''' <summary>
        ''' Notes assigned as "" are sent as an empty element, while Nothing is sent as nil, so the
        ''' receiver can tell cleared notes from unset notes.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sPatientNotes() As String
            Get
                Return Me.sPatientNotesField
            End Get
            Set(ByVal value As String)
                Me.sPatientNotesField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sPhone1() As String
            Get
                Return Me.sPhone1Field
            End Get
            Set(ByVal value As String)
                Me.sPhone1Field = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sPhone2() As String
            Get
                Return Me.sPhone2Field
            End Get
            Set(ByVal value As String)
                Me.sPhone2Field = value
            End Set
        End Property

        ''' <summary>
        ''' sRowID carries the same kind of identifier string as on SendRx and SendCust_Response.
        ''' This class does not generate or check it.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sRowID() As String
            Get
                Return Me.sRowIDField
            End Get
            Set(ByVal value As String)
                Me.sRowIDField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sState() As String
            Get
                Return Me.sStateField
            End Get
            Set(ByVal value As String)
                Me.sStateField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sZip() As String
            Get
                Return Me.sZipField
            End Get
            Set(ByVal value As String)
                Me.sZipField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Reply to a prescription operation. It carries only sStatus, and which status texts mean
    ''' success is not defined here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/CashRegister2")> _
    Public Class SendRx_Response

        ''' <summary>
        ''' Stays Nothing when the reply marks sStatus nil.
        ''' </summary>
        Private sStatusField As String

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sStatus() As String
            Get
                Return Me.sStatusField
            End Get
            Set(ByVal value As String)
                Me.sStatusField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One charge record: a date, a ChargeType, an amount, a master account, a description and a
    ''' list of sub-account strings. Value-type members follow the same Specified-flag rule as the
    ''' other types.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/CashRegister2")> _
    Public Class SendCharge

        ''' <summary>
        ''' dPayDate is sent only while dPayDateSpecified is True, and otherwise no payment date
        ''' element is written.
        ''' </summary>
        Private dPayDateField As Date

        Private dPayDateFieldSpecified As Boolean

        ''' <summary>
        ''' oTypeField defaults to the first ChargeType member. It is written only when
        ''' oTypeFieldSpecified is True.
        ''' </summary>
        Private oTypeField As ChargeType

        Private oTypeFieldSpecified As Boolean

        ''' <summary>
        ''' sAmount is text, so "12.50" is sent exactly as typed with no decimal or currency check;
        ''' the caller sets the format.
        ''' </summary>
        Private sAmountField As String

        Private sMasterAccountField As String

        Private sPayDescriptionField As String

        ''' <summary>
        ''' The sub-account list is held as a plain string array, and this class does not check it
        ''' for duplicates or empty entries.
        ''' </summary>
        Private oSubAccountsField As String()

        Public Property dPayDate() As Date
            Get
                Return Me.dPayDateField
            End Get
            Set(ByVal value As Date)
                Me.dPayDateField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property dPayDateSpecified() As Boolean
            Get
                Return Me.dPayDateFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.dPayDateFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' For example, oType = CHARGE with oTypeSpecified still False sends no type element.
        ''' Setting only oTypeSpecified = True sends the default PAYMENT.
        ''' </summary>
        Public Property oType() As ChargeType
            Get
                Return Me.oTypeField
            End Get
            Set(ByVal value As ChargeType)
                Me.oTypeField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property oTypeSpecified() As Boolean
            Get
                Return Me.oTypeFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.oTypeFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' A Nothing amount is sent as nil, not as 0, because the member is a nullable string.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sAmount() As String
            Get
                Return Me.sAmountField
            End Get
            Set(ByVal value As String)
                Me.sAmountField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sMasterAccount() As String
            Get
                Return Me.sMasterAccountField
            End Get
            Set(ByVal value As String)
                Me.sMasterAccountField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
        Public Property sPayDescription() As String
            Get
                Return Me.sPayDescriptionField
            End Get
            Set(ByVal value As String)
                Me.sPayDescriptionField = value
            End Set
        End Property

        ''' <summary>
        ''' For example, {"A", "B"} is written as one oSubAccounts wrapper holding two string items
        ''' in the arrays namespace. An empty array gives an empty wrapper, and Nothing gives a
        ''' wrapper marked nil.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=True), System.Xml.Serialization.XmlArrayItemAttribute([Namespace]:="http://schemas.microsoft.com/2003/10/Serialization/Arrays")>
        Public Property oSubAccounts() As String()
            Get
                ' Returns the same array reference that was assigned, so changing an element
                ' afterward changes what is serialized.
                Return Me.oSubAccountsField
            End Get
            Set(ByVal value As String())
                Me.oSubAccountsField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' SendCharge_Response has no members. Deserializing a reply into it keeps no data; any child
    ''' elements are skipped as unknown, not treated as errors.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/CashRegister2")> _
    Public Class SendCharge_Response
    End Class

    ''' <summary>
    ''' POSRequest has no members and serializes as an empty element of its type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/CashRegister2")> _
    Public Class POSRequest
    End Class

    ''' <summary>
    ''' Poll_Response has no members, so a caller can learn only whether a reply object came back,
    ''' not anything inside it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/CashRegister2")> _
    Public Class Poll_Response
    End Class

    ''' <summary>
    ''' Completion arguments for the customer send. Error, Cancelled and UserState come from
    ''' AsyncCompletedEventArgs, and Result adds the typed reply.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class SubmitSendCustCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' This is the raw result array from the SOAP call. Only element 0 is read.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Friend: only code in this assembly builds these args. results may be Nothing when the
        ''' call failed or was cancelled, which is why Result checks first.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class receives exception and cancelled here, which is what lets
            ' RaiseExceptionIfNecessary throw later when Result is read.
            MyBase.New(exception, cancelled, userState)
            ' The array reference is stored as given, with no copy, and it is read only through
            ' Result.
            Me.results = results
        End Sub

        ''' <summary>
        ''' Typed view of results(0). A reply of any other type makes the CType cast throw
        ''' InvalidCastException.
        ''' </summary>
        Public ReadOnly Property Result() As SendCust_Response
            Get
                ' This throws when Error is set or the call was cancelled, before results(0) is
                ' touched. So Result is read only for a call that succeeded. Check e.Error and
                ' e.Cancelled first to avoid the exception.
                Me.RaiseExceptionIfNecessary()
                ' CType passes Nothing through, so a nil reply gives Nothing rather than an error.
                Return CType(Me.results(0), SendCust_Response)
            End Get
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class SubmitSendRxCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Same layout as SubmitSendCustCompletedEventArgs: one result in element 0.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Same pattern as SubmitSendCustCompletedEventArgs: outcome data to the base, raw results
        ''' kept here.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Read this only after confirming e.Error is Nothing and e.Cancelled is False.
        ''' </summary>
        Public ReadOnly Property Result() As SendRx_Response
            Get
                ' This throws on error or cancellation before the array is indexed.
                Me.RaiseExceptionIfNecessary()
                ' RaiseExceptionIfNecessary throws TargetInvocationException, with the failure as
                ' InnerException, when Error is set. It throws InvalidOperationException when the
                ' call was only cancelled.
                Return CType(Me.results(0), SendRx_Response)
            End Get
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class SubmitDeleteRxCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Same layout as SubmitSendCustCompletedEventArgs: one result in element 0.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Constructed the same way as the send-prescription args, and only from within this
        ''' assembly.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' A delete returns the same SendRx_Response type as a send, so one handler shape can read
        ''' both replies.
        ''' </summary>
        Public ReadOnly Property Result() As SendRx_Response
            Get
                ' This throws on error or cancellation before the array is indexed.
                Me.RaiseExceptionIfNecessary()
                ' A nil reply gives Nothing here, so check the result before reading sStatus.
                Return CType(Me.results(0), SendRx_Response)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The kind of a charge record. XmlSerializer writes these members by name, not by number.
    ''' Renaming a member changes the text sent, and a reply carrying a name not listed here fails
    ''' to deserialize.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/CashRegister2")> _
    Public Enum ChargeType
        ''' <summary>
        ''' PAYMENT is the default value, so an unassigned ChargeType field is sent as PAYMENT.
        ''' </summary>
        PAYMENT
        ''' <summary>
        ''' CHARGE has the underlying value 1, but only the name CHARGE appears in the XML.
        ''' </summary>
        CHARGE
        ''' <summary>
        ''' Reordering members would change the numbers stored in ChargeType variables but not the
        ''' text sent.
        ''' </summary>
        CREDIT
    End Enum

    ''' <summary>
    ''' Completion arguments for the charge send. Its Result type has no members, so Error and
    ''' Cancelled carry most of the useful outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class SubmitSendChargeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' results may be Nothing on failure. Result only indexes it after the error check.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Returns an instance with nothing to read, or Nothing for a nil reply.
        ''' </summary>
        Public ReadOnly Property Result() As SendCharge_Response
            Get
                ' This throws on error or cancellation before the array is indexed.
                Me.RaiseExceptionIfNecessary()
                ' A non-Nothing result here confirms only that a reply object was present.
                Return CType(Me.results(0), SendCharge_Response)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for the POS request. Unlike the others, it exposes a String result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class SubmitPOSRequestCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' Stores the outcome the same way as the other completion argument classes; results may be
        ''' Nothing on failure.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' The POS request returns a bare string rather than a response object, so callers parse
        ''' its content themselves.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                ' This throws on error or cancellation before the array is indexed.
                Me.RaiseExceptionIfNecessary()
                ' CType from Object to String uses VB conversion rules, so a Nothing result gives
                ' Nothing and a non-string value would be converted to text.
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for the poll request, with Result typed as the member-less
    ''' Poll_Response.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class SubmitPollRequestCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' Outcome data goes to the base class; the raw results are kept for Result.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Poll_Response
            Get
                ' This throws on error or cancellation before the array is indexed.
                Me.RaiseExceptionIfNecessary()
                ' This yields Nothing for a nil reply, otherwise an empty Poll_Response instance.
                Return CType(Me.results(0), Poll_Response)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' This uses the base AsyncCompletedEventArgs, so handlers get only error, cancellation and
    ''' user state, with no Result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")> _
    Public Delegate Sub DoWorkCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    ''' <summary>
    ''' These completion handlers are raised once per asynchronous call. The userState passed with
    ''' the call comes back in e.UserState, which lets a handler tell concurrent calls apart.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")> _
    Public Delegate Sub SubmitSendCustCompletedEventHandler(ByVal sender As Object, ByVal e As SubmitSendCustCompletedEventArgs)

    ''' <summary>
    ''' The handler receives SubmitSendRxCompletedEventArgs, whose Result is a SendRx_Response.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")> _
    Public Delegate Sub SubmitSendRxCompletedEventHandler(ByVal sender As Object, ByVal e As SubmitSendRxCompletedEventArgs)

    ''' <summary>
    ''' The delete handler's args also expose a SendRx_Response. A handler written for sends can
    ''' read the same fields here, but the argument types differ, so it needs its own signature.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")> _
    Public Delegate Sub SubmitDeleteRxCompletedEventHandler(ByVal sender As Object, ByVal e As SubmitDeleteRxCompletedEventArgs)

    ''' <summary>
    ''' A handler for charges should rely on e.Error and e.Cancelled, since Result carries no data.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")> _
    Public Delegate Sub SubmitSendChargeCompletedEventHandler(ByVal sender As Object, ByVal e As SubmitSendChargeCompletedEventArgs)

    ''' <summary>
    ''' A handler for POS requests receives the reply as a string in e.Result and parses it itself.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")> _
    Public Delegate Sub SubmitPOSRequestCompletedEventHandler(ByVal sender As Object, ByVal e As SubmitPOSRequestCompletedEventArgs)

    ''' <summary>
    ''' The poll handler's e.Result is a Poll_Response with no members, so only its presence, plus
    ''' Error and Cancelled, tells the handler anything.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")> _
    Public Delegate Sub SubmitPollRequestCompletedEventHandler(ByVal sender As Object, ByVal e As SubmitPollRequestCompletedEventArgs)

End Namespace
