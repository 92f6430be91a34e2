-- The tables and columns that the library's jobs use, and the settings rows they read.
-- SQLite-valid DDL with SQL Server's type names (see README.md): identity keys INTEGER PRIMARY KEY,
-- amounts float, text defaults '' and numbers 0 where the code reads them unchecked.

-- System settings read through SysServer.DB_GetSystemValue (30001: field names whose edits are logged).
CREATE TABLE SysSystemValue (
    SystemID int PRIMARY KEY,
    SystemValue nvarchar(2000) NOT NULL DEFAULT ''
);
INSERT INTO SysSystemValue (SystemID, SystemValue) VALUES (30001, '');
-- 15000: exchange rates are kept per department (1) or for all (0).
INSERT INTO SysSystemValue (SystemID, SystemValue) VALUES (15000, '0');

-- Bank receipts and their detail rows (held for or used by a voucher).
CREATE TABLE FinBankCash (
    BankCashID INTEGER PRIMARY KEY,
    MakingDate datetime, MakingPersonNo nvarchar(20) DEFAULT '',
    LatestDate datetime, LatestPersonNo nvarchar(20) DEFAULT '',
    BankType int DEFAULT 0, CdtDbtType int DEFAULT 0,
    CdtDbtObjectNo nvarchar(50) DEFAULT '', CdtDbtObjectName nvarchar(200) DEFAULT '',
    BankDate datetime, BankCurrency int DEFAULT 0, BankAmount float DEFAULT 0,
    BankNo nvarchar(100) DEFAULT '', BankName nvarchar(100) DEFAULT '',
    FeeCurrency int DEFAULT 0, FeeAmount float DEFAULT 0,
    FeeBankNo nvarchar(100) DEFAULT '', FeeBankName nvarchar(100) DEFAULT '',
    BankRate int DEFAULT 0, SectionNo nvarchar(50) DEFAULT '', BankRemark nvarchar(500) DEFAULT '',
    PostedType int DEFAULT 0, BankNumber nvarchar(50) DEFAULT '', AccountRemark nvarchar(500) DEFAULT '',
    DepartmentNo nvarchar(20) DEFAULT '', OverFeeAmount float DEFAULT 0,
    BankCashCode nvarchar(50) DEFAULT '', CustomerCode nvarchar(50) DEFAULT '',
    CodeType int DEFAULT 0, OrderBillID int DEFAULT -1, SettledType int DEFAULT 0,
    SubVoucherCode nvarchar(50) DEFAULT '', OppositeBank nvarchar(100) DEFAULT '',
    OppositeBankAccount nvarchar(50) DEFAULT '', FrmType int DEFAULT 0,
    DeleteFlag int DEFAULT 0, DeletePsnNo nvarchar(20) DEFAULT '', DeleteDate datetime,
    VoucherID int DEFAULT -1, PostedFlag int DEFAULT 0, PostedPersonNo nvarchar(20) DEFAULT '',
    PostedDate datetime, BankAccount nvarchar(50) DEFAULT '', OccupyAmount float DEFAULT 0,
    Begindate datetime, EffectFlag int DEFAULT 0
);
CREATE TABLE FinBankCashDtl (
    BankCashDtlID INTEGER PRIMARY KEY,
    BankCashID int DEFAULT 0,
    FeeAmount float NOT NULL DEFAULT 0,
    MakingDate datetime,
    MakingPersonNo nvarchar(20) DEFAULT '',
    VoucherID int DEFAULT -1
);

-- Operation log (AWFMSMainBase.SysAccLog and modSysLog).
CREATE TABLE SysAccLog (
    SysAccLogID INTEGER PRIMARY KEY,
    AccLogType int DEFAULT 0, AccountID int DEFAULT 0, InvoiceID int DEFAULT 0,
    CheckNoteID int DEFAULT 0, HBillID int DEFAULT 0, OrderBillID int DEFAULT 0,
    VoucherID int DEFAULT 0, WMSOutPreMainID int DEFAULT 0, B2CExpressID int DEFAULT 0,
    Out5ID int DEFAULT 0,
    OperateDate datetime, OperatePersonNo nvarchar(20) DEFAULT '', OperateNote nvarchar(500) DEFAULT '',
    InvoiceCode nvarchar(50) DEFAULT '', CallCode nvarchar(50) DEFAULT '', CheckCode nvarchar(50) DEFAULT '',
    SubAccountCode nvarchar(50) DEFAULT '', OverFeeAmount float DEFAULT 0, BankNo nvarchar(100) DEFAULT '',
    AccountPayType int DEFAULT 0, FeeTypeNo nvarchar(50) DEFAULT ''
);

-- Accounts (billed charges), order fees, check notes and their details.
CREATE TABLE SvcAccount (
    AccountID INTEGER PRIMARY KEY,
    AccountCode nvarchar(20) DEFAULT '', CheckNoteID int DEFAULT -1, AccountObjectNo nvarchar(20) DEFAULT '',
    CreditDebitType int DEFAULT 0, AccountType int DEFAULT 0, CurrencyType int DEFAULT 0,
    TotalFeeAmount float DEFAULT 0, TotalTaxAmount float DEFAULT 0, TaxAmount float DEFAULT 0,
    AccExchRate float DEFAULT 0, ExchangeRate float DEFAULT 0, CheckAmount float DEFAULT 0, PaidAmount float DEFAULT 0,
    UnitPrice float DEFAULT 0, Unit float DEFAULT 0,
    CheckFlag int DEFAULT 0, CheckDate datetime, CheckPersonNo nvarchar(20) DEFAULT '',
    ConfirmFlag int DEFAULT 0, ConfirmDate datetime, ConfirmPersonNo nvarchar(20) DEFAULT '',
    PayFlag int DEFAULT 0, PayDate datetime, PayPersonNo nvarchar(20) DEFAULT '',
    PrintFlag int DEFAULT 0, PrintDate datetime, PrintPersonNo nvarchar(20) DEFAULT '', InvoiceCode nvarchar(50) DEFAULT '',
    OverFlag int DEFAULT 0, OverDate datetime, OverPersonNo nvarchar(20) DEFAULT '', OverFeeAmount float DEFAULT 0,
    FinOverFlag int DEFAULT 0, FinOverDate datetime, FinOverPersonNo nvarchar(20) DEFAULT '', FinCloseFlag int DEFAULT 0,
    FinCloseDate datetime, FinClosePersonNo nvarchar(20) DEFAULT '', Zhangqi nvarchar(6) DEFAULT '',
    VoucherID int DEFAULT -1, Costcenter nvarchar(20) DEFAULT '',
    TaxRate float DEFAULT 0, FinItemProjectType int DEFAULT 0, MgrcostFeeTypeNo nvarchar(20) DEFAULT '', MgrcostFeeRemark nvarchar(200) DEFAULT '',
    MgrcostFeeDepartmentNo nvarchar(20) DEFAULT '', MgrcostFeeSessionNo nvarchar(20) DEFAULT '', MgrcostFeeUserNo nvarchar(20) DEFAULT '',
    MgrcostFeeCostCenterNo nvarchar(20) DEFAULT '', MgrcostFeeObjectNo nvarchar(20) DEFAULT '',
    AccFeeCategoryType int DEFAULT 0, OldInvoID int DEFAULT -1, ProfitID int DEFAULT -1, ProInvoceID nvarchar(20) DEFAULT '',
    RedFlag int DEFAULT 0, RedDate datetime, RedPersonNo nvarchar(20) DEFAULT '',
    StatementFlag int DEFAULT 0, AccProFlag int DEFAULT 0, SuperChangeFlag int DEFAULT 0, PrintPreFlag int DEFAULT 0,
    AccVoucherID int DEFAULT -1, InvoID int DEFAULT -1, InvPreID int DEFAULT -1, HBillID int DEFAULT -1, OrderBillID int DEFAULT -1,
    LockFeeDate datetime, CHKNumber nvarchar(20) DEFAULT '', FeeChkCode nvarchar(50) DEFAULT '',
    APANumber nvarchar(20) DEFAULT '', FeeAPACode nvarchar(50) DEFAULT '',
    FeeObjectNo nvarchar(20) DEFAULT '', FeeTypeNo nvarchar(10) DEFAULT '', DepartmentNo nvarchar(10) DEFAULT '',
    SectionNo nvarchar(10) DEFAULT '', CostBranchNo nvarchar(10) DEFAULT '', ExternalAuthority nvarchar(50) DEFAULT '',
    AccountNote nvarchar(500) DEFAULT '', MakingDate datetime, MakingPersonNo nvarchar(20) DEFAULT '',
    TaxRateType int DEFAULT 0, InnerFeeType int DEFAULT 0, InnerType int DEFAULT 0, AccountPayType int DEFAULT 0,
    TranseferType int DEFAULT 0, YSFeeChkFlag int DEFAULT 0
);
CREATE TABLE SvcOrderFee (
    OrderFeeID INTEGER PRIMARY KEY,
    AccountID int DEFAULT -1, OrderBillID int DEFAULT -1, HBillID int DEFAULT -1,
    CreditDebitType int DEFAULT 0, CurrencyType int DEFAULT 0, AccountType int DEFAULT 0,
    FeeTypeNo nvarchar(10) DEFAULT '', FeeObjectNo nvarchar(20) DEFAULT '',
    ExchangeRate float DEFAULT 0, FeeAmount float DEFAULT 0, TaxAmount float DEFAULT 0,
    OrderFeeNote nvarchar(500) DEFAULT '', InvoiceID int DEFAULT -1
);
CREATE TABLE SvcOrderProfitMonth (
    OrderProfitMonthID INTEGER PRIMARY KEY,
    HBillID int DEFAULT -1, ProfitDate datetime, Zhangqi nvarchar(20) DEFAULT '',
    IncomeRMB float DEFAULT 0, CostRMB float DEFAULT 0, MakingDate datetime, MakingPersonNo nvarchar(20) DEFAULT ''
);
CREATE TABLE SvcCheckNote (
    CheckNoteID INTEGER PRIMARY KEY,
    CheckNoteFlowCode nvarchar(20) DEFAULT '', CheckNoteCode nvarchar(50) DEFAULT '',
    CheckNoteType int DEFAULT 0, CheckStatus int DEFAULT 0, CheckNote nvarchar(4000) DEFAULT '',
    CheckObjectNo nvarchar(20) DEFAULT '', CheckContactNo nvarchar(20) DEFAULT '',
    CheckContactTel nvarchar(50) DEFAULT '', CheckContactEmail nvarchar(100) DEFAULT '',
    ChkCurrType int DEFAULT 0, ChkExchRate float DEFAULT 0, ChkCdtDbtType int DEFAULT 0,
    ChkTotalAmount float DEFAULT 0, ChkTotalCreditRMB float DEFAULT 0, ChkTotalDebitRMB float DEFAULT 0,
    DepartmentNo nvarchar(10) DEFAULT '', AirSeaType int DEFAULT 0, ImExType int DEFAULT 0,
    InnerType int DEFAULT 0, ISFMSFlag int DEFAULT 0,
    ApplyFlag int DEFAULT 0, ApplyDate datetime, ApplyPersonNo nvarchar(20) DEFAULT '',
    CheckOverFlag int DEFAULT 0, CheckOverDate datetime, CheckOverPersonNo nvarchar(20) DEFAULT '',
    PrintFlag int DEFAULT 0, PrintDate datetime, PrintPersonNo nvarchar(20) DEFAULT '',
    FinishFlag int DEFAULT 0, FinishDate datetime, FinishPersonNo nvarchar(20) DEFAULT '',
    DeleteFlag int DEFAULT 0, DeleteDate datetime, DeletePersonNo nvarchar(20) DEFAULT '',
    MakingDate datetime, MakingPersonNo nvarchar(20) DEFAULT ''
);
CREATE TABLE SvcCheckNoteDetail (
    CheckNoteDetailID INTEGER PRIMARY KEY,
    CheckNoteID int DEFAULT -1, AccountID int DEFAULT -1, CurrencyType int DEFAULT 0,
    ExchRate float DEFAULT 0, FeeAmount float DEFAULT 0,
    MakingDate datetime, MakingPersonNo nvarchar(20) DEFAULT ''
);

-- Vouchers: headers, lines, accounts settled on them; month-close balances; system settings
-- (10800 close date, 10801 closed period, 950 date for the @AT note); accounts of the ledger;
-- accounting rates.
CREATE TABLE FinVoucher (
    VoucherID INTEGER PRIMARY KEY,
    VoucherCode nvarchar(100) DEFAULT '', VoucherType int DEFAULT 0, VoucherFinType int DEFAULT 0,
    VoucherDate datetime, DepartmentNo nvarchar(100) DEFAULT '', SectionNo nvarchar(100) DEFAULT '',
    VoucherNote nvarchar(100) DEFAULT '', VoucherObjNo nvarchar(100) DEFAULT '',
    VoucherBankNo nvarchar(100) DEFAULT '', VCdtDbtType int DEFAULT 0,
    VInitFeeAmount float DEFAULT 0, VInitCurrType int DEFAULT 0, USDExchangRate float DEFAULT 0,
    VBankFeeAmount float DEFAULT 0, VBankFeeCurrType int DEFAULT 0, PrePayAmount float DEFAULT 0,
    VPayMakeAmount float DEFAULT 0, VPayMakeCreditAmount float DEFAULT 0,
    VOverFeeAmount float DEFAULT 0, VOverFlag int DEFAULT 0, VOverDate datetime,
    VOverPersonNo nvarchar(100) DEFAULT '', VConfirmFlag int DEFAULT 0, VConfirmDate datetime,
    VConfirmPersonNo nvarchar(100) DEFAULT '', TransFlag int DEFAULT 0, TransDate datetime,
    TransPersonNo nvarchar(100) DEFAULT '', MakingDate datetime,
    MakingPersonNo nvarchar(100) DEFAULT ''
);
CREATE TABLE FinVoucherFee (
    VoucherFeeID INTEGER PRIMARY KEY,
    VoucherID int DEFAULT -1, FinFeeTypeNo nvarchar(100) DEFAULT '',
    FeeTypeName nvarchar(100) DEFAULT '', FeeNote nvarchar(100) DEFAULT '',
    FeeAmount float DEFAULT 0, VouFeeAmount float DEFAULT 0, CurrencyType int DEFAULT 0,
    VouExchRate float DEFAULT 0, CreditDebitType int DEFAULT 0, VouDebitFee float DEFAULT 0,
    VouCreditFee float DEFAULT 0, VouFromType int DEFAULT 0,
    VouDepartmentNo nvarchar(100) DEFAULT '', VouSessionNo nvarchar(100) DEFAULT '',
    VouUserNo nvarchar(100) DEFAULT '', VouCostCenterNo nvarchar(100) DEFAULT '',
    VouObjectNo nvarchar(100) DEFAULT '', FinItemProjectType int DEFAULT 0, MakingDate datetime,
    MakingPersonNo nvarchar(100) DEFAULT '', LatestDate datetime,
    LatestPersonNo nvarchar(100) DEFAULT ''
);
CREATE TABLE SysAccOverLog (
    AccOverLogID INTEGER PRIMARY KEY,
    AccountID int DEFAULT -1, VoucherID int DEFAULT -1, AccOverType int DEFAULT 0,
    OPOverDate datetime, OverFee float DEFAULT 0, OverCurrType int DEFAULT 0,
    OverPayType int DEFAULT 0, PayAmount float DEFAULT 0, PayCurrencyType int DEFAULT 0,
    MakingDate datetime, MakingPersonNo nvarchar(100) DEFAULT ''
);
CREATE TABLE FinMonthlyCloseDetail (
    MonthlyCloseDetailID INTEGER PRIMARY KEY,
    CloseYear nvarchar(100) DEFAULT '', CloseMonth nvarchar(100) DEFAULT '',
    CloseFinItem nvarchar(100) DEFAULT '', CloseFinItemName nvarchar(100) DEFAULT '',
    CloseFinItemDRType int DEFAULT 0, CloseCurrency int DEFAULT 0, CloseInitOrgAmt float DEFAULT 0,
    CloseInitRate float DEFAULT 0, CloseInitAmt float DEFAULT 0, CloseDRGenOrgAmt float DEFAULT 0,
    CloseDRGenAmt float DEFAULT 0, CloseCRGenOrgAmt float DEFAULT 0, CloseCRGenAmt float DEFAULT 0,
    CloseFinOrgAmt float DEFAULT 0, CloseFinRate float DEFAULT 0, CloseFinAmt float DEFAULT 0,
    CloseDepartment nvarchar(100) DEFAULT '', CloseSession nvarchar(100) DEFAULT '',
    CloseUser nvarchar(100) DEFAULT '', CloseCostCenter nvarchar(100) DEFAULT '',
    CloseObject nvarchar(100) DEFAULT '', FinItemProjectType int DEFAULT 0
);
CREATE TABLE SystemSet (
    SetIndex int PRIMARY KEY, SetValue nvarchar(100) DEFAULT ''
);
CREATE TABLE MTFinItem (
    FinItemNo nvarchar(20) PRIMARY KEY, FinItemNameC nvarchar(100) DEFAULT '', validflag int DEFAULT 1,
    FinItemCDType int DEFAULT 0, FinItemType int DEFAULT 0, Finitemexchangeflag int DEFAULT 0,
    FinItemLevel int DEFAULT 0, FinItemNewNameC nvarchar(100) DEFAULT '', DebitCreditFlag int DEFAULT 0,
    FinItemDepartmentFlag int DEFAULT 0, FinItemSessionFlag int DEFAULT 0, FinItemUserFlag int DEFAULT 0,
    FinItemCostCenterFlag int DEFAULT 0, FinItemObjectFlag int DEFAULT 0, FinItemProjectFlag int DEFAULT 0
);
CREATE TABLE MTAccountingRate (
    AccountingRateID INTEGER PRIMARY KEY,
    StandardCurrency int DEFAULT 0, AccountingCurrency int DEFAULT 0, AccountingRate float DEFAULT 0, AccountingRateDate datetime,
    exchDate datetime, month nvarchar(2) DEFAULT '', CurrTo int DEFAULT 0, ExchRate float DEFAULT 0
);

-- Employees, their user groups, business partners and their contacts.
CREATE TABLE MTEmployee (
    EmployeeNo nvarchar(20) PRIMARY KEY,
    Position nvarchar(50) DEFAULT '', EmployeeNameC nvarchar(50) DEFAULT '', CountryNo nvarchar(20) DEFAULT ''
);
CREATE TABLE SysSetUserGroup (
    EmployeeNo nvarchar(20), UserGroupNo nvarchar(3) DEFAULT ''
);
CREATE TABLE MTObject (
    MTObjectID INTEGER PRIMARY KEY,
    ObjectNo nvarchar(20) DEFAULT '', DebitCount float DEFAULT 0,
    ObjectNameC nvarchar(200) DEFAULT '', customcode nvarchar(50) DEFAULT '', TaxCode nvarchar(50) DEFAULT '',
    EMail3 nvarchar(200) DEFAULT '', RMBBankCode nvarchar(100) DEFAULT '', RMBBankName nvarchar(200) DEFAULT '',
    ProfitCenterNo nvarchar(20) DEFAULT ''
);
CREATE TABLE MTDepartment (
    DepartmentNo nvarchar(20) PRIMARY KEY, CompanyNo nvarchar(50) DEFAULT '', DepartmentNameE nvarchar(100) DEFAULT '',
    DepartmentNameC nvarchar(100) DEFAULT ''
);
CREATE TABLE MTContact (
    ContactID INTEGER PRIMARY KEY,
    ObjectNo nvarchar(20) DEFAULT '', ContactNo nvarchar(20) DEFAULT '', Mobile nvarchar(50) DEFAULT '', EMail nvarchar(100) DEFAULT ''
);

-- Web-site records.
CREATE TABLE WXConsult (
    ConsultID INTEGER PRIMARY KEY,
    Consultname varchar(50) DEFAULT '', ConsultTel varchar(50) DEFAULT '', ConsultNote varchar(1000) DEFAULT '',
    ValidFlag int DEFAULT 0, ConsultDate datetime, auditperson varchar(100) DEFAULT '',
    auditdate datetime, auditflag int DEFAULT 0, Consulttype int DEFAULT 0
);
CREATE TABLE WXContactus (
    ContactusID INTEGER PRIMARY KEY,
    ContactusTitle nvarchar(100) DEFAULT '', ContactusAddress nvarchar(200) DEFAULT '',
    ContactusTEL nvarchar(50) DEFAULT '', ContactusFAX nvarchar(50) DEFAULT '', ContactusPIC nvarchar(200) DEFAULT '',
    ContactusDate datetime, ValidFlag int DEFAULT 0, Creator nvarchar(50) DEFAULT '',
    ItemNameE nvarchar(100) DEFAULT '', intorder int DEFAULT 0
);
CREATE TABLE WXMenuItem (
    WXMenuItemID INTEGER PRIMARY KEY,
    WXMenuFolderNo nvarchar(50) DEFAULT '', ItemName nvarchar(100) DEFAULT '', ItemNameE nvarchar(100) DEFAULT '',
    ItemPicURL nvarchar(500) DEFAULT '', ItemPicURLList nvarchar(500) DEFAULT '', ItemPicURLNote nvarchar(500) DEFAULT '',
    OrderIdx int DEFAULT 0, ItemLink nvarchar(500) DEFAULT '', AuthFlag int DEFAULT 0, itemtype int DEFAULT 0,
    ValidFlag int DEFAULT 0, MenuData datetime, ItemNote nvarchar(4000) DEFAULT ''
);
CREATE TABLE WXRecruit (
    RecruitID INTEGER PRIMARY KEY,
    RecruitTitle nvarchar(200) DEFAULT '', RecruitDesc nvarchar(4000) DEFAULT '', RecruitRequirement nvarchar(4000) DEFAULT '',
    RecruitDate datetime, ValidFlag int DEFAULT 0, Creator nvarchar(50) DEFAULT '', CreateDate datetime,
    ItemNameE nvarchar(100) DEFAULT '', intorder int DEFAULT 0,
    RecruitDescE nvarchar(4000) DEFAULT '', RecruitRequirementE nvarchar(4000) DEFAULT ''
);

-- Exchange rates (from currency CurrInit to CurrTo) and fee types.
CREATE TABLE TsExchRate (
    ExchRateID INTEGER PRIMARY KEY,
    CurrInit int DEFAULT 0, CurrTo int DEFAULT 0, ExchDate datetime, ExchRate float DEFAULT 0,
    DepartmentNo nvarchar(10) DEFAULT ''
);
CREATE TABLE MTFeeType (
    FeeTypeNo nvarchar(10) PRIMARY KEY,
    TaxAmount float DEFAULT 1, OPSubjectCode nvarchar(100) DEFAULT '', ValidFlag int DEFAULT 1,
    saleCode nvarchar(20) DEFAULT '', saleProduct nvarchar(20) DEFAULT '', buyCode nvarchar(20) DEFAULT '',
    buyProduct nvarchar(20) DEFAULT '', buycodeHC nvarchar(20) DEFAULT ''
);

-- Fee templates: the lines of a fee group.
CREATE TABLE TsInputFee (
    InputFeeID INTEGER PRIMARY KEY,
    FeeGroupNo nvarchar(20) DEFAULT '', FeeTypeNo nvarchar(10) DEFAULT '',
    CreditDebitType int DEFAULT 0, CurrencyType int DEFAULT 0, FeePayType int DEFAULT 0, FeeObjectType int DEFAULT 0,
    UnitPrice float DEFAULT 0, UnitType int DEFAULT 0, UnitType1 int DEFAULT 0, MinFee float DEFAULT 0, MaxFee float DEFAULT 0,
    DefObjectNo nvarchar(20) DEFAULT '', DepartmentNo nvarchar(10) DEFAULT '', BusinessType int DEFAULT 0,
    ProfitCenterNo nvarchar(20) DEFAULT '', UnitPriceCC float DEFAULT 0, StkFromDayCount int DEFAULT 0, StkToDayCount int DEFAULT 0
);

-- Shipments: house bills, order (master) bills, and their parts. A part with HBillID -1 belongs
-- to the whole order bill.
CREATE TABLE SvcHBill (
    HBillID INTEGER PRIMARY KEY,
    OrderBillID int DEFAULT -1, WearHouseNo nvarchar(20) DEFAULT '',
    PreWT float DEFAULT 0, PreVol float DEFAULT 0, PreQty float DEFAULT 0,
    StatusHBillType int DEFAULT 0, AirSeaType int DEFAULT 0, ImExType int DEFAULT 0,
    MBLCloseFlag int DEFAULT 0, DeleteFlag int DEFAULT 0, MakingDate datetime,
    FinancialOKflag int DEFAULT 0, FinancialOKDate datetime, FinancialOKPerSonNo nvarchar(20) DEFAULT '',
    HBLCloseFlag int DEFAULT 0, HBLCloseDate datetime, MBLCloseDate datetime, MasterCode nvarchar(50) DEFAULT '',
    OrderCustomerID int DEFAULT -1, OPSessionNo nvarchar(20) DEFAULT '', SectionNo nvarchar(20) DEFAULT '', OPDepNo nvarchar(20) DEFAULT '',
    OrderSeaID int DEFAULT -1, OMSLSOrderID int DEFAULT -1, PreFeeWeightCount float DEFAULT 0, ETDDate datetime, ETADate datetime, BLCode nvarchar(50) DEFAULT '', HBLSalesNo nvarchar(50) DEFAULT '', OrderPortID int DEFAULT -1
);
CREATE TABLE SvcOrderBill (
    OrderBillID INTEGER PRIMARY KEY,
    AgentNo nvarchar(20) DEFAULT '', CarrierNo nvarchar(20) DEFAULT '', BookingAgentNo nvarchar(20) DEFAULT '',
    WearHouseNo nvarchar(20) DEFAULT '', StatusOrderBillType int DEFAULT 0,
    VessleName nvarchar(100) DEFAULT '', Voyage nvarchar(100) DEFAULT '', ShippingDate datetime, DRCode nvarchar(50) DEFAULT '',
    OrderBillCode nvarchar(50) DEFAULT '', AirCarrierCode nvarchar(20) DEFAULT '', DepartmentNo nvarchar(20) DEFAULT '',
    OrderCustomerID int DEFAULT -1, OrderQuantityID int DEFAULT -1, MakingDate datetime
);
CREATE TABLE SvcOrderCustomer (
    OrderCustomerID INTEGER PRIMARY KEY, CustomerNo nvarchar(20) DEFAULT ''
);
CREATE TABLE SvcOrderSea (
    OrderSeaID INTEGER PRIMARY KEY
);
CREATE TABLE SvcOrderQuantity (
    OrderQuantityID INTEGER PRIMARY KEY, QuantityCount float DEFAULT 0, WeightCount float DEFAULT 0,
    VolumnCount float DEFAULT 0, FeeWeightCount float DEFAULT 0
);
CREATE TABLE OMSLSOrder (
    OMSLSOrderID INTEGER PRIMARY KEY, CustomerCode nvarchar(50) DEFAULT '', POSONo nvarchar(50) DEFAULT ''
);
CREATE TABLE SvcOrderPort (
    OrderPortID INTEGER PRIMARY KEY, LoadingPortName nvarchar(100) DEFAULT '', DeliveryPortName nvarchar(100) DEFAULT ''
);
CREATE TABLE SvcCustomer (
    CustomerID INTEGER PRIMARY KEY, HBillID int DEFAULT -1, OrderBillID int DEFAULT -1, CustomerNo nvarchar(20) DEFAULT ''
);
CREATE TABLE SvcCustom (
    CustomID INTEGER PRIMARY KEY, HBillID int DEFAULT -1, OrderBillID int DEFAULT -1, CustomAgentNo nvarchar(20) DEFAULT ''
);
CREATE TABLE SvcSea (
    SeaID INTEGER PRIMARY KEY, HBillID int DEFAULT -1, OrderBillID int DEFAULT -1,
    ConWTCount float DEFAULT 0, Con20GPCount float DEFAULT 0, Con40GPCount float DEFAULT 0, Con40HCCount float DEFAULT 0
);
CREATE TABLE SvcQuantity (
    QuantityID INTEGER PRIMARY KEY, HBillID int DEFAULT -1, OrderBillID int DEFAULT -1,
    WeightCount float DEFAULT 0, VolumnCount float DEFAULT 0, FeeWeightCount float DEFAULT 0, QuantityCount float DEFAULT 0
);

-- Invoices: headers (real and pre-invoices), print lines, detail rows of large invoices, and the
-- links of accounts to invoices; a partner's buyer invoicing details by currency.
CREATE TABLE SvcInvoice (
    InvoiceID INTEGER PRIMARY KEY,
    InvoiceCode nvarchar(100) DEFAULT '', AccountCode nvarchar(100) DEFAULT '',
    AccountCodeName nvarchar(100) DEFAULT '', OldAccountCode nvarchar(100) DEFAULT '',
    OldAccountCodeName nvarchar(100) DEFAULT '', OldInvoID int DEFAULT -1, HBillID int DEFAULT -1,
    ChkNoteFlowCode nvarchar(100) DEFAULT '', CreditDebitType int DEFAULT 0,
    InvoiceType int DEFAULT 0, CurrencyType int DEFAULT 0, TaxRate int DEFAULT 0,
    InnerType int DEFAULT 0, InteriorInvoiceType int DEFAULT 0, InvoiceSpecies int DEFAULT 0,
    Cumulativesum int DEFAULT 0, InvoModeFlag int DEFAULT 0, AccountType int DEFAULT 0,
    SendType int DEFAULT 0, AccountObjectNo nvarchar(100) DEFAULT '',
    OverObject nvarchar(100) DEFAULT '', ObjectName nvarchar(100) DEFAULT '',
    DepartmentNo nvarchar(100) DEFAULT '', KPDepartmentNo nvarchar(100) DEFAULT '',
    TotalFeeAmount float DEFAULT 0, TotalTaxAmount float DEFAULT 0, OverFeeAmount float DEFAULT 0,
    USDExchangeRate float DEFAULT 0, InvoiceNote nvarchar(100) DEFAULT '',
    ConNote nvarchar(100) DEFAULT '', MakingDate datetime, MakingPersonNo nvarchar(100) DEFAULT '',
    LatestDate datetime, LatestPersonNo nvarchar(100) DEFAULT '', ApplyFlag int DEFAULT 0,
    ApplyDate datetime, ApplyPersonNo nvarchar(100) DEFAULT '', PrintFlag int DEFAULT 0,
    PrintDate datetime, PrintPersonNo nvarchar(100) DEFAULT '', DeleteFlag int DEFAULT 0,
    DeleteDate datetime, DeletePersonNo nvarchar(100) DEFAULT '', ReceiveFlag int DEFAULT 0,
    ReceiveDate datetime, ReceivePersonNo nvarchar(100) DEFAULT '', TransFlag int DEFAULT 0,
    TransDate datetime, TransPersonNo nvarchar(100) DEFAULT '', FirstSHFlag int DEFAULT 0,
    FirstSHPersonNo nvarchar(100) DEFAULT '', FirstSHTime datetime, SecondSHFlag int DEFAULT 0,
    SecondSHPersonNo nvarchar(100) DEFAULT '', SecondSHTime datetime, BusinessSHFlag int DEFAULT 0,
    BusinessSHPersonNo nvarchar(100) DEFAULT '', BusinessSHTime datetime, InvoiceDate datetime,
    RefFlag int DEFAULT 0, RedFlag int DEFAULT 0, RedDate datetime,
    RedPersonNo nvarchar(100) DEFAULT '', SubRedFlag int DEFAULT 0, SubRedDate datetime,
    SubRedNote nvarchar(100) DEFAULT '', SubRedPersonNo nvarchar(100) DEFAULT '',
    SubRedType int DEFAULT 0, VessleName nvarchar(100) DEFAULT '', Voyage nvarchar(100) DEFAULT '',
    VoyageDate datetime, DRCode nvarchar(100) DEFAULT '', LoadingPortName nvarchar(100) DEFAULT '',
    DeliveryPortName nvarchar(100) DEFAULT '', InvoSales nvarchar(100) DEFAULT '',
    InvoHBLCode nvarchar(100) DEFAULT '', JOBNO nvarchar(100) DEFAULT '',
    TaxCode nvarchar(100) DEFAULT '', TaxAddress nvarchar(100) DEFAULT '',
    RMBBankCode nvarchar(100) DEFAULT '', RMBBankName nvarchar(100) DEFAULT '',
    USDTaxCode nvarchar(100) DEFAULT '', USDEMail3 nvarchar(100) DEFAULT '',
    USDBankName nvarchar(100) DEFAULT '', USDBankCode nvarchar(100) DEFAULT '',
    ISTMSFlag int DEFAULT 0, ISWMSFlag int DEFAULT 0, ISFMSFlag int DEFAULT 0,
    InvoiceIssuedPsnName nvarchar(100) DEFAULT '', InvoiceCheckedPsnName nvarchar(100) DEFAULT '',
    InvoiceCashPsnName nvarchar(100) DEFAULT '', AnnexNum int DEFAULT 0, VoucherFlag int DEFAULT 0
);
CREATE TABLE SvcInvoiceFee (
    InvoiceFeeID INTEGER PRIMARY KEY,
    InvoiceID int DEFAULT -1, CreditDebitType int DEFAULT 0, PrintFeeName nvarchar(100) DEFAULT '',
    FeeTypeNo nvarchar(100) DEFAULT '', BLCode nvarchar(100) DEFAULT '',
    FeeNote nvarchar(100) DEFAULT '', FeeAmount float DEFAULT 0, PrintAmount float DEFAULT 0,
    UnitPrice float DEFAULT 0, Unit float DEFAULT 0, TaxAmount float DEFAULT 0,
    TaxName int DEFAULT 0, UnitType int DEFAULT 0, UnitTypeName nvarchar(100) DEFAULT '',
    LatestDate datetime, LatestPersonNo nvarchar(100) DEFAULT '', MakingDate datetime,
    MakingPersonNo nvarchar(100) DEFAULT '', TaxDifference float
);
CREATE TABLE SvcInvoiceDtl (
    InvoiceDtlID INTEGER PRIMARY KEY,
    InvoiceID int DEFAULT -1, InvoiceDtlFlowNo nvarchar(100) DEFAULT '',
    DtlCurrencyType int DEFAULT 0, DtlFeeAmount float DEFAULT 0,
    DtlFeeTypeName nvarchar(100) DEFAULT '', FPDM nvarchar(100) DEFAULT '',
    FPHM nvarchar(100) DEFAULT '', YFPDM nvarchar(100) DEFAULT '', YFPHM nvarchar(100) DEFAULT ''
);
CREATE TABLE SvcInvoAcc (
    InvoAccID INTEGER PRIMARY KEY,
    AccountID int DEFAULT -1, InvoiceID int DEFAULT -1
);
CREATE TABLE SvcAccInvReal (
    AccInvRealID INTEGER PRIMARY KEY,
    AccountId int DEFAULT -1, InvoiceId int DEFAULT -1, MakingPersonNo nvarchar(20) DEFAULT '', MakingDate datetime
);
CREATE TABLE SvcBillingInfo (
    BillingInfoID INTEGER PRIMARY KEY,
    ObjectNo nvarchar(50) DEFAULT '', CurrencyType int DEFAULT 0, TaxCode nvarchar(200) DEFAULT '',
    TaxAddress nvarchar(200) DEFAULT '', RMBBankCode nvarchar(200) DEFAULT '', RMBBankName nvarchar(200) DEFAULT ''
);

-- Invoice vouchers (the lines handed to the ledger system) and the purchase-invoice register;
-- display names of constant values (ConvertIdx 61 currency, 7000028 invoice type) and CRM partners.
CREATE TABLE FinInvoiceVoucherTB (
    TaskID INTEGER PRIMARY KEY,
    InvoiceID int DEFAULT 0, VoucherCode nvarchar(100) DEFAULT '', VoucherDetailID int DEFAULT 0,
    VoucherDate nvarchar(100) DEFAULT '', VoucherType nvarchar(100) DEFAULT '',
    CompanyCode nvarchar(100) DEFAULT '', PostingDate nvarchar(100) DEFAULT '',
    PostingMonth int DEFAULT 0, Currency nvarchar(100) DEFAULT '', ExchangeRate float DEFAULT 0,
    Reference nvarchar(100) DEFAULT '', VoucherName nvarchar(100) DEFAULT '',
    SAPCode nvarchar(100) DEFAULT '', SAPNumber nvarchar(100) DEFAULT '',
    Identification nvarchar(100) DEFAULT '', SpecialLedger nvarchar(100) DEFAULT '',
    AlternativeUnifiedSubject nvarchar(100) DEFAULT '', VoucherAmount float DEFAULT 0,
    Assignment nvarchar(100) DEFAULT '', VoucherDetailName nvarchar(100) DEFAULT '',
    IssueDate nvarchar(100) DEFAULT '', DueDate nvarchar(100) DEFAULT '',
    Drawer nvarchar(100) DEFAULT '', Payee nvarchar(100) DEFAULT '',
    PayLocation nvarchar(100) DEFAULT '', BankLocation nvarchar(100) DEFAULT '',
    ReasonCode nvarchar(100) DEFAULT '', NegativePosting nvarchar(100) DEFAULT '',
    PaymentTerms nvarchar(100) DEFAULT '', TaxCode nvarchar(100) DEFAULT '',
    CostCenter nvarchar(100) DEFAULT '', WBSelement nvarchar(100) DEFAULT '',
    ProfitCenter nvarchar(100) DEFAULT '', TradePartnerCode nvarchar(100) DEFAULT '',
    CustomerCode nvarchar(100) DEFAULT '', SupplierCode nvarchar(100) DEFAULT '',
    OrderItem nvarchar(100) DEFAULT '', BusinessScope nvarchar(100) DEFAULT '',
    Mateial nvarchar(100) DEFAULT '', Factory nvarchar(100) DEFAULT '',
    SalesArea nvarchar(100) DEFAULT '', Quantity float DEFAULT 0,
    QuantityUnit nvarchar(100) DEFAULT '', ReferenceCodeOne nvarchar(100) DEFAULT '',
    ReferenceCodeTwo nvarchar(100) DEFAULT '', ReferenceCodeThree nvarchar(100) DEFAULT '',
    PaymentNature nvarchar(100) DEFAULT '', AssistAccounting nvarchar(100) DEFAULT '',
    GovernmentSubsidies nvarchar(100) DEFAULT '', Product nvarchar(100) DEFAULT '',
    TransactionType nvarchar(100) DEFAULT '', status int DEFAULT 0, FinishFlag int DEFAULT 0,
    FVType int DEFAULT 0, MakingDate datetime, MakingPersonNo nvarchar(100) DEFAULT '',
    DeleteFlag int DEFAULT 0, DeleteDate datetime, DeletePersonNo nvarchar(100) DEFAULT ''
);
CREATE TABLE SvcInvoiceSupplierTB (
    SupInvoiceID INTEGER PRIMARY KEY,
    SupInvoiceCode nvarchar(100) DEFAULT '', AccountCode nvarchar(100) DEFAULT '',
    CheckCode nvarchar(100) DEFAULT '', InvoiceType nvarchar(100) DEFAULT '', InvoiceDate datetime,
    InvoiceDeduResult int DEFAULT 0, SalesTaxNo nvarchar(100) DEFAULT '',
    SalesName nvarchar(100) DEFAULT '', SalesBank nvarchar(100) DEFAULT '',
    SalesAddress nvarchar(100) DEFAULT '', TaxRate nvarchar(100) DEFAULT '',
    AmountTax float DEFAULT 0, TotalTax float DEFAULT 0, TotalAmount float DEFAULT 0,
    Remarks nvarchar(100) DEFAULT '', State int DEFAULT 0, SigninStatus int DEFAULT 0,
    Other1 nvarchar(100) DEFAULT '', Other2 nvarchar(100) DEFAULT ''
);
CREATE TABLE SysConst (
    ConvertIdx int, ConstValue int, Language0 nvarchar(50) DEFAULT '', Language1 nvarchar(50) DEFAULT '',
    Language2 nvarchar(50) DEFAULT ''
);
CREATE TABLE MTProfitCenter (
    ProfitCenterNo nvarchar(20) PRIMARY KEY, ProfitCenterNameC nvarchar(100) DEFAULT ''
);
CREATE TABLE MTSection (
    SectionNo nvarchar(20) PRIMARY KEY, SectionNameC nvarchar(100) DEFAULT '', ProfitCenterNo nvarchar(20) DEFAULT ''
);
CREATE TABLE CRMBase (
    CRMBaseID INTEGER PRIMARY KEY, CRMBaseNameC nvarchar(100) DEFAULT '', StandarCode nvarchar(50) DEFAULT ''
);
-- Sales plans of profit centres, in ten thousands.
CREATE TABLE SvcSalesPlan (
    SalesPlanID INTEGER PRIMARY KEY, SalesPlansessionNo nvarchar(20) DEFAULT '', SalesPlanYear int DEFAULT 0,
    SalesPlanMonth int DEFAULT 0, SalesPlanAmount float DEFAULT 0, SalesPlanMarginAcount float DEFAULT 0
);
-- Budget lines of a company's book and period (the budget fee-subject tree).
CREATE TABLE MTVoBudget (
    MTVoBudgetID INTEGER PRIMARY KEY,
    CoCode nvarchar(20) DEFAULT '', CoHold nvarchar(20) DEFAULT '', BCoCode nvarchar(20) DEFAULT '', BookCode nvarchar(20) DEFAULT '',
    Fiscal nvarchar(10) DEFAULT '', PrdSeq nvarchar(10) DEFAULT '', SeqScope nvarchar(10) DEFAULT '',
    FinItemNo nvarchar(20) DEFAULT '', Currency int DEFAULT 0, VouDepartment nvarchar(20) DEFAULT '', VouSession nvarchar(20) DEFAULT '',
    VouUser nvarchar(20) DEFAULT '', VouCostObject nvarchar(20) DEFAULT '', VouObject nvarchar(20) DEFAULT '', VouProject int DEFAULT 0,
    VouFeeCDType int DEFAULT 0, VoucherCode nvarchar(30) DEFAULT '', BudgetAmount float DEFAULT 0
);
-- Expense plans by section, account and month (business analysis).
CREATE TABLE FinFeePlan (
    FeePlanID INTEGER PRIMARY KEY, FeePlanYear int DEFAULT 0, FeePlanMonth int DEFAULT 0,
    FeeFinItemNo nvarchar(20) DEFAULT '', FeePlanAmount float DEFAULT 0, SessionNo nvarchar(20) DEFAULT ''
);
-- Voucher templates and their items.
CREATE TABLE FinTsVoucherMain (
    VoucherMainID INTEGER PRIMARY KEY,
    VoucherMainName nvarchar(100) DEFAULT '', VoucherFinType int DEFAULT 0,
    VCdtDbtType int DEFAULT 0
);
CREATE TABLE FinTsVoucherItem (
    VoucherItemID INTEGER PRIMARY KEY,
    VoucherMainID int DEFAULT -1, ItemOrderIdx int DEFAULT 0, ItemCdtDbtType int DEFAULT 0,
    ItemCacuType int DEFAULT 0, ItemFeeTypeNo nvarchar(100) DEFAULT '',
    ItemFeeNote nvarchar(100) DEFAULT '', ItemBankNo nvarchar(100) DEFAULT '',
    ItemAccType int DEFAULT -1, ItemCurrency int DEFAULT -1, ItemAccCdtDbtType int DEFAULT -1,
    AccInnerType int DEFAULT -1, CostCenterNo nvarchar(100) DEFAULT '',
    ItemACCFeeTypeNo nvarchar(100) DEFAULT '', SumByBillTo int DEFAULT 0,
    SumByCostcenter int DEFAULT 0, SumByStdCurr int DEFAULT 0
);
