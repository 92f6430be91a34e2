Imports System.Text.RegularExpressions
Imports AWSysBase

''' <summary>
''' This is the row object for FinInvoiceVoucherTB, keyed by TaskID. lObjStatus decides whether
''' SaveToDB inserts, updates or sends nothing. The voucher generators write their lines with their
''' own INSERT statements, not through this object's fields.
''' </summary>
Public Class FinInvoiceVoucherTB
    Inherits SysBaseCargo

    ''' <summary>
    ''' NewNOData makes SaveToDB insert, FirstLoad means the object matches the stored row, and
    ''' ModifiedData makes SaveToDB update.
    ''' </summary>
    Private lObjStatus As SysConst.SysObjStatusConstants
    ''' <summary>
    ''' Holds the text of recent failures. LoadFromDB, SaveToDB, Delete and LoadDataFromDB append to
    ''' it with += and never clear it first. Messages from several failed calls therefore run
    ''' together until a caller resets it through ErrorMessage. The two batch generators empty it
    ''' when they start and use its length as their result.
    ''' </summary>
    Private strErrorMsg As String = ""
    ''' <summary>
    ''' Key of the row this object stands for. ClearData sets it to -1, which LoadFromDB, CopyFromDB
    ''' and Delete read as "no key". SaveToDB replaces it with the value returned for a new row, and
    ''' GetUpdateSQL uses it as the only condition of its WHERE clause.
    ''' </summary>
    Private lTaskID As Integer
    Private lInvoiceID As Integer
    Private strVoucherCode As String
    ''' <summary>
    ''' The generators store lineID + 3 * group index here, so each group's three lines take
    ''' consecutive numbers. The first group gets 1, 2 and 3, and the third group (index 2) gets 7,
    ''' 8 and 9.
    ''' </summary>
    Private lVoucherDetailID As Integer
    ''' <summary>
    ''' This is held as text, not as a date. The generators write yyyyMMdd here.
    ''' </summary>
    Private dtVoucherDate As String
    Private strVoucherType As String
    Private strCompanyCode As String
    Private dtPostingDate As String
    ''' <summary>
    ''' The generators fill this with the month of the invoice date, 1 to 12. ClearData leaves it at
    ''' 0.
    ''' </summary>
    Private lPostingMonth As Integer
    Private strCurrency As String
    ''' <summary>
    ''' Both generators write 0 here, and ClearData also sets 0.
    ''' </summary>
    Private dExchangeRate As Double
    ''' <summary>
    ''' The generators store the invoice's AnnexNum + 1 here as text, so an AnnexNum of 0 becomes
    ''' '1'.
    ''' </summary>
    Private strReference As String
    Private strVoucherName As String
    ''' <summary>
    ''' Generated lines get fixed two-character codes. Sales lines use 01 or 11 for lineID 1 and 40
    ''' or 50 for the others. Purchase lines use 22 or 31 for lineID 1 and 40 or 50 for the others,
    ''' with the pair chosen by the "HC" test on the invoice code.
    ''' </summary>
    Private strSAPCode As String
    ''' <summary>
    ''' On generated lines this holds the partner code for lineID 1, the fee type's code for lineID
    ''' 2 and a fixed account number for lineID 3.
    ''' </summary>
    Private strSAPNumber As String
    Private strIdentification As String
    Private strSpecialLedger As String
    Private strAlternativeUnifiedSubject As String
    ''' <summary>
    ''' The sign depends on the line kind. Sales lines write the gross amount positive and the tax
    ''' and net amounts negated. Purchase lines do the opposite. Within one group the three amounts
    ''' therefore add up to zero whenever gross equals tax plus net: 106, -6, -100 on the sales
    ''' side.
    ''' </summary>
    Private dVoucherAmount As Double
    ''' <summary>
    ''' On generated lines this is the invoice's AccountCode for lineID 1 and 2. Codes of 18 or more
    ''' characters are shortened. For lineID 3 it is the department and fee text.
    ''' </summary>
    Private strAssignment As String
    Private strVoucherDetailName As String
    Private dtIssueDate As String
    Private dtDueDate As String
    Private strDrawer As String
    Private strPayee As String
    Private strPayLocation As String
    Private strBankLocation As String
    Private strReasonCode As String
    ''' <summary>
    ''' Generated lines store "X" or an empty string here.
    ''' </summary>
    Private strNegativePosting As String
    Private strPaymentTerms As String
    Private strTaxCode As String
    Private strCostCenter As String
    Private strWBSelement As String
    Private strProfitCenter As String
    Private strTradePartnerCode As String
    Private strCustomerCode As String
    Private strSupplierCode As String
    Private strOrderItem As String
    Private strBusinessScope As String
    Private strMateial As String
    Private strFactory As String
    Private strSalesArea As String
    Private dQuantity As Double
    Private strQuantityUnit As String
    Private strReferenceCodeOne As String
    Private strReferenceCodeTwo As String
    Private strReferenceCodeThree As String
    Private strPaymentNature As String
    Private strAssistAccounting As String
    Private strGovernmentSubsidies As String
    Private strProduct As String
    Private strTransactionType As String
    ''' <summary>
    ''' Generated lines get 1 here, while ClearData sets -1.
    ''' </summary>
    Private lstatus As Integer
    ''' <summary>
    ''' Generated lines start at 0. ChangeFinishFlag sets it to 1 in bulk by TaskID.
    ''' </summary>
    Private lFinishFlag As Integer
    Private lFVType As Integer
    ''' <summary>
    ''' Unlike the other date columns, which are held as text, this one and dtDeleteDate are
    ''' DateTime values. GetUpdateSQL and GetInsertSQL write them with the fixed pattern yyyy-MM-dd
    ''' HH:mm:ss.
    ''' </summary>
    Private dtMakingDate As DateTime
    Private strMakingPersonNo As String
    ''' <summary>
    ''' 0 marks a live line and 1 a line flagged deleted, either by ChangeDeleteFlag or by a
    ''' regeneration of its invoice. Flagged rows stay in the table.
    ''' </summary>
    Private lDeleteFlag As Integer
    Private dtDeleteDate As DateTime
    Private strDeletePersonNo As String

    ''' <summary>
    ''' A fresh object starts cleared, as NewNOData with TaskID -1, so its first SaveToDB inserts.
    ''' The generator helpers call SetService straight after construction, before any database work.
    ''' </summary>
    Public Sub New()
        SetDefaultNew()

    End Sub
    '设置服务 
    Public Function SetService(objSvc As SysServer) As Boolean
        ' A service without a live connection is refused, and the current G_objService is kept.
        If objSvc.DB_IsConnect Then
            ' Every database call in this class goes through G_objService. This assignment
            ' therefore affects later loads, saves, deletes and voucher runs alike.
            G_objService = objSvc
            Return True
        End If
        Return False
    End Function

    '对象的状态 
    Public Property ObjStatus() As SysConst.SysObjStatusConstants
        Get
            Return lObjStatus
        End Get
        Set(value As SysConst.SysObjStatusConstants)
            ' Setting the status directly can force SaveToDB to insert or update whatever the
            ' field edits were.
            If lObjStatus <> value Then
                lObjStatus = value
            End If
        End Set
    End Property
    ''' 出错信息 
    Public Property ErrorMessage() As String
        Get
            Return strErrorMsg
        End Get
        Set(value As String)
            ' The failure paths append to this text rather than replace it. Setting it to an empty
            ' string between calls keeps one call's message from being prefixed by an earlier one.
            strErrorMsg = value
        End Set
    End Property
    ''' 编号 
    Public Property TaskID() As Integer
        Get
            Return lTaskID
        End Get
        Set(value As Integer)
            ' TaskID, InvoiceID, VoucherDetailID, status, FinishFlag, FVType and DeleteFlag set
            ' their field without ChangeObjStatus. Changing only these on a loaded object leaves
            ' it FirstLoad, and SaveToDB then writes nothing.
            lTaskID = value
        End Set
    End Property
    ''' 发票编号 
    Public Property InvoiceID() As Integer
        Get
            Return lInvoiceID
        End Get
        Set(value As Integer)
            lInvoiceID = value
        End Set
    End Property
    ''' 凭证编号 
    Public Property VoucherCode() As String
        Get
            Return strVoucherCode
        End Get
        Set(value As String)
            ' Only a real change marks the object modified, so assigning the current value keeps a
            ' loaded object FirstLoad.
            If strVoucherCode <> value Then
                strVoucherCode = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 凭证行号 
    Public Property VoucherDetailID() As Integer
        Get
            Return lVoucherDetailID
        End Get
        Set(value As Integer)
            lVoucherDetailID = value
        End Set
    End Property
    ''' 凭证日期 
    Public Property VoucherDate() As String
        Get
            Return dtVoucherDate
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal. Assigning Nothing to an empty
            ' field, or "" to a field holding Nothing, counts as no change, and the status stays
            ' as it is. The same holds for every string setter here.
            If dtVoucherDate <> value Then
                dtVoucherDate = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 凭证类型 
    Public Property VoucherType() As String
        Get
            Return strVoucherType
        End Get
        Set(value As String)
            If strVoucherType <> value Then
                strVoucherType = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 公司代码 
    Public Property CompanyCode() As String
        Get
            Return strCompanyCode
        End Get
        Set(value As String)
            If strCompanyCode <> value Then
                strCompanyCode = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 过账日期 
    Public Property PostingDate() As String
        Get
            Return dtPostingDate
        End Get
        Set(value As String)
            If dtPostingDate <> value Then
                dtPostingDate = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 过账期间 
    Public Property PostingMonth() As Integer
        Get
            Return lPostingMonth
        End Get
        Set(value As Integer)
            ' Numeric setters compare by value. Setting PostingMonth to 3 on a loaded row that
            ' already holds 3 leaves the object FirstLoad.
            If lPostingMonth <> value Then
                lPostingMonth = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 币种 
    Public Property Currency() As String
        Get
            Return strCurrency
        End Get
        Set(value As String)
            If strCurrency <> value Then
                strCurrency = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 汇率 
    Public Property ExchangeRate() As Double
        Get
            Return dExchangeRate
        End Get
        Set(value As Double)
            ' Doubles are compared exactly. NaN never equals itself, so assigning NaN marks a
            ' loaded object modified every time, even when the field already holds NaN.
            If dExchangeRate <> value Then
                dExchangeRate = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 参考 
    Public Property Reference() As String
        Get
            Return strReference
        End Get
        Set(value As String)
            If strReference <> value Then
                strReference = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 凭证名称 
    Public Property VoucherName() As String
        Get
            Return strVoucherName
        End Get
        Set(value As String)
            If strVoucherName <> value Then
                strVoucherName = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' SAP代码 
    Public Property SAPCode() As String
        Get
            Return strSAPCode
        End Get
        Set(value As String)
            If strSAPCode <> value Then
                strSAPCode = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' SAP编号 
    Public Property SAPNumber() As String
        Get
            Return strSAPNumber
        End Get
        Set(value As String)
            If strSAPNumber <> value Then
                strSAPNumber = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 标识 
    Public Property Identification() As String
        Get
            Return strIdentification
        End Get
        Set(value As String)
            If strIdentification <> value Then
                strIdentification = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 特殊总账 
    Public Property SpecialLedger() As String
        Get
            Return strSpecialLedger
        End Get
        Set(value As String)
            If strSpecialLedger <> value Then
                strSpecialLedger = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 备选统驭科目 
    Public Property AlternativeUnifiedSubject() As String
        Get
            Return strAlternativeUnifiedSubject
        End Get
        Set(value As String)
            If strAlternativeUnifiedSubject <> value Then
                strAlternativeUnifiedSubject = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 凭证金额 
    Public Property VoucherAmount() As Double
        Get
            Return dVoucherAmount
        End Get
        Set(value As Double)
            If dVoucherAmount <> value Then
                dVoucherAmount = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 分配 
    Public Property Assignment() As String
        Get
            Return strAssignment
        End Get
        Set(value As String)
            If strAssignment <> value Then
                strAssignment = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 凭证细节名称 
    Public Property VoucherDetailName() As String
        Get
            Return strVoucherDetailName
        End Get
        Set(value As String)
            If strVoucherDetailName <> value Then
                strVoucherDetailName = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 发出日期 
    Public Property IssueDate() As String
        Get
            Return dtIssueDate
        End Get
        Set(value As String)
            If dtIssueDate <> value Then
                dtIssueDate = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 到期日 
    Public Property DueDate() As String
        Get
            Return dtDueDate
        End Get
        Set(value As String)
            If dtDueDate <> value Then
                dtDueDate = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 发票人 
    Public Property Drawer() As String
        Get
            Return strDrawer
        End Get
        Set(value As String)
            If strDrawer <> value Then
                strDrawer = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 收票人 
    Public Property Payee() As String
        Get
            Return strPayee
        End Get
        Set(value As String)
            If strPayee <> value Then
                strPayee = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 付款地 
    Public Property PayLocation() As String
        Get
            Return strPayLocation
        End Get
        Set(value As String)
            If strPayLocation <> value Then
                strPayLocation = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 开票行所在地 
    Public Property BankLocation() As String
        Get
            Return strBankLocation
        End Get
        Set(value As String)
            If strBankLocation <> value Then
                strBankLocation = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 原因代码 
    Public Property ReasonCode() As String
        Get
            Return strReasonCode
        End Get
        Set(value As String)
            If strReasonCode <> value Then
                strReasonCode = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 负过账 
    Public Property NegativePosting() As String
        Get
            Return strNegativePosting
        End Get
        Set(value As String)
            If strNegativePosting <> value Then
                strNegativePosting = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 付款条款 
    Public Property PaymentTerms() As String
        Get
            Return strPaymentTerms
        End Get
        Set(value As String)
            If strPaymentTerms <> value Then
                strPaymentTerms = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 税码 
    Public Property TaxCode() As String
        Get
            Return strTaxCode
        End Get
        Set(value As String)
            If strTaxCode <> value Then
                strTaxCode = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 成本中心 
    Public Property CostCenter() As String
        Get
            Return strCostCenter
        End Get
        Set(value As String)
            If strCostCenter <> value Then
                strCostCenter = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' WBS元素 
    Public Property WBSelement() As String
        Get
            Return strWBSelement
        End Get
        Set(value As String)
            If strWBSelement <> value Then
                strWBSelement = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 利润中心 
    Public Property ProfitCenter() As String
        Get
            Return strProfitCenter
        End Get
        Set(value As String)
            If strProfitCenter <> value Then
                strProfitCenter = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 交易伙伴代码 
    Public Property TradePartnerCode() As String
        Get
            Return strTradePartnerCode
        End Get
        Set(value As String)
            If strTradePartnerCode <> value Then
                strTradePartnerCode = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 客户代码 
    Public Property CustomerCode() As String
        Get
            Return strCustomerCode
        End Get
        Set(value As String)
            If strCustomerCode <> value Then
                strCustomerCode = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 供应商代码 
    Public Property SupplierCode() As String
        Get
            Return strSupplierCode
        End Get
        Set(value As String)
            If strSupplierCode <> value Then
                strSupplierCode = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 订单项目 
    Public Property OrderItem() As String
        Get
            Return strOrderItem
        End Get
        Set(value As String)
            If strOrderItem <> value Then
                strOrderItem = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 业务范围 
    Public Property BusinessScope() As String
        Get
            Return strBusinessScope
        End Get
        Set(value As String)
            If strBusinessScope <> value Then
                strBusinessScope = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 物料 
    Public Property Mateial() As String
        Get
            Return strMateial
        End Get
        Set(value As String)
            If strMateial <> value Then
                strMateial = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 工厂 
    Public Property Factory() As String
        Get
            Return strFactory
        End Get
        Set(value As String)
            If strFactory <> value Then
                strFactory = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 销售地区 
    Public Property SalesArea() As String
        Get
            Return strSalesArea
        End Get
        Set(value As String)
            If strSalesArea <> value Then
                strSalesArea = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 数量 
    Public Property Quantity() As Double
        Get
            Return dQuantity
        End Get
        Set(value As Double)
            If dQuantity <> value Then
                dQuantity = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 数量单位 
    Public Property QuantityUnit() As String
        Get
            Return strQuantityUnit
        End Get
        Set(value As String)
            If strQuantityUnit <> value Then
                strQuantityUnit = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 参考码1 
    Public Property ReferenceCodeOne() As String
        Get
            Return strReferenceCodeOne
        End Get
        Set(value As String)
            If strReferenceCodeOne <> value Then
                strReferenceCodeOne = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 参考码2 
    Public Property ReferenceCodeTwo() As String
        Get
            Return strReferenceCodeTwo
        End Get
        Set(value As String)
            If strReferenceCodeTwo <> value Then
                strReferenceCodeTwo = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 参考码3 
    Public Property ReferenceCodeThree() As String
        Get
            Return strReferenceCodeThree
        End Get
        Set(value As String)
            If strReferenceCodeThree <> value Then
                strReferenceCodeThree = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 付款性质 
    Public Property PaymentNature() As String
        Get
            Return strPaymentNature
        End Get
        Set(value As String)
            If strPaymentNature <> value Then
                strPaymentNature = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 助手会计 
    Public Property AssistAccounting() As String
        Get
            Return strAssistAccounting
        End Get
        Set(value As String)
            If strAssistAccounting <> value Then
                strAssistAccounting = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 政府补助 
    Public Property GovernmentSubsidies() As String
        Get
            Return strGovernmentSubsidies
        End Get
        Set(value As String)
            If strGovernmentSubsidies <> value Then
                strGovernmentSubsidies = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 产品 
    Public Property Product() As String
        Get
            Return strProduct
        End Get
        Set(value As String)
            If strProduct <> value Then
                strProduct = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 交易类型 
    Public Property TransactionType() As String
        Get
            Return strTransactionType
        End Get
        Set(value As String)
            If strTransactionType <> value Then
                strTransactionType = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 状态 
    Public Property status() As Integer
        Get
            Return lstatus
        End Get
        Set(value As Integer)
            lstatus = value
        End Set
    End Property
    ''' 完成标志 
    Public Property FinishFlag() As Integer
        Get
            Return lFinishFlag
        End Get
        Set(value As Integer)
            lFinishFlag = value
        End Set
    End Property
    ''' 凭证类型 
    Public Property FVType() As Integer
        Get
            Return lFVType
        End Get
        Set(value As Integer)
            lFVType = value
        End Set
    End Property
    ''' 생성 일자 
    Public Property MakingDate() As DateTime
        Get
            Return dtMakingDate
        End Get
        Set(value As DateTime)
            ' DateTime values compare by their full tick count, so a value that differs only in
            ' milliseconds still counts as a change.
            If dtMakingDate <> value Then
                dtMakingDate = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 생성자 
    Public Property MakingPersonNo() As String
        Get
            Return strMakingPersonNo
        End Get
        Set(value As String)
            If strMakingPersonNo <> value Then
                strMakingPersonNo = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 삭제 표시 
    Public Property DeleteFlag() As Integer
        Get
            Return lDeleteFlag
        End Get
        Set(value As Integer)
            lDeleteFlag = value
        End Set
    End Property
    ''' 삭제 일자 
    Public Property DeleteDate() As DateTime
        Get
            Return dtDeleteDate
        End Get
        Set(value As DateTime)
            If dtDeleteDate <> value Then
                dtDeleteDate = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' 삭제자 
    Public Property DeletePersonNo() As String
        Get
            Return strDeletePersonNo
        End Get
        Set(value As String)
            If strDeletePersonNo <> value Then
                strDeletePersonNo = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' <summary>
    ''' This loads one row by TaskID. On any failure, the object is cleared back to a new, empty
    ''' one.
    ''' </summary>
    Public Function LoadFromDB(Optional lKey As Integer = -1) As Boolean
        ' Any runtime error in the body jumps to L1, which wipes the object. This includes a
        ' failure reported by LoadDataFromDB. A failed load therefore loses whatever was held
        ' before, even when that was a different row.
        On Error GoTo L1

        ' A negative key falls back to the current TaskID. A cleared object holds -1 there, so it
        ' returns False without reading the database.
        If lKey < 0 Then
            lKey = lTaskID
        End If

        If lKey < 0 Then
            Return False
        End If

        Dim bRc As Boolean = False

        ' Without a live connection nothing is read. The message is set and the object is cleared
        ' through L1.
        If (G_objService.DB_IsConnect()) Then
            If (LoadDataFromDB(lKey)) Then
                ' LoadDataFromDB has already filled every field. This step only pins the key to
                ' the one that was asked for.
                lTaskID = lKey
                bRc = True
            Else
                GoTo L1
            End If

        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If

        ' This is reached only on success and marks the fields as matching the stored row.
        lObjStatus = SysConst.SysObjStatusConstants.FirstLoad
        Return bRc
' ClearData resets the fields but leaves strErrorMsg, so the message set above survives.
' ErrorToString adds the text of the current runtime error, if any.
L1:
        ' ClearData also resets the status to NewNOData and TaskID to -1. A SaveToDB after a
        ' failed load therefore inserts a new row instead of updating the row that was asked for.
        Me.ClearData()
        strErrorMsg += ErrorToString()
        Return False
    End Function

    ''' <summary>
    ''' This prepares the object as a copy of a stored row, so the next SaveToDB inserts a new row.
    ''' </summary>
    Public Function CopyFromDB(Optional lKey As Integer = -1) As Boolean
        ' The key falls back as in LoadFromDB: a negative key uses the current TaskID. A cleared
        ' object returns False at once, and no message is set.
        If lKey < 0 Then
            lKey = lTaskID
        End If
        If lKey < 0 Then
            Return False
        End If

        ' When that row is already loaded and unedited, it is reused without a read. TaskID keeps
        ' the old value in this branch until SaveToDB replaces it on insert. A ModifiedData object
        ' with the same key is reloaded, which drops its edits.
        If (lKey = lTaskID And lObjStatus = SysConst.SysObjStatusConstants.FirstLoad) Then
            ' Switching back to NewNOData makes the next SaveToDB build an INSERT from the fields
            ' already held, so no read is needed.
            lObjStatus = SysConst.SysObjStatusConstants.NewNOData
            Return True
        End If

        ' On failure LoadFromDB has already cleared this object. A failed copy leaves an empty new
        ' object, not the one held before the call.
        If (LoadFromDB(lKey)) Then
            ' -1 keeps the copy from pointing at the source row.
            lTaskID = -1
            ' This replaces the FirstLoad status that LoadFromDB set, so the fields just read are
            ' inserted as a new row on save instead of being updated.
            lObjStatus = SysConst.SysObjStatusConstants.NewNOData
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' This sends at most one statement, chosen by lObjStatus.
    ''' </summary>
    Public Function SaveToDB() As Boolean
        ' Unlike LoadFromDB, the failure path here does not clear the object. Fields and status
        ' stay as they were, so the caller can deal with the cause and call SaveToDB again.
        On Error GoTo L1

        If G_objService.DB_IsConnect() Then
            Dim strSQL As String
            Select Case (lObjStatus)
                Case SysConst.SysObjStatusConstants.NewNOData
                    strSQL = GetInsertSQL()
                    ' TaskID is left out of the INSERT and read back from DB_GetInsertID. A value
                    ' of 0 or less counts as failure.
                    lTaskID = G_objService.DB_GetInsertID(strSQL, False)
                    ' On failure lTaskID keeps the non-positive value that was returned, and the
                    ' status stays NewNOData. A second SaveToDB therefore attempts another insert.
                    If (lTaskID > 0) Then
                        lObjStatus = SysConst.SysObjStatusConstants.FirstLoad
                        Return True
                    Else
                        strErrorMsg = "新增数据错误!"
                        GoTo L1
                    End If
                Case SysConst.SysObjStatusConstants.ModifiedData
                    ' The UPDATE targets the current lTaskID, so it reaches a stored row only when
                    ' the object was loaded or saved before. A status forced to ModifiedData on a
                    ' cleared object still sends the statement, with TaskID -1 in its WHERE
                    ' clause.
                    strSQL = GetUpdateSQL()
                    If (G_objService.DB_ExecUpdateSQL(strSQL, False)) Then
                        ' The status returns to FirstLoad, so an immediate second SaveToDB sends
                        ' nothing until a tracked field changes again.
                        lObjStatus = SysConst.SysObjStatusConstants.FirstLoad
                        Return True
                    Else
                        strErrorMsg = "更新数据错误!"
                        GoTo L1
                    End If
                ' Nothing has changed since the load or the last save, so no statement is sent.
                Case SysConst.SysObjStatusConstants.FirstLoad
                    Return True
                ' Afresh and any other status are refused.
                Case Else
                    strErrorMsg = "当前对象状态错误!"
                    GoTo L1
            End Select

        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If

' This label is reached only by GoTo, since every Case either returns or jumps here. The runtime
' error text, if any, is appended after the message set above.
L1:
        strErrorMsg += ErrorToString()
        Return False
    End Function

    '删除一个对象 
    Public Function Delete(Optional lKey As Integer = -1) As Boolean
        ' Errors raised inside jump to L1. It appends the message and returns False without
        ' clearing the object.
        On Error GoTo L1
        ' This removes the row from the table, unlike ChangeDeleteFlag, which only flags it.
        If lKey < 0 Then
            lKey = lTaskID
        End If
        ' Without a key the database is not touched. The message here replaces any earlier text
        ' instead of being appended to it.
        If lKey < 0 Then
            Delete = False
            strErrorMsg = "请输入编号!"
            Exit Function
        End If

        Dim bRc As Boolean = False
        If G_objService.DB_IsConnect Then
            ' The key is an Integer, so it goes into the statement as plain digits.
            Dim strSQL As String =
                    "Delete From FinInvoiceVoucherTB Where TaskID= " & lKey
            If (G_objService.DB_ExecUpdateSQL(strSQL, False)) Then
                ' This object is reset by ClearData afterwards whichever key was passed, even when
                ' that key named a different row from the one loaded here.
                lObjStatus = SysConst.SysObjStatusConstants.NewNOData
                bRc = True
            Else
                strErrorMsg = "删除数据错误!"
                GoTo L1
            End If
            bRc = True
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If

        ' After the delete, the object is reset to a new, empty one with TaskID -1.
        Me.ClearData()

        Return bRc
' A failed delete keeps the fields and status unchanged. Only a successful delete clears the
' object.
L1:
        strErrorMsg += ErrorToString()
        Return False

    End Function
    '从指定的数据库中下载数据 
    Private Function LoadDataFromDB(
                         lKey As Integer) As Boolean
        ' Errors here land at L0, which returns False. LoadFromDB treats that the same as a
        ' missing row and clears the object.
        On Error GoTo L0

        ' Select * returns every column, and each is read by name below. A renamed or missing
        ' column raises and ends at L0, with the fields read so far already overwritten.
        Dim rsData As ADODB.Recordset = G_objService.DB_ExecSelectSQL _
                ("Select * From FinInvoiceVoucherTB Where TaskID = " & lKey, False)
        ' A missing row returns False without an error message, and LoadFromDB then clears the
        ' object.
        If (rsData.EOF) Then
            rsData.Close()
            Return False
        End If
        Dim bRc As Boolean = True


        ' The fields are written directly rather than through the properties, so ChangeObjStatus
        ' never runs during a load. LoadFromDB sets FirstLoad only after every field has been
        ' read.
        lTaskID = G_objService.SB_MyVal(rsData.Fields("TaskID").Value)
        lInvoiceID = G_objService.SB_MyVal(rsData.Fields("InvoiceID").Value)
        strVoucherCode = G_objService.SB_MyTrim(rsData.Fields("VoucherCode").Value)
        lVoucherDetailID = G_objService.SB_MyVal(rsData.Fields("VoucherDetailID").Value)
        ' VoucherDate, PostingDate, IssueDate and DueDate come back through SB_MyTrim like the
        ' other text columns and are kept as strings.
        dtVoucherDate = G_objService.SB_MyTrim(rsData.Fields("VoucherDate").Value)
        strVoucherType = G_objService.SB_MyTrim(rsData.Fields("VoucherType").Value)
        strCompanyCode = G_objService.SB_MyTrim(rsData.Fields("CompanyCode").Value)
        dtPostingDate = G_objService.SB_MyTrim(rsData.Fields("PostingDate").Value)
        lPostingMonth = G_objService.SB_MyVal(rsData.Fields("PostingMonth").Value)
        strCurrency = G_objService.SB_MyTrim(rsData.Fields("Currency").Value)
        dExchangeRate = G_objService.SB_MyVal(rsData.Fields("ExchangeRate").Value)
        strReference = G_objService.SB_MyTrim(rsData.Fields("Reference").Value)
        strVoucherName = G_objService.SB_MyTrim(rsData.Fields("VoucherName").Value)
        strSAPCode = G_objService.SB_MyTrim(rsData.Fields("SAPCode").Value)
        strSAPNumber = G_objService.SB_MyTrim(rsData.Fields("SAPNumber").Value)
        strIdentification = G_objService.SB_MyTrim(rsData.Fields("Identification").Value)
        strSpecialLedger = G_objService.SB_MyTrim(rsData.Fields("SpecialLedger").Value)
        strAlternativeUnifiedSubject = G_objService.SB_MyTrim(rsData.Fields("AlternativeUnifiedSubject").Value)
        dVoucherAmount = G_objService.SB_MyVal(rsData.Fields("VoucherAmount").Value)
        strAssignment = G_objService.SB_MyTrim(rsData.Fields("Assignment").Value)
        strVoucherDetailName = G_objService.SB_MyTrim(rsData.Fields("VoucherDetailName").Value)
        dtIssueDate = G_objService.SB_MyTrim(rsData.Fields("IssueDate").Value)
        dtDueDate = G_objService.SB_MyTrim(rsData.Fields("DueDate").Value)
        strDrawer = G_objService.SB_MyTrim(rsData.Fields("Drawer").Value)
        strPayee = G_objService.SB_MyTrim(rsData.Fields("Payee").Value)
        strPayLocation = G_objService.SB_MyTrim(rsData.Fields("PayLocation").Value)
        strBankLocation = G_objService.SB_MyTrim(rsData.Fields("BankLocation").Value)
        strReasonCode = G_objService.SB_MyTrim(rsData.Fields("ReasonCode").Value)
        strNegativePosting = G_objService.SB_MyTrim(rsData.Fields("NegativePosting").Value)
        strPaymentTerms = G_objService.SB_MyTrim(rsData.Fields("PaymentTerms").Value)
        strTaxCode = G_objService.SB_MyTrim(rsData.Fields("TaxCode").Value)
        strCostCenter = G_objService.SB_MyTrim(rsData.Fields("CostCenter").Value)
        strWBSelement = G_objService.SB_MyTrim(rsData.Fields("WBSelement").Value)
        strProfitCenter = G_objService.SB_MyTrim(rsData.Fields("ProfitCenter").Value)
        strTradePartnerCode = G_objService.SB_MyTrim(rsData.Fields("TradePartnerCode").Value)
        strCustomerCode = G_objService.SB_MyTrim(rsData.Fields("CustomerCode").Value)
        strSupplierCode = G_objService.SB_MyTrim(rsData.Fields("SupplierCode").Value)
        strOrderItem = G_objService.SB_MyTrim(rsData.Fields("OrderItem").Value)
        strBusinessScope = G_objService.SB_MyTrim(rsData.Fields("BusinessScope").Value)
        strMateial = G_objService.SB_MyTrim(rsData.Fields("Mateial").Value)
        strFactory = G_objService.SB_MyTrim(rsData.Fields("Factory").Value)
        strSalesArea = G_objService.SB_MyTrim(rsData.Fields("SalesArea").Value)
        dQuantity = G_objService.SB_MyVal(rsData.Fields("Quantity").Value)
        strQuantityUnit = G_objService.SB_MyTrim(rsData.Fields("QuantityUnit").Value)
        strReferenceCodeOne = G_objService.SB_MyTrim(rsData.Fields("ReferenceCodeOne").Value)
        strReferenceCodeTwo = G_objService.SB_MyTrim(rsData.Fields("ReferenceCodeTwo").Value)
        strReferenceCodeThree = G_objService.SB_MyTrim(rsData.Fields("ReferenceCodeThree").Value)
        strPaymentNature = G_objService.SB_MyTrim(rsData.Fields("PaymentNature").Value)
        strAssistAccounting = G_objService.SB_MyTrim(rsData.Fields("AssistAccounting").Value)
        strGovernmentSubsidies = G_objService.SB_MyTrim(rsData.Fields("GovernmentSubsidies").Value)
        strProduct = G_objService.SB_MyTrim(rsData.Fields("Product").Value)
        strTransactionType = G_objService.SB_MyTrim(rsData.Fields("TransactionType").Value)
        lstatus = G_objService.SB_MyVal(rsData.Fields("status").Value)
        lFinishFlag = G_objService.SB_MyVal(rsData.Fields("FinishFlag").Value)
        lFVType = G_objService.SB_MyVal(rsData.Fields("FVType").Value)
        ' Only MakingDate and DeleteDate go through DB_MyDate into DateTime fields.
        dtMakingDate = G_objService.DB_MyDate(rsData.Fields("MakingDate").Value)
        strMakingPersonNo = G_objService.SB_MyTrim(rsData.Fields("MakingPersonNo").Value)
        lDeleteFlag = G_objService.SB_MyVal(rsData.Fields("DeleteFlag").Value)
        dtDeleteDate = G_objService.DB_MyDate(rsData.Fields("DeleteDate").Value)
        strDeletePersonNo = G_objService.SB_MyTrim(rsData.Fields("DeletePersonNo").Value)
        rsData.Close()

        Return bRc

L0:
        ' rsData is Nothing when the select itself raised, and it may already be closed by one of
        ' the Close calls above. Both conditions are checked before closing here.
        If Not rsData Is Nothing AndAlso rsData.State = ADODB.ObjectStateEnum.adStateOpen Then rsData.Close()
        strErrorMsg += ErrorToString()
        Return False

    End Function

    ''' <summary>
    ''' This writes every column, changed or not, to the row of the current TaskID.
    ''' </summary>
    Friend Function GetUpdateSQL() As String
        ' Every text value passes through SB_FormatSQLString before it is placed inside quotes.
        ' Numeric fields are pasted unquoted through VB's default number-to-text conversion.
        Dim strSQL As String
        strSQL = "Update FinInvoiceVoucherTB Set "
        ' InvoiceID is rewritten as well. If another change has marked the object modified, an
        ' edited InvoiceID moves the line to that invoice on save.
        strSQL &= "InvoiceID=" & lInvoiceID & ","
        strSQL &= "VoucherCode='" & G_objService.SB_FormatSQLString(strVoucherCode) & "',"
        strSQL &= "VoucherDetailID=" & lVoucherDetailID & ","
        strSQL &= "VoucherDate='" & G_objService.SB_FormatSQLString(dtVoucherDate) & "',"
        strSQL &= "VoucherType='" & G_objService.SB_FormatSQLString(strVoucherType) & "',"
        strSQL &= "CompanyCode='" & G_objService.SB_FormatSQLString(strCompanyCode) & "',"
        strSQL &= "PostingDate='" & G_objService.SB_FormatSQLString(dtPostingDate) & "',"
        strSQL &= "PostingMonth=" & lPostingMonth & ","
        strSQL &= "Currency='" & G_objService.SB_FormatSQLString(strCurrency) & "',"
        strSQL &= "ExchangeRate=" & dExchangeRate & ","
        strSQL &= "Reference='" & G_objService.SB_FormatSQLString(strReference) & "',"
        strSQL &= "VoucherName='" & G_objService.SB_FormatSQLString(strVoucherName) & "',"
        strSQL &= "SAPCode='" & G_objService.SB_FormatSQLString(strSAPCode) & "',"
        strSQL &= "SAPNumber='" & G_objService.SB_FormatSQLString(strSAPNumber) & "',"
        strSQL &= "Identification='" & G_objService.SB_FormatSQLString(strIdentification) & "',"
        strSQL &= "SpecialLedger='" & G_objService.SB_FormatSQLString(strSpecialLedger) & "',"
        strSQL &= "AlternativeUnifiedSubject='" & G_objService.SB_FormatSQLString(strAlternativeUnifiedSubject) & "',"
        strSQL &= "VoucherAmount=" & dVoucherAmount & ","
        strSQL &= "Assignment='" & G_objService.SB_FormatSQLString(strAssignment) & "',"
        strSQL &= "VoucherDetailName='" & G_objService.SB_FormatSQLString(strVoucherDetailName) & "',"
        strSQL &= "IssueDate='" & G_objService.SB_FormatSQLString(dtIssueDate) & "',"
        strSQL &= "DueDate='" & G_objService.SB_FormatSQLString(dtDueDate) & "',"
        strSQL &= "Drawer='" & G_objService.SB_FormatSQLString(strDrawer) & "',"
        strSQL &= "Payee='" & G_objService.SB_FormatSQLString(strPayee) & "',"
        strSQL &= "PayLocation='" & G_objService.SB_FormatSQLString(strPayLocation) & "',"
        strSQL &= "BankLocation='" & G_objService.SB_FormatSQLString(strBankLocation) & "',"
        strSQL &= "ReasonCode='" & G_objService.SB_FormatSQLString(strReasonCode) & "',"
        strSQL &= "NegativePosting='" & G_objService.SB_FormatSQLString(strNegativePosting) & "',"
        strSQL &= "PaymentTerms='" & G_objService.SB_FormatSQLString(strPaymentTerms) & "',"
        strSQL &= "TaxCode='" & G_objService.SB_FormatSQLString(strTaxCode) & "',"
        strSQL &= "CostCenter='" & G_objService.SB_FormatSQLString(strCostCenter) & "',"
        strSQL &= "WBSelement='" & G_objService.SB_FormatSQLString(strWBSelement) & "',"
        strSQL &= "ProfitCenter='" & G_objService.SB_FormatSQLString(strProfitCenter) & "',"
        strSQL &= "TradePartnerCode='" & G_objService.SB_FormatSQLString(strTradePartnerCode) & "',"
        strSQL &= "CustomerCode='" & G_objService.SB_FormatSQLString(strCustomerCode) & "',"
        strSQL &= "SupplierCode='" & G_objService.SB_FormatSQLString(strSupplierCode) & "',"
        strSQL &= "OrderItem='" & G_objService.SB_FormatSQLString(strOrderItem) & "',"
        strSQL &= "BusinessScope='" & G_objService.SB_FormatSQLString(strBusinessScope) & "',"
        strSQL &= "Mateial='" & G_objService.SB_FormatSQLString(strMateial) & "',"
        strSQL &= "Factory='" & G_objService.SB_FormatSQLString(strFactory) & "',"
        strSQL &= "SalesArea='" & G_objService.SB_FormatSQLString(strSalesArea) & "',"
        strSQL &= "Quantity=" & dQuantity & ","
        strSQL &= "QuantityUnit='" & G_objService.SB_FormatSQLString(strQuantityUnit) & "',"
        strSQL &= "ReferenceCodeOne='" & G_objService.SB_FormatSQLString(strReferenceCodeOne) & "',"
        strSQL &= "ReferenceCodeTwo='" & G_objService.SB_FormatSQLString(strReferenceCodeTwo) & "',"
        strSQL &= "ReferenceCodeThree='" & G_objService.SB_FormatSQLString(strReferenceCodeThree) & "',"
        strSQL &= "PaymentNature='" & G_objService.SB_FormatSQLString(strPaymentNature) & "',"
        strSQL &= "AssistAccounting='" & G_objService.SB_FormatSQLString(strAssistAccounting) & "',"
        strSQL &= "GovernmentSubsidies='" & G_objService.SB_FormatSQLString(strGovernmentSubsidies) & "',"
        strSQL &= "Product='" & G_objService.SB_FormatSQLString(strProduct) & "',"
        strSQL &= "TransactionType='" & G_objService.SB_FormatSQLString(strTransactionType) & "',"
        strSQL &= "status=" & lstatus & ","
        strSQL &= "FinishFlag=" & lFinishFlag & ","
        strSQL &= "FVType=" & lFVType & ","
        ' The fixed pattern keeps this text independent of the machine's date settings. A cleared
        ' object writes the ClearData default at midnight.
        strSQL &= "MakingDate='" & Format(dtMakingDate, "yyyy-MM-dd HH:mm:ss") & "',"
        strSQL &= "MakingPersonNo='" & G_objService.SB_FormatSQLString(strMakingPersonNo) & "',"
        strSQL &= "DeleteFlag=" & lDeleteFlag & ","
        strSQL &= "DeleteDate='" & Format(dtDeleteDate, "yyyy-MM-dd HH:mm:ss") & "',"
        strSQL &= "DeletePersonNo='" & G_objService.SB_FormatSQLString(strDeletePersonNo) & "'"

        strSQL &= " Where TaskID=" & lTaskID
        Return strSQL

    End Function

    ''' <summary>
    ''' TaskID is not in the column list, since SaveToDB reads the new key back after the insert.
    ''' </summary>
    Friend Function GetInsertSQL() As String
        ' The column list and the value list are built in the same order and must stay aligned.
        ' The generators' own INSERT statements repeat this column list, so a schema change has to
        ' reach them too.
        Dim strSQL As String
        strSQL = "Insert Into FinInvoiceVoucherTB ("
        strSQL &= "InvoiceID,"
        strSQL &= "VoucherCode,"
        strSQL &= "VoucherDetailID,"
        strSQL &= "VoucherDate,"
        strSQL &= "VoucherType,"
        strSQL &= "CompanyCode,"
        strSQL &= "PostingDate,"
        strSQL &= "PostingMonth,"
        strSQL &= "Currency,"
        strSQL &= "ExchangeRate,"
        strSQL &= "Reference,"
        strSQL &= "VoucherName,"
        strSQL &= "SAPCode,"
        strSQL &= "SAPNumber,"
        strSQL &= "Identification,"
        strSQL &= "SpecialLedger,"
        strSQL &= "AlternativeUnifiedSubject,"
        strSQL &= "VoucherAmount,"
        strSQL &= "Assignment,"
        strSQL &= "VoucherDetailName,"
        strSQL &= "IssueDate,"
        strSQL &= "DueDate,"
        strSQL &= "Drawer,"
        strSQL &= "Payee,"
        strSQL &= "PayLocation,"
        strSQL &= "BankLocation,"
        strSQL &= "ReasonCode,"
        strSQL &= "NegativePosting,"
        strSQL &= "PaymentTerms,"
        strSQL &= "TaxCode,"
        strSQL &= "CostCenter,"
        strSQL &= "WBSelement,"
        strSQL &= "ProfitCenter,"
        strSQL &= "TradePartnerCode,"
        strSQL &= "CustomerCode,"
        strSQL &= "SupplierCode,"
        strSQL &= "OrderItem,"
        strSQL &= "BusinessScope,"
        strSQL &= "Mateial,"
        strSQL &= "Factory,"
        strSQL &= "SalesArea,"
        strSQL &= "Quantity,"
        strSQL &= "QuantityUnit,"
        strSQL &= "ReferenceCodeOne,"
        strSQL &= "ReferenceCodeTwo,"
        strSQL &= "ReferenceCodeThree,"
        strSQL &= "PaymentNature,"
        strSQL &= "AssistAccounting,"
        strSQL &= "GovernmentSubsidies,"
        strSQL &= "Product,"
        strSQL &= "TransactionType,"
        strSQL &= "status,"
        strSQL &= "FinishFlag,"
        strSQL &= "FVType,"
        strSQL &= "MakingDate,"
        strSQL &= "MakingPersonNo,"
        strSQL &= "DeleteFlag,"
        strSQL &= "DeleteDate,"
        strSQL &= "DeletePersonNo"

        strSQL &= ") Values("

        ' InvoiceID and VoucherDetailID are sent as quoted text, while PostingMonth, the amounts,
        ' the flags and Quantity are sent unquoted. The generators use the same mix.
        strSQL &= "'" & lInvoiceID & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strVoucherCode) & "',"
        strSQL &= "'" & lVoucherDetailID & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(dtVoucherDate) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strVoucherType) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strCompanyCode) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(dtPostingDate) & "',"
        strSQL &= lPostingMonth & ","
        strSQL &= "'" & G_objService.SB_FormatSQLString(strCurrency) & "',"
        strSQL &= dExchangeRate & ","
        strSQL &= "'" & G_objService.SB_FormatSQLString(strReference) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strVoucherName) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strSAPCode) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strSAPNumber) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strIdentification) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strSpecialLedger) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strAlternativeUnifiedSubject) & "',"
        strSQL &= dVoucherAmount & ","
        strSQL &= "'" & G_objService.SB_FormatSQLString(strAssignment) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strVoucherDetailName) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(dtIssueDate) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(dtDueDate) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strDrawer) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strPayee) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strPayLocation) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strBankLocation) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strReasonCode) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strNegativePosting) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strPaymentTerms) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strTaxCode) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strCostCenter) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strWBSelement) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strProfitCenter) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strTradePartnerCode) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strCustomerCode) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strSupplierCode) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strOrderItem) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strBusinessScope) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strMateial) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strFactory) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strSalesArea) & "',"
        ' This reads the Quantity property, which returns dQuantity unchanged.
        strSQL &= "" & Quantity & ","
        strSQL &= "'" & G_objService.SB_FormatSQLString(strQuantityUnit) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strReferenceCodeOne) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strReferenceCodeTwo) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strReferenceCodeThree) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strPaymentNature) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strAssistAccounting) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strGovernmentSubsidies) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strProduct) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strTransactionType) & "',"
        strSQL &= lstatus & ","
        strSQL &= lFinishFlag & ","
        strSQL &= lFVType & ","
        ' MakingDate and DeleteDate use the same fixed pattern here as in GetUpdateSQL.
        strSQL &= "'" & Format(dtMakingDate, "yyyy-MM-dd HH:mm:ss") & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strMakingPersonNo) & "',"
        strSQL &= lDeleteFlag & ","
        strSQL &= "'" & Format(dtDeleteDate, "yyyy-MM-dd HH:mm:ss") & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strDeletePersonNo) & "'"

        strSQL &= ")"

        Return strSQL

    End Function

    '清除数据
    Public Sub ClearData(Optional bCopy As Boolean = False)

        ' The status is reset together with the fields, so a cleared object always inserts on its
        ' next save and never updates.
        lObjStatus = SysConst.SysObjStatusConstants.NewNOData
        ' -1 is the "no key" value that LoadFromDB, CopyFromDB and Delete detect with lKey < 0.
        lTaskID = -1
        lInvoiceID = -1
        strVoucherCode = ""
        lVoucherDetailID = -1
        dtVoucherDate = ""
        strVoucherType = ""
        strCompanyCode = ""
        dtPostingDate = ""
        ' Month, rate, amount and quantity fall back to 0, while the ID fields take -1.
        lPostingMonth = 0
        strCurrency = ""
        dExchangeRate = 0
        strReference = ""
        strVoucherName = ""
        strSAPCode = ""
        strSAPNumber = ""
        strIdentification = ""
        strSpecialLedger = ""
        strAlternativeUnifiedSubject = ""
        dVoucherAmount = 0
        strAssignment = ""
        strVoucherDetailName = ""
        dtIssueDate = ""
        dtDueDate = ""
        strDrawer = ""
        strPayee = ""
        strPayLocation = ""
        strBankLocation = ""
        strReasonCode = ""
        strNegativePosting = ""
        strPaymentTerms = ""
        strTaxCode = ""
        strCostCenter = ""
        strWBSelement = ""
        strProfitCenter = ""
        strTradePartnerCode = ""
        strCustomerCode = ""
        strSupplierCode = ""
        strOrderItem = ""
        strBusinessScope = ""
        strMateial = ""
        strFactory = ""
        strSalesArea = ""
        dQuantity = 0
        strQuantityUnit = ""
        strReferenceCodeOne = ""
        strReferenceCodeTwo = ""
        strReferenceCodeThree = ""
        strPaymentNature = ""
        strAssistAccounting = ""
        strGovernmentSubsidies = ""
        strProduct = ""
        strTransactionType = ""
        ' These three take -1, unlike the values the generators write (1, 0, and 1 or 2). A
        ' cleared object saved as it is inserts -1 into status, FinishFlag and FVType.
        lstatus = -1
        lFinishFlag = -1
        lFVType = -1
        ' The string converts to midnight on 1900-01-01, the same DeleteDate that the generators
        ' write.
        dtMakingDate = "1900-01-01"
        strMakingPersonNo = ""
        ' With DeleteFlag 0, a cleared object that is saved becomes a live line.
        lDeleteFlag = 0
        dtDeleteDate = "1900-01-01"
        strDeletePersonNo = ""

    End Sub

    Private Sub SetDefaultNew()
        ' Construction and a full clear share one path, so the defaults are kept only in
        ' ClearData.
        ClearData()

    End Sub
    '当要更改对象中的数据，要先调用此函数 
    Private Sub ChangeObjStatus()
        ' Only FirstLoad moves to ModifiedData. A new object stays NewNOData, so it is still
        ' inserted, and Afresh is left as it is.
        Select Case (lObjStatus)
            Case SysConst.SysObjStatusConstants.NewNOData
            Case SysConst.SysObjStatusConstants.ModifiedData
            Case SysConst.SysObjStatusConstants.FirstLoad
                lObjStatus = SysConst.SysObjStatusConstants.ModifiedData
            Case SysConst.SysObjStatusConstants.Afresh
        End Select
    End Sub

    ''' <summary>
    ''' This marks a list of lines finished in one UPDATE. It checks no connection and sets no error
    ''' text, so a failure shows only as False. This object's own fields are not touched, even when
    ''' its TaskID is in the list.
    ''' </summary>
    Public Function ChangeFinishFlag(
         strTaskIDs As String) As Boolean
        ' A Nothing argument raises on .Length instead of returning False.
        If strTaskIDs.Length > 0 Then
            ' The list is pasted into IN(...), so only digits, commas, whitespace and '-' are
            ' accepted. Any other character returns False before SQL is built, and an empty list
            ' also returns False.
            If Not Regex.IsMatch(strTaskIDs, "^[0-9,\s-]+$") Then
                Return False
            End If
            ' The pattern checks characters, not shape. "12, 15,18" passes, but so do "1,,2" and
            ' "-", and they reach the database as written. The WHERE clause has no DeleteFlag
            ' condition, so lines already flagged deleted are marked finished too.
            Dim strSQL As String =
                "Update FinInvoiceVoucherTB set FinishFlag=1 Where TaskID in(" & strTaskIDs & ")"
            If (G_objService.DB_ExecUpdateSQL(strSQL, False)) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' This soft-deletes a list of lines. Like ChangeFinishFlag, it checks no connection, sets no
    ''' message and reports failure only through its result.
    ''' </summary>
    Public Function ChangeDeleteFlag(
         strTaskIDs As String) As Boolean
        If strTaskIDs.Length > 0 Then
            If Not Regex.IsMatch(strTaskIDs, "^[0-9,\s-]+$") Then
                Return False
            End If
            ' This stamps the current time and the same LG_GetParaStr(101) value that the
            ' generators store as MakingPersonNo. The rows stay in the table.
            Dim strSQL As String =
                "Update FinInvoiceVoucherTB set DeleteFlag=1,DeleteDate='" & Now & "',DeletePersonNo='" & G_objService.LG_GetParaStr(101) & "' Where TaskID in(" & strTaskIDs & ")"
            ' The statement above embeds Now through VB's default date-to-text conversion rather
            ' than the fixed pattern of GetUpdateSQL, so the stored text depends on the machine's
            ' date settings.
            If (G_objService.DB_ExecUpdateSQL(strSQL, False)) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' This builds sales voucher lines for each invoice ID in a comma-separated list. For each ID
    ''' it flags the invoice's live lines deleted, then loads the invoice. Next it takes one voucher
    ''' code from GetFlowNo and groups the invoice's fee rows by PrintFeeName and TaxAmount. It
    ''' writes three lines per group through InsertInvoiceVoucherDetail and then sets VoucherFlag=1.
    ''' Only failed line inserts make it return False. The flagging and VoucherFlag updates are not
    ''' checked.
    ''' </summary>
    Public Function InsertInvoiceVoucherOutput(ByVal strInvoiceIDs As String) As Boolean
        ' The message is cleared here so the final test sees only this run's insert failures. Any
        ' message left from earlier calls is lost.
        strErrorMsg = ""

        ' Entries are neither trimmed nor checked for emptiness. "12,13," splits into three
        ' entries, and the empty last one makes CInt raise after invoices 12 and 13 were fully
        ' processed.
        Dim strIDs() As String = Split(strInvoiceIDs, ",") '调整列表的INVOICEIDs拆装进数组
        For i As Integer = 0 To strIDs.Length - 1
            ' Each entry must convert with CInt. An empty list or a non-numeric entry raises here,
            ' after invoices earlier in the list were already written.
            Dim lInvoiceKey As Integer = CInt(strIDs(i))

            '根据INVOICEID到FinInvoiceVoucherTB表查找是否已生成凭证，根据上述条件，如果已生成过凭证则更新FinInvoiceVoucherTB的DeleteFlag=1

            Dim strSQL_ As String = "select * from FinInvoiceVoucherTB where DeleteFlag=0 and InvoiceID =" & lInvoiceKey
            ' Regenerating an invoice first flags all of its live lines deleted, so after the run
            ' only the newly written set has DeleteFlag 0. The old rows stay in the table.
            Dim dt_ As DataTable = G_objService.DB_ExecSelectSQLTable(strSQL_, False)
            ' The flagging UPDATE filters on InvoiceID alone. It also flags the invoice's purchase
            ' lines (FVType 2), and it re-stamps DeleteDate and DeletePersonNo on rows flagged in
            ' an earlier run.
            If dt_.Rows.Count > 0 Then
                ' The result of this update is not read. If it fails, the old lines keep
                ' DeleteFlag 0 alongside the new ones.
                G_objService.DB_ExecUpdateSQL("update FinInvoiceVoucherTB set DeleteFlag=1,DeleteDate='" & Now & "',DeletePersonNo='" & G_objService.LG_GetParaStr(101) & "' where InvoiceID=" & lInvoiceKey, False)
            End If

            ' Each ID gets a fresh invoice object, given the same service before it loads.
            Dim oInvo As New SvcInvoice
            oInvo.SetService(G_objService)
            ' The earlier lines were flagged deleted before this load, so an ID that fails to load
            ' ends up with no live lines and is otherwise skipped. A loaded invoice gets
            ' VoucherFlag=1 even when it has no fee rows or some inserts failed.
            If oInvo.LoadFromDB(lInvoiceKey) Then
                '凭证号
                Dim strVoucherCode As String = GetFlowNo() '凭证号

                '保留整数：ROUND((2/1),0) =2    保留2位小数：ROUND((2/1),2) =  2.00
                Dim strSQL As String = "Select SvcInvoiceFee.InvoiceID,SvcInvoiceFee.PrintFeeName,SvcInvoiceFee.TaxAmount," _
                                           & "SUM(SvcInvoiceFee.Unit) Unit," _
                                           & "SUM(round(FeeAmount,2)) AmountTax," _
                                           & "SUM(round((Case When SvcInvoiceFee.TaxAmount>0 Then FeeAmount*(1-1/CAST(SvcInvoiceFee.TaxAmount/1000 As FLOAT)) Else 0 End),2)) TotalTax," _
                                           & "SUM(round((Case When SvcInvoiceFee.TaxAmount>0 Then FeeAmount/CAST(SvcInvoiceFee.TaxAmount/1000 As FLOAT) Else SvcInvoiceFee. FeeAmount End),2)) TotalAmount" _
                                           & " From SvcInvoiceFee Where SvcInvoiceFee.InvoiceID = " & lInvoiceKey & " group by SvcInvoiceFee.InvoiceID,SvcInvoiceFee.PrintFeeName,SvcInvoiceFee.TaxAmount"
                ' Rows are grouped by PrintFeeName and TaxAmount, so each distinct fee name and
                ' rate forms one group of three lines. Let d be TaxAmount/1000 cast to float. When
                ' TaxAmount is above zero, TotalAmount is FeeAmount / d and TotalTax is FeeAmount
                ' minus that. For FeeAmount 106 and d 1.06 that gives 100.00 and 6.00, with
                ' AmountTax 106.00. When TaxAmount is zero or less, the tax is 0 and the whole
                ' FeeAmount is net. Each fee row is rounded to 2 places before SUM, so AmountTax
                ' can differ from TotalTax + TotalAmount by a cent or so.
                Dim dt As DataTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)

                ' With no fee rows, no line is written. GetFlowNo writes nothing itself, so the
                ' code it returned is stored nowhere in that case. VoucherFlag is still set below.
                If dt.Rows.Count > 0 Then
                    For j As Integer = 0 To dt.Rows.Count - 1
                        For k As Integer = 1 To 3 '决定生成数据行数，等同于写死3行，为借贷2行，合计1行
                            ' The returned string is ignored, and failures are read later from
                            ' strErrorMsg. Each call reruns all of its lookups, so one group costs
                            ' three rounds of the same queries.
                            InsertInvoiceVoucherDetail(strVoucherCode, k, oInvo, dt, j)
                        Next
                    Next
                End If

                '更新SvcInvoice的VoucherFlag=1,表示已生成凭证
                G_objService.DB_ExecUpdateSQL("update SvcInvoice set VoucherFlag=1 where InvoiceID=" & lInvoiceKey, False)
            End If
        Next

        ' True means no line insert failed. This includes runs where no invoice loaded or no
        ' invoice had fee rows.
        If strErrorMsg.Length > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' This writes one sales line. lineID picks the kind: 1 carries the partner code and the gross
    ''' amount, 2 the tax on the fee type's saleCode, and 3 the net amount on a fixed account with
    ''' quantity and product. i picks the fee group row of dt. Only the fee-type lookup depends on
    ''' the group. The other lookups depend on the invoice alone but are repeated on every call.
    ''' </summary>
    Private Function InsertInvoiceVoucherDetail(ByVal vouchercode As String, ByVal lineID As Integer, ByVal oInvo As SvcInvoice, ByVal dt As DataTable, ByVal i As Integer) As String
        ' strCurrency here holds oInvo.InvoiceCode. Every "HC" test below reads that code, while
        ' the Currency column is filled from strTypeName.
        Dim strCurrency As String = oInvo.InvoiceCode
        ' This stays empty unless the joins find a department name. lineID 3 then uses the fee
        ' part alone as its assignment.
        Dim strDepartmentNameE As String = ""
        ' The department comes from the employee named in the invoice's BusinessSHPersonNo, joined
        ' on MTEmployee.CountryNo. The left joins leave the name empty when either one is missing.
        Dim strSQL As String = "select MTDepartment.DepartmentNameE,MTEmployee.CountryNo,SvcInvoice.BusinessSHPersonNo from SvcInvoice left join MTEmployee on SvcInvoice.BusinessSHPersonNo=MTEmployee.EmployeeNo left join MTDepartment ON MTDepartment.DepartmentNo=MTEmployee.CountryNo where InvoiceID=" & oInvo.InvoiceID
        ' Only the first row is read, and the query is keyed by InvoiceID.
        Dim rs As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strSQL, False)
        If Not rs.EOF Then
            strDepartmentNameE = G_objService.SB_MyTrim(rs.Fields("DepartmentNameE").Value)
        End If

        '日常业务雇员创建人员
        Dim strEmployeeNameC As String = ""
        '信息06-费用名称为创建雇员姓名+费用科目
        Dim strSQL_Emp As String = "select EmployeeNameC from MTEmployee where EmployeeNo='" & G_objService.SB_FormatSQLString(oInvo.MakingPersonNo) & "'"
        ' The creator is looked up by the invoice's MakingPersonNo. An unknown number leaves the
        ' name empty.
        Dim rs_Emp As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strSQL_Emp, False)
        If Not rs_Emp.EOF Then
            strEmployeeNameC = G_objService.SB_MyTrim(rs_Emp.Fields("EmployeeNameC").Value)
        End If

        '币种
        Dim strTypeName As String = ""
        ' The currency text is Language0 of the SysConst row matched on the invoice's
        ' CurrencyType. With no match, the Currency column is written empty.
        Dim strSql_Type As String = "select * from SysConst where ConvertIdx = 61 and ConstValue=" & oInvo.CurrencyType & ""
        Dim rsType As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strSql_Type, False)
        If Not rsType.EOF Then
            strTypeName = G_objService.SB_MyTrim(rsType.Fields("Language0").Value)
        End If

        '客户代码
        Dim strStandardCode As String = ""
        ' The partner is found by a name equal to the invoice's ObjectName, and the first row
        ' wins. With no match, the code stays empty. For a stored code "A/B", the sales side keeps
        ' "A".
        Dim strsql_sc As String = "select StandarCode from CRMBase where CRMBaseNameC= '" & G_objService.SB_FormatSQLString(oInvo.ObjectName) & "'"
        Dim rs_sc As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strsql_sc, False)
        If Not rs_sc.EOF Then
            Dim strStandardCode_Temp As String = G_objService.SB_MyTrim(rs_sc.Fields("StandarCode").Value)
            ' Split keeps everything before the first "/", so "A/B/C" gives "A" and "/B" gives an
            ' empty code.
            If strStandardCode_Temp.Contains("/") Then
                strStandardCode = strStandardCode_Temp.Split("/")(0)
            Else
                strStandardCode = strStandardCode_Temp
            End If
        End If

        '信息06-续保费在ICS被称作付款代理费，这里将其计算入销售分销/外部，凭证金额为：无税金额
        Dim strAssignment As String = ""

        ' This is the group's printed fee name. Only its part after the last "*" is used in the
        ' texts and the account choice.
        Dim strFeeName1 As String = G_objService.SB_MyTrim(dt.Rows(i)("PrintFeeName"))
        ' The greedy .* makes the group start at the last '*', and TrimStart then drops that star.
        ' "A*B*C" gives "C", and a fee name without '*' leaves strAssignment empty.
        Dim pattern As String = ".*(\*.*)$"
        Dim matches = Regex.Match(strFeeName1, pattern)
        If matches.Success Then
            strAssignment = matches.Groups(1).Value
            strAssignment = strAssignment.TrimStart("*")
        End If

        Dim orgfeename As String = ""
        ' This reads every fee row of the invoice, not only this group. Every line of every group
        ' therefore carries the same gathered text.
        Dim strsql2 As String = "select PrintFeeName from SvcInvoiceFee where InvoiceID=" & oInvo.InvoiceID
        Dim rs2 As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strsql2, False)
        While Not rs2.EOF
            Dim feename As String = G_objService.SB_MyTrim(rs2.Fields("PrintFeeName").Value)
            Dim patchresult = Regex.Match(feename, pattern)
            If patchresult.Success Then
                Dim ff As String = patchresult.Groups(1).Value
                ff = ff.TrimStart("*")
                ' Names are joined with no separator and skipped when they are already a substring
                ' of the gathered text, so order matters. "Freight" then "SeaFreight" yields
                ' "FreightSeaFreight", but "SeaFreight" then "Freight" yields only "SeaFreight".
                ' Rows arrive in the unordered sequence of the query.
                If Not orgfeename.Contains(ff) Then
                    orgfeename = orgfeename + ff
                End If
            End If
            rs2.MoveNext()
        End While


        Dim strSAPNumber As String = ""
        Dim strNegativePosting As String = ""

        Dim saleCode As String = ""
        Dim saleProduct As String = ""
        Dim buyCode As String = ""
        Dim buyProduct As String = ""
        ' The fee type is matched on the full printed name, not the part after the last "*", and
        ' on the group's TaxAmount. With no match, saleCode and saleProduct stay empty. lineID 2
        ' then gets an empty SAPNumber and lineID 3 an empty Product.
        Dim strsql1 As String = "select * from MTFeeType where ValidFlag=1 and OPSubjectCode ='" & G_objService.SB_FormatSQLString(G_objService.SB_MyTrim(dt.Rows(i)("PrintFeeName"))) & "' and TaxAmount=" & G_objService.SB_MyVal(dt.Rows(i)("TaxAmount")) & ""
        Dim rs1 As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strsql1, False)
        If Not rs1.EOF Then
            saleCode = G_objService.SB_MyTrim(rs1.Fields("saleCode").Value)
            saleProduct = G_objService.SB_MyTrim(rs1.Fields("saleProduct").Value)
            buyCode = G_objService.SB_MyTrim(rs1.Fields("buyCode").Value)
            buyProduct = G_objService.SB_MyTrim(rs1.Fields("buyProduct").Value)
        End If

        ' If the employee is not found, the name is empty and the text starts with "销售". The
        ' purchase side builds the same shape with "结算".
        Dim strSpecialLedger As String = strEmployeeNameC & "销售" & orgfeename & "给" & oInvo.ObjectName
        ' This text is per group. With creator name N, fee name "X*Freight" and ObjectName C it
        ' reads N销售Freight给C. It is stored as VoucherDetailName.
        Dim strVoucherName As String = strEmployeeNameC & "销售" & strAssignment & "给" & oInvo.ObjectName
        Dim strSAPCode As String = ""
        Dim strIdentification As String = ""
        Dim strVoucherAmount As String = ""
        Dim strProduct As String = ""
        Dim strQuantityUnit As String = ""
        Dim dQuantity As Double = 0
        Dim strAssignment1 As String = ""
        ' Each branch sets the code, number, identification, amount, assignment and product for
        ' one line kind. Anything a branch does not set keeps the empty or zero default declared
        ' above.
        If lineID = 1 Then

            ' Contains is case-sensitive and matches anywhere in the invoice code, so "XHC12"
            ' counts and "xhc12" does not.
            If strCurrency.Contains("HC") Then
                strSAPCode = "11"  'SAP代码
            Else
                strSAPCode = "01"  'SAP代码
            End If

            ' lineID 1 carries the partner code found above, which is empty when no partner
            ' matched.
            strSAPNumber = strStandardCode   'SAP编号

            strIdentification = "D"   '标识

            strVoucherAmount = G_objService.SB_MyVal(dt.Rows(i)("AmountTax"))
            ' Codes of 18 or more characters lose their first two, so an 18-character code becomes
            ' 16 characters, while a 17-character code is kept whole.
            strAssignment1 = If(oInvo.AccountCode.Length >= 18, oInvo.AccountCode.Substring(2), oInvo.AccountCode)
            strQuantityUnit = ""
            strProduct = ""

        ElseIf lineID = 2 Then

            ' lineID 2 and 3 share the same code pair, 40 or 50, and differ in SAPNumber, amount,
            ' assignment and quantity.
            If strCurrency.Contains("HC") Then
                strSAPCode = "40"  'SAP代码
            Else
                strSAPCode = "50"  'SAP代码
            End If

            '信息06-应收科目编号（续保费用)
            strSAPNumber = saleCode 'SAP编号-W1对应为费用SAP代码
            strIdentification = ""

            '信息06-无税金额与税额的合计金额的负数x-1
            strVoucherAmount = G_objService.SB_MyVal(dt.Rows(i)("TotalTax")) * -1

            strAssignment1 = If(oInvo.AccountCode.Length >= 18, oInvo.AccountCode.Substring(2), oInvo.AccountCode)
            strQuantityUnit = ""
            strProduct = ""

        Else
            If strCurrency.Contains("HC") Then
                strSAPCode = "40"  'SAP代码
            Else
                strSAPCode = "50"  'SAP代码
            End If

            ' Either rental name picks the same account, whatever the length of the customer code.
            If strAssignment = "托盘租赁费" Or strAssignment = "汽车租赁" Then
                strSAPNumber = "6051990000"  'SAP编号-W1对应为费用SAP代码
            Else
                ' For any name other than the two rental names, the account depends only on
                ' whether the customer code is exactly 4 characters long. An empty customer code
                ' takes the second account.
                If strStandardCode.Length = 4 Then
                    strSAPNumber = "6001010000"  'SAP编号-W1对应为费用SAP代码
                Else
                    strSAPNumber = "6001020000"  'SAP编号-W1对应为费用SAP代码
                End If
            End If

            strIdentification = ""
            '信息06-计量单位
            dQuantity = G_objService.SB_MyVal(dt.Rows(i)("Unit"))
            ' Only lineID 3 gets a quantity, a unit and the fee type's saleProduct.
            strQuantityUnit = "TO"
            strProduct = saleProduct

            '信息06-无税金额与税额的合计x-1
            strVoucherAmount = G_objService.SB_MyVal(dt.Rows(i)("TotalAmount")) * -1

            ' With no department found, the assignment is the fee part alone, without a leading
            ' "/".
            If strDepartmentNameE.Length > 0 Then
                ' With department D and fee part Freight, the assignment is D/Freight.
                strAssignment1 = strDepartmentNameE & "/" & strAssignment
            Else
                strAssignment1 = strAssignment
            End If

        End If

        ' On the sales side one HC test sets NegativePosting for all three lines. The purchase
        ' side leaves lineID 2 empty instead.
        If strCurrency.Contains("HC") Then
            strNegativePosting = "X"  '负过账
        Else
            strNegativePosting = ""  '负过账
        End If

        '生成凭证行

        Dim strSQL_Res As String = "Insert Into FinInvoiceVoucherTB ("
        ' The values below match this column list by position. Adding, removing or reordering a
        ' column here needs the same change in the values, or data lands in the wrong column.
        strSQL_Res &= "InvoiceID,"
        strSQL_Res &= "VoucherCode,"
        strSQL_Res &= "VoucherDetailID,"
        strSQL_Res &= "VoucherDate,"
        strSQL_Res &= "VoucherType,"
        strSQL_Res &= "CompanyCode,"
        strSQL_Res &= "PostingDate,"
        strSQL_Res &= "PostingMonth,"
        strSQL_Res &= "Currency,"
        strSQL_Res &= "ExchangeRate,"
        strSQL_Res &= "Reference,"
        strSQL_Res &= "VoucherName,"
        strSQL_Res &= "SAPCode,"
        strSQL_Res &= "SAPNumber,"
        strSQL_Res &= "Identification,"
        strSQL_Res &= "SpecialLedger,"
        strSQL_Res &= "AlternativeUnifiedSubject,"
        strSQL_Res &= "VoucherAmount,"
        strSQL_Res &= "Assignment,"
        strSQL_Res &= "VoucherDetailName,"
        strSQL_Res &= "IssueDate,"
        strSQL_Res &= "DueDate,"
        strSQL_Res &= "Drawer,"
        strSQL_Res &= "Payee,"
        strSQL_Res &= "PayLocation,"
        strSQL_Res &= "BankLocation,"
        strSQL_Res &= "ReasonCode,"
        strSQL_Res &= "NegativePosting,"
        strSQL_Res &= "PaymentTerms,"
        strSQL_Res &= "TaxCode,"
        strSQL_Res &= "CostCenter,"
        strSQL_Res &= "WBSelement,"
        strSQL_Res &= "ProfitCenter,"
        strSQL_Res &= "TradePartnerCode,"
        strSQL_Res &= "CustomerCode,"
        strSQL_Res &= "SupplierCode,"
        strSQL_Res &= "OrderItem,"
        strSQL_Res &= "BusinessScope,"
        strSQL_Res &= "Mateial,"
        strSQL_Res &= "Factory,"
        strSQL_Res &= "SalesArea,"
        strSQL_Res &= "Quantity,"
        strSQL_Res &= "QuantityUnit,"
        strSQL_Res &= "ReferenceCodeOne,"
        strSQL_Res &= "ReferenceCodeTwo,"
        strSQL_Res &= "ReferenceCodeThree,"
        strSQL_Res &= "PaymentNature,"
        strSQL_Res &= "AssistAccounting,"
        strSQL_Res &= "GovernmentSubsidies,"
        strSQL_Res &= "Product,"
        strSQL_Res &= "TransactionType,"
        strSQL_Res &= "status,"
        strSQL_Res &= "FinishFlag,"
        strSQL_Res &= "FVType,"
        strSQL_Res &= "MakingDate,"
        strSQL_Res &= "MakingPersonNo,"
        strSQL_Res &= "DeleteFlag,"
        strSQL_Res &= "DeleteDate,"
        strSQL_Res &= "DeletePersonNo"

        strSQL_Res &= ") Values("

        ' The values start here in the same order as the column list. InvoiceID is quoted, as in
        ' GetInsertSQL.
        strSQL_Res &= "'" & oInvo.InvoiceID & "',"
        strSQL_Res &= "'" & vouchercode & "',"
        ' For lineID 2 in group 1 this writes '5'.
        strSQL_Res &= "'" & lineID + 3 * i & "',"
        strSQL_Res &= "'" & oInvo.InvoiceDate.ToString("yyyyMMdd") & "',"
        strSQL_Res &= "'" & "DR" & "',"
        ' The company code is the same fixed literal on every generated line, sales and purchase
        ' alike.
        strSQL_Res &= "'" & "3450" & "',"
        strSQL_Res &= "'" & oInvo.InvoiceDate.ToString("yyyyMMdd") & "',"
        ' Both date columns and the posting month come from the invoice date, not from today. The
        ' month is 1 to 12.
        strSQL_Res &= Month(oInvo.InvoiceDate) & ","
        ' The currency text from the SysConst lookup is escaped like the other free text.
        strSQL_Res &= "'" & G_objService.SB_FormatSQLString(strTypeName) & "',"
        ' ExchangeRate is written as 0 on every generated line.
        strSQL_Res &= 0 & ","
        ' + binds tighter than &, so the sum is written: an AnnexNum of 2 is stored as Reference
        ' '3'.
        strSQL_Res &= "'" & oInvo.AnnexNum + 1 & "',"
        ' The text built from all fee names of the invoice goes into the VoucherName column. The
        ' per-group name goes into VoucherDetailName further down. The SpecialLedger and
        ' AlternativeUnifiedSubject columns are written empty.
        strSQL_Res &= "'" & G_objService.SB_FormatSQLString(strSpecialLedger) & "',"
        ' SAPCode and Identification come only from fixed literals in the branches above, so they
        ' skip SB_FormatSQLString.
        strSQL_Res &= "'" & strSAPCode & "',"
        strSQL_Res &= "'" & G_objService.SB_FormatSQLString(strSAPNumber) & "',"
        strSQL_Res &= "'" & strIdentification & "',"

        '信息06-清除即可，不需按照正负判断
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"

        ' The amount text goes in unquoted. Every branch above sets it, so the VALUES list keeps
        ' its shape.
        strSQL_Res &= strVoucherAmount & ","
        ' strAssignment1 is the account code for lineID 1 and 2 and the department-and-fee text
        ' for lineID 3.
        strSQL_Res &= "'" & G_objService.SB_FormatSQLString(strAssignment1) & "',"
        strSQL_Res &= "'" & G_objService.SB_FormatSQLString(strVoucherName) & "',"   'VoucherDetailName
        ' IssueDate, DueDate, Drawer, Payee, PayLocation, BankLocation and ReasonCode are written
        ' empty, one per statement from here on.
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & strNegativePosting & "',"
        ' PaymentTerms, TaxCode, CostCenter, WBSelement and ProfitCenter are written empty.
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        ' The trade partner code is set only on sales lines. Purchase lines leave it empty and put
        ' the partner code in SupplierCode instead.
        strSQL_Res &= "'" & "3010" & "',"
        ' CustomerCode gets the partner code, which on the sales side is the part before "/".
        strSQL_Res &= "'" & G_objService.SB_FormatSQLString(strStandardCode) & "',"
        ' SupplierCode, OrderItem, BusinessScope, Mateial, Factory and SalesArea are written
        ' empty.
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        ' This is 0 for lineID 1 and 2 and the group's summed Unit for lineID 3.
        strSQL_Res &= dQuantity & ","
        strSQL_Res &= "'" & strQuantityUnit & "',"
        strSQL_Res &= "'" & "" & "',"  'ReferenceCodeOne
        strSQL_Res &= "'" & "" & "',"  'ReferenceCodeTwo
        strSQL_Res &= "'" & "" & "',"  'ReferenceCodeThree
        strSQL_Res &= "'" & "" & "',"  'PaymentNature
        strSQL_Res &= "'" & "" & "',"  'AssistAccounting
        strSQL_Res &= "'" & "" & "',"  'GovernmentSubsidies
        strSQL_Res &= "'" & G_objService.SB_FormatSQLString(strProduct) & "',"                     'Product
        strSQL_Res &= "'" & "" & "',"  'TransactionType
        strSQL_Res &= 1 & ","      'status
        strSQL_Res &= 0 & ","      'FinishFlag
        ' FVType 1 marks sales lines and 2 marks purchase lines in the same table. FinishFlag
        ' stays 0 until ChangeFinishFlag sets it to 1.
        strSQL_Res &= 1 & ","      'FVType
        ' MakingDate goes in through VB's default date-to-text conversion, not the fixed pattern
        ' that GetInsertSQL uses.
        strSQL_Res &= "'" & Now & "',"
        ' The same LG_GetParaStr(101) value fills DeletePersonNo when lines are later flagged
        ' deleted.
        strSQL_Res &= "'" & G_objService.LG_GetParaStr(101) & "',"
        ' A new line starts live. The next regeneration of the same invoice flags it deleted
        ' before writing its replacements.
        strSQL_Res &= 0 & ","      'DeleteFlag
        ' This is the same DeleteDate that ClearData sets. ChangeDeleteFlag and a later
        ' regeneration overwrite it with the deletion time.
        strSQL_Res &= "'" & Convert.ToDateTime("1900-01-01") & "',"
        strSQL_Res &= "'" & "" & "'"
        strSQL_Res &= ")"

        ' A failed insert only appends to strErrorMsg. The calling loops keep going, so the other
        ' lines and invoices are still written.
        If (G_objService.DB_ExecUpdateSQL(strSQL_Res, False)) Then
            '更新数据行数
        Else
            ' Messages are joined with no separator, so two failures produce two message-and-code
            ' pairs back to back.
            strErrorMsg &= "销项凭证生成失败！" & vouchercode
        End If
        ' This returns the whole accumulated strErrorMsg, not just this line's message, and the
        ' callers do not read it.
        Return strErrorMsg

    End Function
    ''' <summary>
    ''' This builds one sales line through a new FinInvoiceVoucherTB and SaveToDB instead of a
    ''' direct INSERT. The object is new, so SaveToDB inserts.
    ''' </summary>
    Private Function InsertInvoiceVoucherDetailOLD(ByVal vouchercode As String, ByVal lineID As Integer, ByVal oInvo As SvcInvoice, ByVal dt As DataTable, ByVal i As Integer) As String
        ' Each line gets a separate row object. That object's own strErrorMsg collects any save
        ' failure, which is copied into this instance's message below.
        Dim voucherdetail As New FinInvoiceVoucherTB
        voucherdetail.SetService(G_objService)

        Dim strCurrency As String = oInvo.InvoiceCode

        ' InvoiceID, VoucherDetailID, status, FinishFlag, FVType and DeleteFlag are set without
        ' ChangeObjStatus. That has no effect here, because a cleared object stays NewNOData and
        ' inserts anyway.
        voucherdetail.InvoiceID = oInvo.InvoiceID
        voucherdetail.VoucherCode = vouchercode
        ' The numbering is the same as in InsertInvoiceVoucherDetail, lineID + 3 * i.
        voucherdetail.VoucherDetailID = lineID + 3 * i
        voucherdetail.VoucherDate = oInvo.InvoiceDate.ToString("yyyyMMdd")
        voucherdetail.VoucherType = "DR"
        voucherdetail.CompanyCode = "3450"
        voucherdetail.PostingDate = oInvo.InvoiceDate.ToString("yyyyMMdd")
        voucherdetail.PostingMonth = Month(oInvo.InvoiceDate)
        Dim strsql_ As String = "select * from SysConst where ConvertIdx = 61 and ConstValue=" & oInvo.CurrencyType & ""
        Dim rs As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strsql_, False)
        If Not rs.EOF Then
            ' With no currency match, Currency keeps the empty string set by ClearData.
            voucherdetail.Currency = G_objService.SB_MyTrim(rs.Fields("Language0").Value)
        End If

        Dim strStandardCode As String = ""
        Dim strsql As String = "select StandarCode from CRMBase where CRMBaseNameC= '" & G_objService.SB_FormatSQLString(oInvo.ObjectName) & "'"
        Dim rs_sc As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strsql, False)
        If Not rs_sc.EOF Then
            Dim strStandardCode_Temp As String = G_objService.SB_MyTrim(rs_sc.Fields("StandarCode").Value)
            If strStandardCode_Temp.Contains("/") Then
                strStandardCode = strStandardCode_Temp.Split("/")(0)
            Else
                strStandardCode = strStandardCode_Temp
            End If
        End If

        '信息06-续保费在ICS被称作付款代理费，这里将其计算入销售分销/外部，凭证金额为：无税金额
        Dim strFeeName1 As String = G_objService.SB_MyTrim(dt.Rows(i)("PrintFeeName"))
        Dim pattern As String = ".*(\*.*)$"
        Dim matches = Regex.Match(strFeeName1, pattern)
        Dim strAssignment11 As String = ""
        If matches.Success Then
            strAssignment11 = matches.Groups(1).Value
            strAssignment11 = strAssignment11.TrimStart("*")
        End If

        Dim saleCode As String = ""
        Dim saleProduct As String = ""
        Dim buyCode As String = ""
        Dim buyProduct As String = ""

        Dim strsql1 As String = "select * from MTFeeType where ValidFlag=1 and OPSubjectCode ='" & G_objService.SB_FormatSQLString(G_objService.SB_MyTrim(dt.Rows(i)("PrintFeeName"))) & "' and TaxAmount=" & G_objService.SB_MyVal(dt.Rows(i)("TaxAmount")) & ""
        Dim rs1 As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strsql1, False)
        If Not rs1.EOF Then
            saleCode = G_objService.SB_MyTrim(rs1.Fields("saleCode").Value)
            saleProduct = G_objService.SB_MyTrim(rs1.Fields("saleProduct").Value)
            buyCode = G_objService.SB_MyTrim(rs1.Fields("buyCode").Value)
            buyProduct = G_objService.SB_MyTrim(rs1.Fields("buyProduct").Value)
        End If

        voucherdetail.ExchangeRate = 0
        ' AnnexNum + 1 is a number assigned to a String property and converted implicitly, giving
        ' the same digits the direct insert writes.
        voucherdetail.Reference = oInvo.AnnexNum + 1 '参考（取发票上的发票附件张数字段）
        voucherdetail.VoucherName = G_objService.SB_MyTrim(dt.Rows(i)("EmployeeNameC")) & "销售" & strAssignment11 & "给" & oInvo.ObjectName '凭证名称

        ' Both HC branches set the same amount. Only SAPCode differs between them.
        If lineID = 1 Then
            If strCurrency.Contains("HC") Then
                voucherdetail.SAPCode = "11" 'SAP代码
                voucherdetail.VoucherAmount = G_objService.SB_MyVal(dt.Rows(i)("AmountTax"))
            Else
                voucherdetail.SAPCode = "01" 'SAP代码
                voucherdetail.VoucherAmount = G_objService.SB_MyVal(dt.Rows(i)("AmountTax"))
            End If

            voucherdetail.SAPNumber = strStandardCode 'SAP编号

            voucherdetail.Identification = "D" '标识
            voucherdetail.Assignment = If(oInvo.AccountCode.Length >= 18, oInvo.AccountCode.Substring(2), oInvo.AccountCode)
            voucherdetail.QuantityUnit = ""
            voucherdetail.Product = ""

        ElseIf lineID = 2 Then
            If strCurrency.Contains("HC") Then
                voucherdetail.SAPCode = "40" 'SAP代码
                voucherdetail.VoucherAmount = G_objService.SB_MyVal(dt.Rows(i)("TotalTax")) * -1
            Else
                voucherdetail.SAPCode = "50" 'SAP代码
                voucherdetail.VoucherAmount = G_objService.SB_MyVal(dt.Rows(i)("TotalTax")) * -1
            End If


            voucherdetail.SAPNumber = saleCode 'SAP编号-W1对应为费用SAP代码
            voucherdetail.Identification = ""
            voucherdetail.Assignment = If(oInvo.AccountCode.Length >= 18, oInvo.AccountCode.Substring(2), oInvo.AccountCode)
            voucherdetail.QuantityUnit = ""
            voucherdetail.Product = ""

        Else
            If strCurrency.Contains("HC") Then
                voucherdetail.SAPCode = "40" 'SAP代码
                voucherdetail.VoucherAmount = G_objService.SB_MyVal(dt.Rows(i)("TotalAmount")) * -1
            Else
                voucherdetail.SAPCode = "50" 'SAP代码
                voucherdetail.VoucherAmount = G_objService.SB_MyVal(dt.Rows(i)("TotalAmount")) * -1
            End If

            ' The account choice is the same as in InsertInvoiceVoucherDetail, including the two
            ' rental names.
            If strAssignment11 = "托盘租赁费" Or strAssignment11 = "汽车租赁" Then
                voucherdetail.SAPNumber = "6051990000" 'SAP编号-W1对应为费用SAP代码
            Else
                If strStandardCode.Length = 4 Then
                    voucherdetail.SAPNumber = "6001010000" 'SAP编号-W1对应为费用SAP代码
                Else
                    voucherdetail.SAPNumber = "6001020000" 'SAP编号-W1对应为费用SAP代码
                End If
            End If

            voucherdetail.Identification = ""
            ' Here lineID 3's Assignment is the fee part alone, without the department prefix that
            ' InsertInvoiceVoucherDetail adds.
            voucherdetail.Assignment = strAssignment11
            voucherdetail.Quantity = G_objService.SB_MyVal(dt.Rows(i)("Unit"))
            voucherdetail.QuantityUnit = "TO"
            voucherdetail.Product = saleProduct
        End If

        ' SpecialLedger stays empty, and the gathered fee-name text of the direct insert is not
        ' built here.
        voucherdetail.SpecialLedger = "" '特殊总账
        voucherdetail.AlternativeUnifiedSubject = ""
        voucherdetail.VoucherDetailName = G_objService.SB_MyTrim(dt.Rows(i)("EmployeeNameC")) & "销售" & strAssignment11 & "给" & oInvo.ObjectName '凭证细节名称

        voucherdetail.IssueDate = ""
        voucherdetail.DueDate = ""
        voucherdetail.Drawer = ""
        voucherdetail.Payee = ""
        voucherdetail.PayLocation = ""
        voucherdetail.BankLocation = ""
        voucherdetail.ReasonCode = ""
        If strCurrency.Contains("HC") Then
            voucherdetail.NegativePosting = "X" '负过账
        Else
            voucherdetail.NegativePosting = "" '负过账
        End If

        voucherdetail.PaymentTerms = ""
        voucherdetail.TaxCode = ""
        voucherdetail.CostCenter = ""
        voucherdetail.WBSelement = ""
        voucherdetail.ProfitCenter = ""
        ' The fixed trade partner code and the partner code as CustomerCode are the same as in the
        ' direct sales insert.
        voucherdetail.TradePartnerCode = "3010" '交易伙伴代码
        voucherdetail.CustomerCode = strStandardCode '客户代码
        voucherdetail.SupplierCode = ""
        voucherdetail.OrderItem = ""
        voucherdetail.BusinessScope = ""
        voucherdetail.Mateial = ""
        voucherdetail.Factory = ""
        voucherdetail.SalesArea = ""

        voucherdetail.ReferenceCodeOne = "" '参考码1
        voucherdetail.ReferenceCodeTwo = "" '参考码2
        voucherdetail.ReferenceCodeThree = "" '参考码3
        voucherdetail.PaymentNature = "" '付款性质
        voucherdetail.AssistAccounting = "" '助理会计
        voucherdetail.GovernmentSubsidies = "" '政府补助

        voucherdetail.TransactionType = ""

        voucherdetail.status = 1
        voucherdetail.FinishFlag = 0        '完成标志
        voucherdetail.FVType = 1        '凭证类型：1-发票（销账）,2-借方凭证（空置）,3-贷方，4-总帐（ZX1,ZX2,ZX3）
        ' MakingDate is stored as a DateTime, so GetInsertSQL writes it with the fixed pattern.
        voucherdetail.MakingDate = Now
        voucherdetail.MakingPersonNo = G_objService.LG_GetParaStr(101)
        voucherdetail.DeleteFlag = 0
        voucherdetail.DeleteDate = Convert.ToDateTime("1900-01-01")
        voucherdetail.DeletePersonNo = ""

        ' The row object's error text is appended to this instance's strErrorMsg.
        If (voucherdetail.SaveToDB()) Then

            '更新数据行数
        Else
            ' The row object's ErrorMessage is appended as it is, with no separator.
            strErrorMsg &= voucherdetail.ErrorMessage
        End If
        ' The whole accumulated text of this instance is returned, not just this line's failure.
        Return strErrorMsg
    End Function

    ''' <summary>
    ''' This follows the same flow as InsertInvoiceVoucherOutput, writing purchase lines instead.
    ''' Each entry must convert with CInt, and a bad entry raises after earlier invoices were
    ''' already written.
    ''' </summary>
    Public Function InsertInvoiceVoucherInput(ByVal strInvoiceIDs As String) As Boolean
        ' The message is cleared here so the result reflects only this run.
        strErrorMsg = ""

        Dim strIDs() As String = Split(strInvoiceIDs, ",") '调整列表的INVOICEIDs拆装进数组
        For i As Integer = 0 To strIDs.Length - 1
            Dim lInvoiceKey As Integer = CInt(strIDs(i))

            '根据INVOICEID到FinInvoiceVoucherTB表查找是否已生成凭证，根据上述条件，如果已生成过凭证则更新FinInvoiceVoucherTB的DeleteFlag=1

            Dim strSQL_ As String = "select * from FinInvoiceVoucherTB where DeleteFlag=0 and InvoiceID =" & lInvoiceKey
            Dim dt_ As DataTable = G_objService.DB_ExecSelectSQLTable(strSQL_, False)
            ' Like the sales run, this flags every live line of the invoice, sales lines included.
            ' Running one generator after the other leaves only the second set live.
            If dt_.Rows.Count > 0 Then
                G_objService.DB_ExecUpdateSQL("update FinInvoiceVoucherTB set DeleteFlag=1,DeleteDate='" & Now & "',DeletePersonNo='" & G_objService.LG_GetParaStr(101) & "' where InvoiceID=" & lInvoiceKey, False)
            End If

            Dim oInvo As New SvcInvoice
            oInvo.SetService(G_objService)
            ' An ID that does not load keeps its earlier lines flagged deleted and gets no new
            ' ones. A loaded invoice gets VoucherFlag=1 even if some inserts failed.
            If oInvo.LoadFromDB(lInvoiceKey) Then
                '凭证号
                Dim strVoucherCode As String = GetFlowNo() '凭证号

                '保留整数：ROUND((2/1),0) =2    保留2位小数：ROUND((2/1),2) =  2.00
                Dim strSQL As String = "Select SvcInvoiceFee.InvoiceID,SvcInvoiceFee.PrintFeeName,SvcInvoiceFee.TaxAmount," _
                                         & "SUM(SvcInvoiceFee.Unit) Unit," _
                    & "SUM(round(FeeAmount,2)) AmountTax," _
                                         & "SUM(round((Case When SvcInvoiceFee.TaxAmount>0 Then FeeAmount*(1-1/CAST(SvcInvoiceFee.TaxAmount/1000 As FLOAT)) Else 0 End)+ISNULL(TaxDifference,0),2)) TotalTax," _
                                         & "SUM(round((Case When SvcInvoiceFee.TaxAmount>0 Then FeeAmount/CAST(SvcInvoiceFee.TaxAmount/1000 As FLOAT) Else SvcInvoiceFee. FeeAmount End)-ISNULL(TaxDifference,0),2)) TotalAmount" _
                                         & " From SvcInvoiceFee Where SvcInvoiceFee.InvoiceID = " & lInvoiceKey & " group by SvcInvoiceFee.InvoiceID,SvcInvoiceFee.PrintFeeName,SvcInvoiceFee.TaxAmount"
                ' This is the same split as on the sales side, except that TaxDifference (0 when
                ' null) is added to the tax and taken from the net, so their sum stays the same. A
                ' difference of 0.02 on FeeAmount 106 with d 1.06 gives TotalTax 6.02 and
                ' TotalAmount 99.98.
                Dim dt As DataTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)

                If dt.Rows.Count > 0 Then
                    For j As Integer = 0 To dt.Rows.Count - 1
                        For k As Integer = 1 To 3 '决定生成数据行数，等同于写死3行，为借贷2行，合计1行
                            ' There are three calls per group, numbered 1 to 3n under one voucher
                            ' code, as on the sales side.
                            InsertInvoiceVoucherDetailInput(strVoucherCode, k, oInvo, dt, j)
                        Next
                    Next
                End If

                '更新SvcInvoice的VoucherFlag=1,表示已生成凭证
                G_objService.DB_ExecUpdateSQL("update SvcInvoice set VoucherFlag=1 where InvoiceID=" & lInvoiceKey, False)
            End If
        Next

        ' Only failed line inserts make this False. The flagging and VoucherFlag updates are not
        ' checked.
        If strErrorMsg.Length > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' This writes one purchase line. lineID 1 carries the partner code, taken after "/", with the
    ''' gross amount negated and Identification K. lineID 2 carries the tax on buyCode or buycodeHC.
    ''' lineID 3 carries the net amount on a fixed account with buyProduct. Amounts are held in a
    ''' Double here, not in a text variable as on the sales side.
    ''' </summary>
    Private Function InsertInvoiceVoucherDetailInput(ByVal vouchercode As String, ByVal lineID As Integer, ByVal oInvo As SvcInvoice, ByVal dt As DataTable, ByVal i As Integer) As String
        ' The HC tests below read this invoice code.
        Dim strinvociecode As String = oInvo.InvoiceCode

        Dim strDepartmentNameE As String = ""
        Dim strSQL As String = "select MTDepartment.DepartmentNameE,MTEmployee.CountryNo,SvcInvoice.BusinessSHPersonNo from SvcInvoice left join MTEmployee on SvcInvoice.BusinessSHPersonNo=MTEmployee.EmployeeNo left join MTDepartment ON MTDepartment.DepartmentNo=MTEmployee.CountryNo where InvoiceID=" & oInvo.InvoiceID
        Dim rs As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strSQL, False)
        If Not rs.EOF Then
            strDepartmentNameE = G_objService.SB_MyTrim(rs.Fields("DepartmentNameE").Value)
        End If

        '日常业务雇员创建人员
        Dim strEmployeeNameC As String = ""
        Dim strSQL_Emp As String = "select EmployeeNameC from MTEmployee where EmployeeNo='" & G_objService.SB_FormatSQLString(oInvo.MakingPersonNo) & "'"
        Dim rs_Emp As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strSQL_Emp, False)
        If Not rs_Emp.EOF Then
            strEmployeeNameC = G_objService.SB_MyTrim(rs_Emp.Fields("EmployeeNameC").Value)
        End If

        Dim strTypeName As String = ""
        Dim strSql_Type As String = "select * from SysConst where ConvertIdx = 61 and ConstValue=" & oInvo.CurrencyType & ""
        Dim rsType As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strSql_Type, False)
        If Not rsType.EOF Then
            strTypeName = G_objService.SB_MyTrim(rsType.Fields("Language0").Value)
        End If


        Dim strStandardCode As String = ""
        Dim strsql_sc As String = "select StandarCode from CRMBase where CRMBaseNameC= '" & G_objService.SB_FormatSQLString(oInvo.ObjectName) & "'"
        Dim rs_sc As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strsql_sc, False)
        If Not rs_sc.EOF Then
            Dim strStandardCode_Temp As String = G_objService.SB_MyTrim(rs_sc.Fields("StandarCode").Value)
            ' A code without "/" is used whole on both sides. Only codes containing "/" differ,
            ' and "A/" gives an empty code here.
            If strStandardCode_Temp.Contains("/") Then
                ' This takes the part after "/", while the sales side takes the part before it.
                ' "A/B" gives "B" here, and a code with more than one "/" keeps only the second
                ' segment.
                strStandardCode = strStandardCode_Temp.Split("/")(1)
            Else
                strStandardCode = strStandardCode_Temp
            End If
        End If

        Dim strAssignment11 As String = ""
        Dim strFeeName1 As String = G_objService.SB_MyTrim(dt.Rows(i)("PrintFeeName"))
        Dim pattern As String = ".*(\*.*)$"
        Dim matches = Regex.Match(strFeeName1, pattern)

        If matches.Success Then
            strAssignment11 = matches.Groups(1).Value
            strAssignment11 = strAssignment11.TrimStart("*")
        End If

        Dim orgfeename As String = ""
        ' As on the sales side, every fee row of the invoice feeds this gathered text, whatever
        ' group is being written.
        Dim strsqlf1 As String = "select PrintFeeName from SvcInvoiceFee where InvoiceID=" & oInvo.InvoiceID
        Dim rs2 As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strsqlf1, False)
        While Not rs2.EOF
            Dim feename As String = G_objService.SB_MyTrim(rs2.Fields("PrintFeeName").Value)
            Dim patchresult = Regex.Match(feename, pattern)
            If patchresult.Success Then
                Dim ff As String = patchresult.Groups(1).Value
                ff = ff.TrimStart("*")
                If Not orgfeename.Contains(ff) Then
                    orgfeename = orgfeename + ff
                End If
            End If
            rs2.MoveNext()
        End While


        Dim saleCode As String = ""
        Dim saleProduct As String = ""
        Dim buyCode As String = ""
        Dim buyProduct As String = ""
        Dim buycodehc As String = ""

        ' The fee type is matched the same way as on the sales side. This side reads buyCode,
        ' buyProduct and buycodeHC.
        Dim strsql1 As String = "select * from MTFeeType where ValidFlag=1 and OPSubjectCode ='" & G_objService.SB_FormatSQLString(G_objService.SB_MyTrim(dt.Rows(i)("PrintFeeName"))) & "' and TaxAmount=" & G_objService.SB_MyVal(dt.Rows(i)("TaxAmount")) & ""
        Dim rs1 As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strsql1, False)
        If Not rs1.EOF Then
            saleCode = G_objService.SB_MyTrim(rs1.Fields("saleCode").Value)
            saleProduct = G_objService.SB_MyTrim(rs1.Fields("saleProduct").Value)
            buyCode = G_objService.SB_MyTrim(rs1.Fields("buyCode").Value)
            buyProduct = G_objService.SB_MyTrim(rs1.Fields("buyProduct").Value)
            ' The matched row must carry a buycodeHC column. A missing column raises here, and
            ' neither this method nor its caller has an error handler.
            buycodehc = G_objService.SB_MyTrim(rs1.Fields("buycodeHC").Value)
        End If
        ' This reads, for example, N结算Freight给C. It goes into the VoucherName column, as on the
        ' sales side.
        Dim strSpecialLedger As String = strEmployeeNameC & "结算" & orgfeename & "给" & oInvo.ObjectName
        Dim strVoucherName As String = strEmployeeNameC & "结算" & strAssignment11 & "给" & oInvo.ObjectName

        Dim strSAPCode As String = ""
        Dim strSAPNumber As String = ""
        Dim strIdentification As String = ""
        Dim strNegativePosting As String = ""
        Dim dVoucherAmount As Double = 0
        Dim strProduct As String = ""
        Dim strQuantityUnit As String = ""
        Dim dQuantity As Double = 0
        Dim strAssignment As String = ""

        ' HC invoices take code 22 with NegativePosting "X", and all others take 31 with an empty
        ' flag.
        If lineID = 1 Then
            If strinvociecode.Contains("HC") Then
                strSAPCode = "22"
                strNegativePosting = "X" '负过账
            Else
                strSAPCode = "31"
                strNegativePosting = "" '负过账
            End If

            strSAPNumber = strStandardCode 'SAP编号-W1对应为费用SAP代码
            strIdentification = "K"
            strVoucherName = "*生产款"
            dVoucherAmount = G_objService.SB_MyVal(dt.Rows(i)("AmountTax")) * -1
            strAssignment = If(oInvo.AccountCode.Length >= 18, oInvo.AccountCode.Substring(2), oInvo.AccountCode)
            strQuantityUnit = ""
            strProduct = ""

        ElseIf lineID = 2 Then
            If strinvociecode.Contains("HC") Then
                strSAPCode = "50"
                ' HC invoices take the tax account from buycodeHC, which only the purchase side
                ' reads. An empty value there leaves SAPNumber empty.
                strSAPNumber = buycodehc
            Else
                strSAPCode = "40"
                strSAPNumber = buyCode
            End If


            ' lineID 2 always writes an empty NegativePosting, even for HC invoices.
            strNegativePosting = ""
            strIdentification = ""
            ' The tax is written positive. When a TaxDifference exists it is already included, as
            ' in 6.02 for a 0.02 difference.
            dVoucherAmount = G_objService.SB_MyVal(dt.Rows(i)("TotalTax"))
            strAssignment = If(oInvo.AccountCode.Length >= 18, oInvo.AccountCode.Substring(2), oInvo.AccountCode)
            strQuantityUnit = ""
            strProduct = ""

        Else
            If strinvociecode.Contains("HC") Then
                strSAPCode = "50"
                strNegativePosting = "X" '负过账
            Else
                strSAPCode = "40"
                strNegativePosting = "" '负过账
            End If


            ' Only this one name selects the other account here, whereas the sales side also
            ' switches for "汽车租赁".
            Select Case strAssignment11
                Case "托盘租赁费"
                    strSAPNumber = "6402990000" 'SAP编号-W1对应为费用SAP代码

                Case Else
                    ' Every other fee part, including an empty one, goes to this account.
                    strSAPNumber = "6401010000" 'SAP编号-W1对应为费用SAP代码

            End Select


            strIdentification = ""
            ' The net amount is written positive here, while the sales side negates it.
            dVoucherAmount = G_objService.SB_MyVal(dt.Rows(i)("TotalAmount"))
            If strDepartmentNameE.Length > 0 Then
                ' With department D and fee part Freight, the assignment is D/Freight, as on the
                ' sales side.
                strAssignment = strDepartmentNameE & "/" & strAssignment11
            Else
                strAssignment = strAssignment11
            End If

            dQuantity = G_objService.SB_MyVal(dt.Rows(i)("Unit"))
            strQuantityUnit = "TO"
            ' lineID 3 takes the fee type's buyProduct, which is empty when no fee type matched.
            strProduct = buyProduct
        End If

        '生成凭证行

        Dim strSQL_Res As String = "Insert Into FinInvoiceVoucherTB ("
        ' The values below match this column list by position, so both lists must change together.
        strSQL_Res &= "InvoiceID,"
        strSQL_Res &= "VoucherCode,"
        strSQL_Res &= "VoucherDetailID,"
        strSQL_Res &= "VoucherDate,"
        strSQL_Res &= "VoucherType,"
        strSQL_Res &= "CompanyCode,"
        strSQL_Res &= "PostingDate,"
        strSQL_Res &= "PostingMonth,"
        strSQL_Res &= "Currency,"
        strSQL_Res &= "ExchangeRate,"
        strSQL_Res &= "Reference,"
        strSQL_Res &= "VoucherName,"
        strSQL_Res &= "SAPCode,"
        strSQL_Res &= "SAPNumber,"
        strSQL_Res &= "Identification,"
        strSQL_Res &= "SpecialLedger,"
        strSQL_Res &= "AlternativeUnifiedSubject,"
        strSQL_Res &= "VoucherAmount,"
        strSQL_Res &= "Assignment,"
        strSQL_Res &= "VoucherDetailName,"
        strSQL_Res &= "IssueDate,"
        strSQL_Res &= "DueDate,"
        strSQL_Res &= "Drawer,"
        strSQL_Res &= "Payee,"
        strSQL_Res &= "PayLocation,"
        strSQL_Res &= "BankLocation,"
        strSQL_Res &= "ReasonCode,"
        strSQL_Res &= "NegativePosting,"
        strSQL_Res &= "PaymentTerms,"
        strSQL_Res &= "TaxCode,"
        strSQL_Res &= "CostCenter,"
        strSQL_Res &= "WBSelement,"
        strSQL_Res &= "ProfitCenter,"
        strSQL_Res &= "TradePartnerCode,"
        strSQL_Res &= "CustomerCode,"
        strSQL_Res &= "SupplierCode,"
        strSQL_Res &= "OrderItem,"
        strSQL_Res &= "BusinessScope,"
        strSQL_Res &= "Mateial,"
        strSQL_Res &= "Factory,"
        strSQL_Res &= "SalesArea,"
        strSQL_Res &= "Quantity,"
        strSQL_Res &= "QuantityUnit,"
        strSQL_Res &= "ReferenceCodeOne,"
        strSQL_Res &= "ReferenceCodeTwo,"
        strSQL_Res &= "ReferenceCodeThree,"
        strSQL_Res &= "PaymentNature,"
        strSQL_Res &= "AssistAccounting,"
        strSQL_Res &= "GovernmentSubsidies,"
        strSQL_Res &= "Product,"
        strSQL_Res &= "TransactionType,"
        strSQL_Res &= "status,"
        strSQL_Res &= "FinishFlag,"
        strSQL_Res &= "FVType,"
        strSQL_Res &= "MakingDate,"
        strSQL_Res &= "MakingPersonNo,"
        strSQL_Res &= "DeleteFlag,"
        strSQL_Res &= "DeleteDate,"
        strSQL_Res &= "DeletePersonNo"

        strSQL_Res &= ") Values("

        strSQL_Res &= "'" & oInvo.InvoiceID & "',"
        strSQL_Res &= "'" & vouchercode & "',"
        ' For lineID 3 in group 0 this writes '3', and for lineID 1 in group 2 it writes '7'.
        strSQL_Res &= "'" & lineID + 3 * i & "',"
        strSQL_Res &= "'" & oInvo.InvoiceDate.ToString("yyyyMMdd") & "',"
        ' VoucherType "KR" with FVType 2 sets these lines apart from the sales lines ("DR" with
        ' FVType 1) in the same table.
        strSQL_Res &= "'" & "KR" & "',"
        strSQL_Res &= "'" & "3450" & "',"
        strSQL_Res &= "'" & oInvo.InvoiceDate.ToString("yyyyMMdd") & "',"
        strSQL_Res &= Month(oInvo.InvoiceDate) & ","
        strSQL_Res &= "'" & G_objService.SB_FormatSQLString(strTypeName) & "',"
        strSQL_Res &= 0 & ","
        ' As on the sales side, an AnnexNum of 2 is stored as '3'.
        strSQL_Res &= "'" & oInvo.AnnexNum + 1 & "',"
        strSQL_Res &= "'" & G_objService.SB_FormatSQLString(strSpecialLedger) & "',"
        strSQL_Res &= "'" & strSAPCode & "',"
        strSQL_Res &= "'" & G_objService.SB_FormatSQLString(strSAPNumber) & "',"
        strSQL_Res &= "'" & strIdentification & "',"


        '信息06-清除即可，不需按照正负判断
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"

        ' The Double goes in through the default number-to-text conversion, unquoted.
        strSQL_Res &= dVoucherAmount & ","
        strSQL_Res &= "'" & G_objService.SB_FormatSQLString(strAssignment) & "',"
        strSQL_Res &= "'" & G_objService.SB_FormatSQLString(strVoucherName) & "',"   'VoucherDetailName
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & strNegativePosting & "',"
        ' The seven columns from PaymentTerms through CustomerCode are written empty here.
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        ' The partner code goes to SupplierCode here, and CustomerCode and TradePartnerCode stay
        ' empty.
        strSQL_Res &= "'" & G_objService.SB_FormatSQLString(strStandardCode) & "',"
        ' OrderItem, BusinessScope, Mateial, Factory and SalesArea are written empty.
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= "'" & "" & "',"
        strSQL_Res &= dQuantity & ","
        strSQL_Res &= "'" & strQuantityUnit & "',"
        strSQL_Res &= "'" & "" & "',"  'ReferenceCodeOne
        strSQL_Res &= "'" & "" & "',"  'ReferenceCodeTwo
        strSQL_Res &= "'" & "" & "',"  'ReferenceCodeThree
        strSQL_Res &= "'" & "" & "',"  'PaymentNature
        strSQL_Res &= "'" & "" & "',"  'AssistAccounting
        strSQL_Res &= "'" & "" & "',"  'GovernmentSubsidies
        strSQL_Res &= "'" & G_objService.SB_FormatSQLString(strProduct) & "',"                     'Product
        strSQL_Res &= "'" & "" & "',"  'TransactionType
        strSQL_Res &= 1 & ","      'status
        strSQL_Res &= 0 & ","      'FinishFlag
        strSQL_Res &= 2 & ","      'FVType
        ' MakingDate uses the same default date conversion as the sales insert.
        strSQL_Res &= "'" & Now & "',"
        strSQL_Res &= "'" & G_objService.LG_GetParaStr(101) & "',"
        strSQL_Res &= 0 & ","      'DeleteFlag
        strSQL_Res &= "'" & Convert.ToDateTime("1900-01-01") & "',"
        strSQL_Res &= "'" & "" & "'"
        strSQL_Res &= ")"

        If (G_objService.DB_ExecUpdateSQL(strSQL_Res, False)) Then
            '更新数据行数
        Else
            ' This accumulates errors the same way as the sales side; only the message text
            ' differs.
            strErrorMsg &= "进项凭证生成失败！" & vouchercode
        End If
        ' This returns the accumulated text of this instance, which InsertInvoiceVoucherInput does
        ' not read.
        Return strErrorMsg

    End Function

    ''' <summary>
    ''' This is the purchase counterpart of InsertInvoiceVoucherDetailOLD: it fills a new row object
    ''' and inserts it through SaveToDB.
    ''' </summary>
    Private Function InsertInvoiceVoucherDetailInputOLD(ByVal vouchercode As String, ByVal lineID As Integer, ByVal oInvo As SvcInvoice, ByVal dt As DataTable, ByVal i As Integer) As String
        ' Each line gets a new row object, saved through SaveToDB in the same way as
        ' InsertInvoiceVoucherDetailOLD.
        Dim voucherdetail As New FinInvoiceVoucherTB
        voucherdetail.SetService(G_objService)

        Dim strinvociecode As String = oInvo.InvoiceCode

        voucherdetail.InvoiceID = oInvo.InvoiceID
        voucherdetail.VoucherCode = vouchercode
        voucherdetail.VoucherDetailID = lineID + 3 * i
        voucherdetail.VoucherDate = oInvo.InvoiceDate.ToString("yyyyMMdd")
        voucherdetail.VoucherType = "KR"
        voucherdetail.CompanyCode = "3450"
        voucherdetail.PostingDate = oInvo.InvoiceDate.ToString("yyyyMMdd")
        voucherdetail.PostingMonth = Month(oInvo.InvoiceDate)
        Dim strsql_ As String = "select * from SysConst where ConvertIdx = 61 and ConstValue=" & oInvo.CurrencyType & ""
        Dim rs As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strsql_, False)
        If Not rs.EOF Then
            voucherdetail.Currency = G_objService.SB_MyTrim(rs.Fields("Language0").Value)
        End If

        Dim strStandardCode As String = ""
        Dim strsql As String = "select StandarCode from CRMBase where CRMBaseNameC= '" & G_objService.SB_FormatSQLString(oInvo.ObjectName) & "'"
        Dim rs_sc As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strsql, False)
        If Not rs_sc.EOF Then
            Dim strStandardCode_Temp As String = G_objService.SB_MyTrim(rs_sc.Fields("StandarCode").Value)
            If strStandardCode_Temp.Contains("/") Then
                ' This takes the part after the first "/", as InsertInvoiceVoucherDetailInput
                ' does.
                strStandardCode = strStandardCode_Temp.Split("/")(1)
            Else
                strStandardCode = strStandardCode_Temp
            End If
        End If

        Dim strAssignment11 As String = ""
        Dim strFeeName1 As String = G_objService.SB_MyTrim(dt.Rows(i)("PrintFeeName"))
        Dim pattern As String = ".*(\*.*)$"
        Dim matches = Regex.Match(strFeeName1, pattern)

        If matches.Success Then

            strAssignment11 = matches.Groups(1).Value
            strAssignment11 = strAssignment11.TrimStart("*")
        End If

        Dim saleCode As String = ""
        Dim saleProduct As String = ""
        Dim buyCode As String = ""
        Dim buyProduct As String = ""
        Dim buycodehc As String = ""

        Dim strsql1 As String = "select * from MTFeeType where ValidFlag=1 and OPSubjectCode ='" & G_objService.SB_FormatSQLString(G_objService.SB_MyTrim(dt.Rows(i)("PrintFeeName"))) & "' and TaxAmount=" & G_objService.SB_MyVal(dt.Rows(i)("TaxAmount")) & ""
        Dim rs1 As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strsql1, False)
        If Not rs1.EOF Then
            saleCode = G_objService.SB_MyTrim(rs1.Fields("saleCode").Value)
            saleProduct = G_objService.SB_MyTrim(rs1.Fields("saleProduct").Value)
            buyCode = G_objService.SB_MyTrim(rs1.Fields("buyCode").Value)
            buyProduct = G_objService.SB_MyTrim(rs1.Fields("buyProduct").Value)
            buycodehc = G_objService.SB_MyTrim(rs1.Fields("buycodeHC").Value)
        End If

        voucherdetail.ExchangeRate = 0
        voucherdetail.Reference = oInvo.AnnexNum + 1 '参考（取发票上的发票附件张数字段）
        voucherdetail.VoucherName = G_objService.SB_MyTrim(dt.Rows(i)("EmployeeNameC")) & "结算" & strAssignment11 & "给" & oInvo.ObjectName '凭证名称

        If lineID = 1 Then
            ' Here every branch sets NegativePosting itself, and lineID 2 sets it empty.
            If strinvociecode.Contains("HC") Then
                voucherdetail.SAPCode = "22"
                voucherdetail.VoucherAmount = G_objService.SB_MyVal(dt.Rows(i)("AmountTax")) * -1
                voucherdetail.NegativePosting = "X" '负过账
            Else
                voucherdetail.SAPCode = "31"
                voucherdetail.VoucherAmount = G_objService.SB_MyVal(dt.Rows(i)("AmountTax")) * -1
                voucherdetail.NegativePosting = "" '负过账
            End If
            voucherdetail.SAPNumber = strStandardCode 'SAP编号-W1对应为费用SAP代码
            voucherdetail.Identification = "K"
            voucherdetail.Assignment = If(oInvo.AccountCode.Length >= 18, oInvo.AccountCode.Substring(2), oInvo.AccountCode)
            voucherdetail.QuantityUnit = ""
            voucherdetail.Product = ""
        ElseIf lineID = 2 Then
            If strinvociecode.Contains("HC") Then
                voucherdetail.SAPCode = "50"
                ' HC invoices take buycodeHC for the tax line, and all others take buyCode.
                voucherdetail.SAPNumber = buycodehc
                voucherdetail.VoucherAmount = G_objService.SB_MyVal(dt.Rows(i)("TotalTax"))
            Else
                voucherdetail.SAPCode = "40"
                voucherdetail.SAPNumber = buyCode
                voucherdetail.VoucherAmount = G_objService.SB_MyVal(dt.Rows(i)("TotalTax"))
            End If

            voucherdetail.NegativePosting = "" '负过账
            voucherdetail.Identification = ""

            voucherdetail.Assignment = If(oInvo.AccountCode.Length >= 18, oInvo.AccountCode.Substring(2), oInvo.AccountCode)
            voucherdetail.QuantityUnit = ""
            voucherdetail.Product = ""
        Else
            If strinvociecode.Contains("HC") Then
                voucherdetail.SAPCode = "50"
                voucherdetail.VoucherAmount = G_objService.SB_MyVal(dt.Rows(i)("TotalAmount"))
                voucherdetail.NegativePosting = "X" '负过账
            Else
                voucherdetail.SAPCode = "40"
                voucherdetail.VoucherAmount = G_objService.SB_MyVal(dt.Rows(i)("TotalAmount"))
                voucherdetail.NegativePosting = "" '负过账
            End If

            Select Case strAssignment11
                Case "托盘租赁费"
                    voucherdetail.SAPNumber = "6402990000" 'SAP编号-W1对应为费用SAP代码

                Case Else
                    voucherdetail.SAPNumber = "6401010000" 'SAP编号-W1对应为费用SAP代码

            End Select

            voucherdetail.Identification = ""
            ' lineID 3's Assignment is the fee part alone, without the department prefix that the
            ' direct purchase insert adds.
            voucherdetail.Assignment = strAssignment11
            voucherdetail.Quantity = G_objService.SB_MyVal(dt.Rows(i)("Unit"))
            voucherdetail.QuantityUnit = "TO"
            voucherdetail.Product = buyProduct
        End If

        voucherdetail.SpecialLedger = "" '特殊总账
        voucherdetail.AlternativeUnifiedSubject = ""
        voucherdetail.VoucherDetailName = G_objService.SB_MyTrim(dt.Rows(i)("EmployeeNameC")) & "结算" & strAssignment11 & "给" & oInvo.ObjectName '凭证细节名称
        voucherdetail.IssueDate = ""
        voucherdetail.DueDate = ""
        voucherdetail.Drawer = ""
        voucherdetail.Payee = ""
        voucherdetail.PayLocation = ""
        voucherdetail.BankLocation = ""
        voucherdetail.ReasonCode = ""
        voucherdetail.PaymentTerms = ""
        voucherdetail.TaxCode = ""
        voucherdetail.CostCenter = ""
        voucherdetail.WBSelement = ""
        voucherdetail.ProfitCenter = ""
        ' TradePartnerCode and CustomerCode stay empty and the partner code goes to SupplierCode,
        ' matching the direct purchase insert.
        voucherdetail.TradePartnerCode = ""
        voucherdetail.CustomerCode = ""
        voucherdetail.SupplierCode = strStandardCode
        voucherdetail.OrderItem = ""
        voucherdetail.BusinessScope = ""
        voucherdetail.Mateial = ""
        voucherdetail.Factory = ""
        voucherdetail.SalesArea = ""
        voucherdetail.ReferenceCodeOne = ""
        voucherdetail.ReferenceCodeTwo = ""
        voucherdetail.ReferenceCodeThree = ""
        voucherdetail.PaymentNature = ""
        voucherdetail.AssistAccounting = ""
        voucherdetail.GovernmentSubsidies = ""
        voucherdetail.TransactionType = ""

        voucherdetail.status = 1
        voucherdetail.FinishFlag = 0
        voucherdetail.FVType = 2        '凭证类型：1-发票（销账）,2-借方凭证（空置）,3-贷方，4-总帐（ZX1,ZX2,ZX3）
        voucherdetail.MakingDate = Now
        voucherdetail.MakingPersonNo = G_objService.LG_GetParaStr(101)
        voucherdetail.DeleteFlag = 0
        voucherdetail.DeleteDate = Convert.ToDateTime("1900-01-01")
        voucherdetail.DeletePersonNo = ""

        ' SaveToDB inserts because the object is new, and its error text is appended below on
        ' failure.
        If (voucherdetail.SaveToDB()) Then
            '更新数据行数
        Else
            strErrorMsg &= voucherdetail.ErrorMessage
        End If
        Return strErrorMsg
    End Function


    ''' <summary>
    ''' This computes the next voucher code for the current day from codes already stored, through
    ''' SB_GetNextIndex, and writes nothing itself. A code is only taken once a line carrying it is
    ''' inserted. Within one generator run, each invoice's lines are in the table before the next
    ''' invoice asks for a code.
    ''' </summary>
    Public Function GetFlowNo() As String
        ' A code is "FIV", six date digits and a three-digit index, so 3 + 6 + 3 = 12 characters,
        ' which the filter below relies on.
        Dim strFlowNo As String = "FIV"
        ' Any failure below is caught, logged and raised again.
        Try
            ' The date part is today's date, not the invoice date, so it can differ from the
            ' VoucherDate of the lines.
            strFlowNo &= Format(Now, "yyMMdd")
            ' Only codes with today's 9-character prefix and a length of exactly 12 are counted.
            ' "001" is passed as the index for the first code of the day.
            Dim strNextIndex As String = G_objService.SB_GetNextIndex _
            ( _
                "FinInvoiceVoucherTB", "VoucherCode", "substring(VoucherCode,1,9)='" & strFlowNo & "'and len(VoucherCode)=12", "001" _
                                                                                                                              )
            ' A result longer than 3 characters is taken as the full code, and a 3-character
            ' result is appended to the prefix.
            If (strNextIndex.Length > 3) Then
                ' The filter passed above has no DeleteFlag condition, so lines flagged deleted by
                ' a regeneration still match it alongside live ones.
                strFlowNo = strNextIndex
            Else
                ' A three-character index joined to the nine-character prefix gives the
                ' twelve-character code the filter expects.
                strFlowNo &= strNextIndex
            End If
        Catch ex As Exception
            ' The failure is logged and rethrown, so the caller gets the exception rather than a
            ' partial code.
            G_objService.Sys_WriteDebug("GetFlowNo", ex.Message)
            ' Neither generator catches this. The exception ends the run after earlier invoices in
            ' the list were written, and after the current invoice's old lines were already
            ' flagged deleted.
            Throw ex
        End Try
        ' This is reached only when no exception was thrown.
        Return strFlowNo
    End Function

End Class
