' Stand-in for the maker's AWSysBase.SysConst. SysObjStatusConstants carries every name the library
' uses, valued by the role that name plays in the classes that use it:
'   1 new (SaveToDB inserts), 2 loaded and unchanged, 3 changed (SaveToDB updates),
'   4 the state SaveToDB refuses, 5 a second refused state of SvcInvoiceSupplierTB.
' A Module, so that files importing AWSysBase reach its enums unqualified.
Namespace AWSysBase

    Public Module SysConst

        Public Enum SysObjStatusConstants
            SysObjNew = 1
            SysNew = 1
            NEW_OBJ = 1
            sosDefault = 1
            OBJ_NEW = 1
            lObjStatusNew = 1
            SysObjStatus_New = 1
            SysObjStatusDefault = 1
            ObjectStatusNew = 1
            fsoNew = 1
            sysOSAdd = 1
            S0_New = 1
            EnmNew = 1
            New0 = 1
            New1 = 1
            STATUS_NULL = 1
            None = 1
            NewNOData = 1
            lNew = 1

            SysObjFullLoad = 2
            SysLoad = 2
            EXEC_OBJ = 2
            sosRecordUpdated = 2
            OBJ_LOAD = 2
            lObjStatusSaved = 2
            SysObjStatus_Load = 2
            STATUS_READ = 2
            FirstLoad = 2
            Old = 2
            EnmLoaded = 2
            ST_SAVED = 2
            lUnChange = 2

            SysObjUpdate = 3
            SysEdit = 3
            READ_OBJ = 3
            sosRecordLoaded = 3
            OBJ_CHANGE = 3
            lObjStatusLoaded = 3
            SysObjStatus_Modified = 3
            STATUS_EDIT = 3
            ModifiedData = 3
            Changed = 3
            EnmEdited = 3
            lEdited = 3

            SysObjNull = 4
            SysDeleted = 4
            DEL_OBJ = 4
            sosRecordUpdatedNotExec = 4
            OBJ_SERVICED = 4
            lObjStatusDel = 4
            SysObjStatus_Copy = 4
            Afresh = 4
            NewFromCopy = 4
            EnmNull = 4
            lBlank = 4

            EnmNormalEdited = 5
        End Enum

        ''' <summary>Which bill a fee template is filled from.</summary>
        Public Enum SvcTabShareTypeConstants
            svcTabShareTypeOBL = 0
            svcTabShareTypeHBL = 1
        End Enum

        ''' <summary>The party a fee line is billed to (TsInputFee.FeeObjectType).</summary>
        Public Enum SvcTabFeeObjectConstants
            svcTabObjectTypeUNKNOW = 0
            svcTabObjectTypeCOLA = 1
            svcTabObjectTypeCYDS = 2
            svcTabObjectTypeSPDW = 3
            svcTabObjectTypeDCDL = 4
            svcTabObjectTypeSRDL = 5
            svcTabObjectTypeSSDL = 6
            svcTabObjectTypeZYYS1 = 7
            svcTabObjectTypeZYYS2 = 8
            svcTabObjectTypeZYYS3 = 9
        End Enum

        ''' <summary>What a fee line's unit counts (TsInputFee.UnitType).</summary>
        Public Enum SvcUnitTypeConstants
            lUnit = 0
            svcUnitTypeWT = 1
            svcUnitTypeVOL = 2
            svcUnitTypeCONWT = 3
            svcUnitTypeCONTAINER = 4
            svcUnitTypeCBM = 5
            svcUnitTypeTranspot = 6
            svcUnitTypeQTY = 7
            svcUnitTypeQuery = 8
            svcUnitTypeOpr = 9
            svcUnitTypeCW = 10
            svcUnitTypeVW = 11
            svcUnitTypeVQ = 12
            svcUnitTypeSubCW = 13
            svcUnitTypeSubWT = 14
            svcUnitTypeSubVOL = 15
            svcUnitTypeSubQty = 16
            svcUnitType20GP = 17
            svcUnitType40GP = 18
            svcUnitType40HC = 19
        End Enum

        ''' <summary>0 credit (payable), 1 debit (receivable).</summary>
        Public Enum SvcCreditDebitConstants
            svcCredit = 0
            svcDebit = 1
        End Enum

        Public Enum SvcCurrencyTypeConstants
            svcCurrencyRMB = 0
        End Enum

        Public Enum SvcAccountTypeConstants
            svcAccountTypeNormal = 0
        End Enum

        Public Enum SvcFeePayTypeConstants
            svcFeePayTypeNormal = 0
        End Enum

        ''' <summary>The side of a voucher line or template item: 0 credit (AP), 1 debit (AR).</summary>
        Public Enum SysFinCDType
            fccCredit = 0
            fccDebit = 1
        End Enum

        ''' <summary>The kind of a voucher (FinVoucher.VoucherFinType): 0 business, 1 settlement.</summary>
        Public Enum SysFinVoucherTypeConstants
            fvtBusiness = 0
            fvtOver = 1
        End Enum

        ''' <summary>FinVoucher.VoucherType of the internal clearing voucher.</summary>
        Public Enum SysFinVoucherType
            fvt_Ins_PingZhang = 3
        End Enum

        ''' <summary>How a template item builds its lines: per account, the header total, bank fee, prepayment.</summary>
        Public Enum SysFinVoucherItemCacuType
            vticFlightNO = 0
            vticTotal = 1
            vticBank = 3
            vticOverFeeObject = 4
        End Enum

        ''' <summary>The header amounts of a settlement voucher, matched against the items' ItemCacuType.</summary>
        Public Enum SysFinAccountInnerType
            fcaiti_system = SysFinVoucherItemCacuType.vticTotal
            fcaiti_bank = SysFinVoucherItemCacuType.vticBank
            fcaiti_prepay = SysFinVoucherItemCacuType.vticOverFeeObject
        End Enum

        Public Enum SysFinCurNoConstants
            fcnRMB = 0
            fcnUSD = 1
        End Enum

        ''' <summary>FinVoucherFee.VouFromType of the lines the system makes.</summary>
        Public Enum SysFinVoucherFeeFromType
            vfft_Sys = 1
        End Enum

        ''' <summary>Account numbers (MTFinItem.FinItemNo) with lines of their own: accounts receivable, other receivables.</summary>
        Public Class SysFinAccFeeItemNoConstants
            Public Const fanic_YSZK_Hotel As String = "1122"
            Public Const fanic_Other_Collection As String = "1221"
        End Class

    End Module

End Namespace

Namespace AWSysBase

    ''' <summary>The login parameter numbers (LG_GetParaStr) and the yes value of the flags.</summary>
    Public Module DbConst
        Public Const sgliDepartmentNo As Integer = 100
        Public Const sgliEmployeeNo As Integer = 101
        Public Const sgiYes As Integer = 1
    End Module

End Namespace
