' Builds and runs SQL that reports balances per financial item, rolled up to a shorter item
' number: one function drops the last two characters of each item code, the other the last four.
' Each query stacks two halves with UNION ALL: opening amounts summed from FinMonthlyCloseDetail
' (BeginFlag 1) and posted amounts summed from FinVoucherFee (BeginFlag 0). Both halves are joined
' to MTFinItem for item attributes. Integer switches add the same dimension columns to every
' SELECT and GROUP BY. Caller-supplied filter text is appended to each WHERE clause unchanged.
Imports AWSysBase
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports AWSvcMain

Partial Public Class FinBalanceStatement
    Inherits AWFMSMainBase.SvcHBill

    ''' <summary>
    ''' Two-character rollup. For example, CloseFinItem "10010203" (8 characters) becomes FinItemNo
    ''' "100102". Each dimension switch takes effect only when it equals exactly 1; 0 or any other
    ''' value leaves that column out of both halves.
    ''' </summary>
    Private Function _BMS_TWO_BalanceBasic(strAttSQL_Before As String, strAttSQL_Current As String, lDepartment As Integer, lSession As Integer, lUser As Integer, lCostCenter As Integer, lOjbect As Integer, FinItemProjectType As Integer) As DataTable
        Dim strSQL As String
        Dim objTable As DataTable

        ' Every fragment is prefixed with vbCrLf, so the finished SQL starts with a line break and
        ' each clause sits on its own line.
        strSQL = ""
        strSQL += vbCrLf + "Select"
        ' BeginFlag tells callers which half a row came from, because UNION ALL does not merge
        ' matching rows across halves.
        strSQL += vbCrLf + "	1 As BeginFlag"
        strSQL += vbCrLf + "	,left(CloseFinItem,len(CloseFinItem)-2) As FinItemNo"
        ' The same literal Currency value is used in both halves, so it never splits a group.
        strSQL += vbCrLf + "	,99 as Currency"
        ' UNION ALL matches columns by position, not by alias. These optional columns must
        ' therefore be added in the same order, under the same switches, as in the voucher half
        ' below.
        If lDepartment = 1 Then
            strSQL += vbCrLf + "    ,CloseDepartment As VouDepartment"
        End If
        If lSession = 1 Then
            strSQL += vbCrLf + "    ,CloseSession As VouSession"
        End If
        If lUser = 1 Then
            strSQL += vbCrLf + "    ,CloseUser As VouUser"
        End If
        If lCostCenter = 1 Then
            strSQL += vbCrLf + "    ,CloseCostCenter As VouCostObject"
        End If
        If lOjbect = 1 Then
            strSQL += vbCrLf + "    ,CloseObject As VouObject"
        End If
        If FinItemProjectType = 1 Then
            strSQL += vbCrLf + "    ,FinItemProjectType As VouProject"
        End If
        ' Amounts are split by CloseFinItemDRType. Type 0 sums into debit, type 1 into credit, and
        ' any other value adds to neither. Original and Local columns are computed identically.
        ' Example: rows of 100 (type 0) and 40 (type 1) give Original_Debit 100 and
        ' Original_Credit 40.
        strSQL += vbCrLf + "    ,sum(CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 0 THEN FinMonthlyCloseDetail.CloseInitAmt Else 0 END) AS Original_Debit"
        strSQL += vbCrLf + "    ,sum(CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 1 THEN FinMonthlyCloseDetail.CloseInitAmt Else 0 END) AS Original_Credit"
        strSQL += vbCrLf + "    ,sum(CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 0 THEN FinMonthlyCloseDetail.CloseInitAmt Else 0 END) As Local_Debit"
        strSQL += vbCrLf + "    ,sum(CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 1 THEN FinMonthlyCloseDetail.CloseInitAmt Else 0 END) AS Local_Credit"
        ' These MTFinItem columns are also in GROUP BY. Full item codes under one prefix that
        ' differ in any of these attributes come back as separate rows.
        strSQL += vbCrLf + "    ,MTFinItem.FinItemCDType"
        strSQL += vbCrLf + "    ,MTFinItem.FinItemType"
        strSQL += vbCrLf + "    ,MTFinItem.DebitCreditFlag    "
        strSQL += vbCrLf + "From"
        strSQL += vbCrLf + "	FinMonthlyCloseDetail Inner Join MTFinItem"
        ' The join uses the full item code, while grouping below uses the truncated code. Item
        ' attributes come from each detailed item, not from the prefix item.
        strSQL += vbCrLf + "	On FinMonthlyCloseDetail.CloseFinItem = MTFinItem.FinItemNo"
        strSQL += vbCrLf + "Where "
        ' "1 = 1" lets the appended filter start with "and". The length test keeps only codes of
        ' at least 6 characters, so every prefix has 4 or more.
        strSQL += vbCrLf + "	1 = 1 and len(CloseFinItem)-2>=4 "
        ' Inserted as-is after a trailing space. The fragment must supply its own "and" and may
        ' only reference tables in this FROM clause.
        strSQL += strAttSQL_Before
        ' The grouping expression must repeat the SELECT expression exactly; otherwise the
        ' non-aggregated FinItemNo column is invalid.
        strSQL += vbCrLf + " group by left(CloseFinItem,len(CloseFinItem)-2),MTFinItem.FinItemCDType,MTFinItem.FinItemType,MTFinItem.DebitCreditFlag "
        ' Each switch appends its matching grouping column, so every optional SELECT column above
        ' is also grouped.
        If lDepartment = 1 Then
            strSQL += vbCrLf + "    ,CloseDepartment"
        End If
        If lSession = 1 Then
            strSQL += vbCrLf + "    ,CloseSession"
        End If
        If lUser = 1 Then
            strSQL += vbCrLf + "    ,CloseUser"
        End If
        If lCostCenter = 1 Then
            strSQL += vbCrLf + "    ,CloseCostCenter"
        End If
        If lOjbect = 1 Then
            strSQL += vbCrLf + "    ,CloseObject"
        End If
        If FinItemProjectType = 1 Then
            strSQL += vbCrLf + "    ,FinItemProjectType"
        End If
        strSQL += vbCrLf + "	"
        ' UNION ALL keeps both halves' rows. A prefix with opening amounts and postings appears at
        ' least twice, and callers must add the rows together themselves.
        strSQL += vbCrLf + "Union All"
        strSQL += vbCrLf + "Select"
        strSQL += vbCrLf + "	0 As BeginFlag"
        ' Voucher fee codes are truncated the same way, so both halves produce comparable
        ' FinItemNo values.
        strSQL += vbCrLf + "	,left(FinVoucherFee.FinFeeTypeNo,len(FinVoucherFee.FinFeeTypeNo)-2) As FinItemNo"
        strSQL += vbCrLf + "	,99 as Currency"
        If lDepartment = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouDepartmentNo As VouDepartment"
        End If
        If lSession = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouSessionNo As VouSession"
        End If
        If lUser = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouUserNo As VouUser"
        End If
        If lCostCenter = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouCostCenterNo As VouCostObject"
        End If
        If lOjbect = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouObjectNo As VouObject"
        End If
        If FinItemProjectType = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.FinItemProjectType As VouProject"
        End If
        ' Voucher amounts come from separate debit and credit columns, not from a direction flag.
        strSQL += vbCrLf + "	,sum(FinVoucherFee.VouDebitFee) AS Original_Debit"
        strSQL += vbCrLf + "	,sum(FinVoucherFee.VouCreditFee) AS Original_Credit"
        strSQL += vbCrLf + "	,sum(FinVoucherFee.VouDebitFee) As Local_Debit"
        strSQL += vbCrLf + "	,sum(FinVoucherFee.VouCreditFee) AS Local_Credit"
        strSQL += vbCrLf + "	,MTFinItem.FinItemCDType"
        strSQL += vbCrLf + "    ,MTFinItem.FinItemType"
        strSQL += vbCrLf + "    ,MTFinItem.DebitCreditFlag "
        strSQL += vbCrLf + "From"
        ' FinVoucher is joined so the VOverFlag filter, and any FinVoucher columns in
        ' strAttSQL_Current, can be applied per fee row.
        strSQL += vbCrLf + "	FinVoucherFee INNER JOIN FinVoucher"
        strSQL += vbCrLf + "	On FinVoucherFee.VoucherID = FinVoucher.VoucherID"
        strSQL += vbCrLf + "	Inner Join MTFinItem"
        strSQL += vbCrLf + "	On FinVoucherFee.FinFeeTypeNo = MTFinItem.FinItemNo"
        strSQL += vbCrLf + "Where "
        ' Only fees whose voucher has VOverFlag=1 are counted. This line has no trailing space, so
        ' strAttSQL_Current must begin with whitespace before its "and".
        strSQL += vbCrLf + "	1 = 1 and FinVoucher.VOverFlag=1  and len(FinVoucherFee.FinFeeTypeNo)-2>=4"
        strSQL += strAttSQL_Current
        ' Grouping mirrors the voucher SELECT list, with the same optional columns added below in
        ' the same order.
        strSQL += vbCrLf + " group by left(FinVoucherFee.FinFeeTypeNo,len(FinVoucherFee.FinFeeTypeNo)-2),MTFinItem.FinItemCDType,MTFinItem.FinItemType,MTFinItem.DebitCreditFlag "
        If lDepartment = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouDepartmentNo"
        End If
        If lSession = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouSessionNo"
        End If
        If lUser = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouUserNo"
        End If
        If lCostCenter = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouCostCenterNo"
        End If
        If lOjbect = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouObjectNo"
        End If
        If FinItemProjectType = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.FinItemProjectType"
        End If
        ' The combined text runs as a single statement, and the resulting table is returned
        ' without further processing.
        objTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)

        Return objTable

    End Function


    ''' <summary>
    ''' Four-character rollup, with the same parameters and result columns as the two-character
    ''' version. For example, "10010203" becomes "1001". Codes shorter than 8 characters are
    ''' excluded from both halves.
    ''' </summary>
    Private Function _BMS_ONE_BalanceBasic(strAttSQL_Before As String, strAttSQL_Current As String, lDepartment As Integer, lSession As Integer, lUser As Integer, lCostCenter As Integer, lOjbect As Integer, FinItemProjectType As Integer) As DataTable
        Dim strSQL As String
        Dim objTable As DataTable

        strSQL = ""

        strSQL += vbCrLf + "Select"
        strSQL += vbCrLf + "	1 As BeginFlag"
        ' Truncating four characters merges more detailed items into each output row than the
        ' two-character variant does.
        strSQL += vbCrLf + "	,left(CloseFinItem,len(CloseFinItem)-4) As FinItemNo"
        strSQL += vbCrLf + "	,99 as Currency"
        If lDepartment = 1 Then
            strSQL += vbCrLf + "    ,CloseDepartment As VouDepartment"
        End If
        If lSession = 1 Then
            strSQL += vbCrLf + "    ,CloseSession As VouSession"
        End If
        If lUser = 1 Then
            strSQL += vbCrLf + "    ,CloseUser As VouUser"
        End If
        If lCostCenter = 1 Then
            strSQL += vbCrLf + "    ,CloseCostCenter As VouCostObject"
        End If
        If lOjbect = 1 Then
            strSQL += vbCrLf + "    ,CloseObject As VouObject"
        End If
        If FinItemProjectType = 1 Then
            strSQL += vbCrLf + "    ,FinItemProjectType As VouProject"
        End If
        strSQL += vbCrLf + "    ,sum(CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 0 THEN FinMonthlyCloseDetail.CloseInitAmt Else 0 END) AS Original_Debit"
        strSQL += vbCrLf + "    ,sum(CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 1 THEN FinMonthlyCloseDetail.CloseInitAmt Else 0 END) AS Original_Credit"
        strSQL += vbCrLf + "    ,sum(CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 0 THEN FinMonthlyCloseDetail.CloseInitAmt Else 0 END) As Local_Debit"
        strSQL += vbCrLf + "    ,sum(CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 1 THEN FinMonthlyCloseDetail.CloseInitAmt Else 0 END) AS Local_Credit"
        strSQL += vbCrLf + "    ,MTFinItem.FinItemCDType"
        strSQL += vbCrLf + "    ,MTFinItem.FinItemType"
        strSQL += vbCrLf + "    ,MTFinItem.DebitCreditFlag    "
        strSQL += vbCrLf + "From"
        strSQL += vbCrLf + "	FinMonthlyCloseDetail Inner Join MTFinItem"
        strSQL += vbCrLf + "	On FinMonthlyCloseDetail.CloseFinItem = MTFinItem.FinItemNo"
        strSQL += vbCrLf + "Where "
        ' len-4>=4 requires codes of at least 8 characters, so every resulting prefix still has 4
        ' or more characters.
        strSQL += vbCrLf + "	1 = 1 and len(CloseFinItem)-4>=4 "
        strSQL += strAttSQL_Before
        ' The same four-character expression as the SELECT, so FinItemNo remains valid in the
        ' grouped query.
        strSQL += vbCrLf + " group by left(CloseFinItem,len(CloseFinItem)-4),MTFinItem.FinItemCDType,MTFinItem.FinItemType,MTFinItem.DebitCreditFlag "
        If lDepartment = 1 Then
            strSQL += vbCrLf + "    ,CloseDepartment"
        End If
        If lSession = 1 Then
            strSQL += vbCrLf + "    ,CloseSession"
        End If
        If lUser = 1 Then
            strSQL += vbCrLf + "    ,CloseUser"
        End If
        If lCostCenter = 1 Then
            strSQL += vbCrLf + "    ,CloseCostCenter"
        End If
        If lOjbect = 1 Then
            strSQL += vbCrLf + "    ,CloseObject"
        End If
        If FinItemProjectType = 1 Then
            strSQL += vbCrLf + "    ,FinItemProjectType"
        End If
        strSQL += vbCrLf + "	"
        strSQL += vbCrLf + "Union All"
        strSQL += vbCrLf + "Select"
        strSQL += vbCrLf + "	0 As BeginFlag"
        ' Uses the same four-character cut as the opening half, so both halves group under
        ' identical prefixes.
        strSQL += vbCrLf + "	,left(FinVoucherFee.FinFeeTypeNo,len(FinVoucherFee.FinFeeTypeNo)-4) As FinItemNo"
        strSQL += vbCrLf + "	,99 as Currency"
        If lDepartment = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouDepartmentNo As VouDepartment"
        End If
        If lSession = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouSessionNo As VouSession"
        End If
        If lUser = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouUserNo As VouUser"
        End If
        If lCostCenter = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouCostCenterNo As VouCostObject"
        End If
        If lOjbect = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouObjectNo As VouObject"
        End If
        If FinItemProjectType = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.FinItemProjectType As VouProject"
        End If
        strSQL += vbCrLf + "	,sum(FinVoucherFee.VouDebitFee) AS Original_Debit"
        strSQL += vbCrLf + "	,sum(FinVoucherFee.VouCreditFee) AS Original_Credit"
        strSQL += vbCrLf + "	,sum(FinVoucherFee.VouDebitFee) As Local_Debit"
        strSQL += vbCrLf + "	,sum(FinVoucherFee.VouCreditFee) AS Local_Credit"
        strSQL += vbCrLf + "	,MTFinItem.FinItemCDType"
        strSQL += vbCrLf + "    ,MTFinItem.FinItemType"
        strSQL += vbCrLf + "    ,MTFinItem.DebitCreditFlag "
        strSQL += vbCrLf + "From"
        strSQL += vbCrLf + "	FinVoucherFee INNER JOIN FinVoucher"
        strSQL += vbCrLf + "	On FinVoucherFee.VoucherID = FinVoucher.VoucherID"
        strSQL += vbCrLf + "	Inner Join MTFinItem"
        strSQL += vbCrLf + "	On FinVoucherFee.FinFeeTypeNo = MTFinItem.FinItemNo"
        strSQL += vbCrLf + "Where "
        ' As in the two-character variant, strAttSQL_Current is appended directly after
        ' "len(...)-4>=4" and needs a leading space.
        strSQL += vbCrLf + "	1 = 1  and FinVoucher.VOverFlag=1  and len(FinVoucherFee.FinFeeTypeNo)-4>=4"
        strSQL += strAttSQL_Current
        strSQL += vbCrLf + " group by left(FinVoucherFee.FinFeeTypeNo,len(FinVoucherFee.FinFeeTypeNo)-4),MTFinItem.FinItemCDType,MTFinItem.FinItemType,MTFinItem.DebitCreditFlag "
        If lDepartment = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouDepartmentNo"
        End If
        If lSession = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouSessionNo"
        End If
        If lUser = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouUserNo"
        End If
        If lCostCenter = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouCostCenterNo"
        End If
        If lOjbect = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.VouObjectNo"
        End If
        If FinItemProjectType = 1 Then
            strSQL += vbCrLf + "	,FinVoucherFee.FinItemProjectType"
        End If
        ' Same execution call as the two-character variant. Callers get a table with identical
        ' column order from either function.
        objTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)

        Return objTable

    End Function

End Class
