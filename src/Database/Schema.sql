-- The store database tables and columns that AuditorNET's SQL names (SQL Server, T-SQL).

CREATE TABLE [Department] (
    ID int IDENTITY(1,1) NOT NULL, Name nvarchar(30)
);

CREATE TABLE [Category] (
    ID int IDENTITY(1,1) NOT NULL, DepartmentID int, Name nvarchar(30)
);

CREATE TABLE [Item] (
    Description nvarchar(30), LastUpdated datetime, ItemLookupCode nvarchar(25), Price money, Taxable bit,
    DateCreated datetime, SupplierID int, Quantity float, DepartmentID int, CategoryID int, SubDescription1 nvarchar(30),
    SubDescription2 nvarchar(30), SubDescription3 nvarchar(30), BinLocation nvarchar(20), BuyDownPrice money, BuyDownQuantity float,
    CommissionAmount money, CommissionMaximum money, CommissionMode int, CommissionPercentProfit real, CommissionPercentSale real,
    FoodStampable bit, HQID int, ItemNotDiscountable bit, QuantityCommitted float, SerialNumberCount int, TareWeightPercent float,
    MessageID int, PriceA money, PriceB money, PriceC money, SalePrice money, QuantityDiscountID int, TaxID int, ItemType smallint,
    Cost money, ReorderPoint float, RestockLevel float, TareWeight float, TagAlongItem int, TagAlongQuantity float, ParentItem int,
    ParentQuantity float, BarcodeFormat smallint, PriceLowerBound money, PriceUpperBound money, PictureName nvarchar(50),
    ExtendedDescription nvarchar(max), UnitOfMeasure nvarchar(4), SubCategoryID int, QuantityEntryNotAllowed bit,
    PriceMustBeEntered bit, BlockSalesReason nvarchar(30), Weight float, LastCost money, ReplacementCost money, WebItem bit,
    BlockSalesType int, BlockSalesScheduleID int, SaleType int, SaleScheduleID int, Consignment bit, Inactive bit, DoNotOrder bit,
    MSRP money, Content nvarchar(max), UsuallyShip nvarchar(255)
);

CREATE TABLE [Customer] (
    ID int IDENTITY(1,1) NOT NULL, AccountNumber nvarchar(20), FirstName nvarchar(30), LastName nvarchar(50),
    Company nvarchar(50), Title nvarchar(20), Address nvarchar(50), Address2 nvarchar(50), City nvarchar(50), State nvarchar(20),
    Zip nvarchar(15), Country nvarchar(20), PhoneNumber nvarchar(30), FaxNumber nvarchar(30), EmailAddress nvarchar(255),
    AccountTypeID int, CustomDate1 datetime, CreditLimit money, AccountBalance money, StoreID int, AssessFinanceCharges bit,
    LimitPurchase bit, CustomNumber1 float, CustomNumber2 float, CustomNumber3 float, CustomNumber4 float, CustomNumber5 float,
    CustomText1 nvarchar(30), CustomText2 nvarchar(30), CustomText3 nvarchar(30), CustomText4 nvarchar(30), CustomText5 nvarchar(30),
    GlobalCustomer bit, HQID int, LastClosingBalance money, PrimaryShipToID int, LayawayCustomer bit, Employee bit,
    TotalSales money, LastVisit datetime, TotalSavings money, CurrentDiscount real, PriceLevel smallint, TaxExempt bit,
    TaxNumber nvarchar(20), PictureName nvarchar(50), DefaultShippingServiceID int, CashierID int, SalesRepID int, Notes nvarchar(max)
);

CREATE TABLE [NLTransaction] (
    RxNumber nvarchar(20), RefillNumber nvarchar(10), Account nvarchar(20), DateFilled datetime, NDC nvarchar(100),
    Qty float, TotalPrice money, PatientResp money, ItemLookupCode nvarchar(25), DateCreated datetime, SubAcct nvarchar(20)
);

CREATE TABLE [NLSSTxnArchive] (
    txn_text nvarchar(max)
);

CREATE TABLE [NLSSSigCap] (
    TxnRefNumber nvarchar(50), Status int, LastUpdated datetime, CustAcct nvarchar(20)
);

CREATE TABLE [NLSSFeedback] (
    Acct_nbr nvarchar(20)
);

CREATE TABLE [NLSubAccount] (
    MasterCustomer nvarchar(20)
);

CREATE TABLE [NLSignature] (
    ReferenceID nvarchar(50), SigDescription nvarchar(50), Signature nvarchar(max), SigImage image
);

CREATE TABLE [AccountReceivable] (
    ID int IDENTITY(1,1) NOT NULL, StoreID int, CustomerID int, Date datetime, DueDate datetime,
    OriginalAmount money, TransactionNumber nvarchar(20), Type int, Balance money
);

CREATE TABLE [AccountReceivableHistory] (
    StoreID int, AccountReceivableID int, BatchNumber int, Amount money, PaymentID int,
    Comment nvarchar(255), CashierID int, Date datetime, HistoryType int, TransferArID int, ReasonCodeID int,
    RemoteStoreID int, RemotePaymentID int
);

CREATE TABLE [Batch] (
    BatchNumber int
);
