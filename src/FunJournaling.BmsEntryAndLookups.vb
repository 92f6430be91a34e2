Partial Public Class FunJournaling
    Inherits AWFMSMainBase.SvcHBill

    ''' <summary>
    ''' The shared state of getKMYE's query classes LedgerLineQuery, MonthOpeningQuery and
    ''' CumulativeOpeningQuery: the report object whose service they use, the voucher lines
    ''' (tabLines) and the monthly groups (tabMonths).
    ''' </summary>
    Friend NotInheritable Class LedgerQueryState
        Public objReport As Object
        Public tabLines As DataTable
        Public tabMonths As DataTable
    End Class

    ''' <summary>The rows getKMYE hands back, added in order by getAcctb.</summary>
    Private Acctb As DataTable

    ''' <summary>
    ''' Values are copied by position, so the source row's column order must match Acctb's; the row
    ''' may belong to another table.
    ''' </summary>
    Private Sub getAcctb(ByVal row As DataRow)
        Acctb.Rows.Add(row.ItemArray)
    End Sub

    ''' <summary>Currency names and debit/credit texts, as FinVoucher gives them.</summary>
    Private ReadOnly objCodes As New FinVoucher

    ''' <summary>
    ''' This is a pass-through to FinVoucher for the currency text of a currency code.
    ''' </summary>
    Private Function GetCurr(ByVal lnum As Integer) As String
        Return objCodes.GetCurr(lnum)
    End Function

    ''' <summary>
    ''' This is a pass-through to FinVoucher. getKMYEwbz treats the result "借" as debit and swaps it
    ''' with "贷" for negative balances.
    ''' </summary>
    Private Function Getcdt(ByVal lnum As Integer) As String
        Return objCodes.Getcdt(lnum)
    End Function

    ''' <summary>The code-to-name lookups, as FinBalanceStatement makes them on this service.</summary>
    Private Function Lookups() As FinBalanceStatement
        ' Each call makes a new FinBalanceStatement bound to this object's service; nothing is
        ' kept between lookups.
        Dim objLookups As New FinBalanceStatement
        objLookups.SetService(G_objService)
        Return objLookups
    End Function

    ''' <summary>
    ''' The ParamArray is handed on as one array, so any number of codes, or none, goes to the
    ''' lookup unchanged.
    ''' </summary>
    Private Function GET_MTFinItem(ByVal ParamArray arrFinItemNo() As String) As DataTable
        Return Lookups().GET_MTFinItem(arrFinItemNo)
    End Function

    Private Function GET_Const(ByVal lConverIdx As Integer) As DataTable
        Return Lookups().GET_Const(lConverIdx)
    End Function

    Private Function GET_MTDepartment(ByVal ParamArray arrDepartmentNo() As String) As DataTable
        Return Lookups().GET_MTDepartment(arrDepartmentNo)
    End Function

    Private Function GET_MTSection(ByVal ParamArray arrSectionNo() As String) As DataTable
        Return Lookups().GET_MTSection(arrSectionNo)
    End Function

    Private Function GET_MTEmployee(ByVal ParamArray arrEmployee() As String) As DataTable
        Return Lookups().GET_MTEmployee(arrEmployee)
    End Function

    Private Function GET_MTProfitCenter(ByVal ParamArray arrProfitCenterNo() As String) As DataTable
        Return Lookups().GET_MTProfitCenter(arrProfitCenterNo)
    End Function

    Private Function GET_MTObject(ByVal ParamArray arrObjectNo() As String) As DataTable
        Return Lookups().GET_MTObject(arrObjectNo)
    End Function

End Class

Partial Public Class FunJournaling

    ''' <summary>
    ''' 科目余额表: the account balance report, with foreign currency or in base currency only, at
    ''' the level and with the dimensions and subtotal/total rows asked. A failure is logged and
    ''' gives the report's columns with no rows.
    ''' </summary>
    Public Function GETReport_BMS(ByVal strAttSQL_Before As String, ByVal strAttSQL_Current As String, ByVal bIsForeignCurrency As Boolean,
                                  ByVal bIsVouCostCenterNo As Boolean, ByVal bIsVouObjectNo As Boolean, ByVal bIsVouDepartmentNo As Boolean,
                                  ByVal bIsVouSessionNo As Boolean, ByVal bIsVouUserNo As Boolean, ByVal bIsFinItemProjectType As Boolean,
                                  ByVal bIsSubtotal As Boolean, ByVal bIsTotal As Boolean, ByVal lSubjectLeve As Integer) As DataTable
        Try
            ' Only the currency flag chooses the builder; every other argument is passed through
            ' unchanged.
            If bIsForeignCurrency Then
                Return _GETReport_BMS_ForeignCurrency(strAttSQL_Before, strAttSQL_Current, bIsVouCostCenterNo, bIsVouObjectNo, bIsVouDepartmentNo,
                                                      bIsVouSessionNo, bIsVouUserNo, bIsFinItemProjectType, bIsSubtotal, bIsTotal, lSubjectLeve)
            End If
            Return _GETReport_BMS_NoForeignCurrency(strAttSQL_Before, strAttSQL_Current, bIsVouCostCenterNo, bIsVouObjectNo, bIsVouDepartmentNo,
                                                    bIsVouSessionNo, bIsVouUserNo, bIsFinItemProjectType, bIsSubtotal, bIsTotal, lSubjectLeve)
        Catch objException As Exception
            ' Only the exception message is logged, under the method's name, and the error is not
            ' rethrown to the caller.
            G_objService.Sys_WriteDebug("GETReport_BMS", objException.Message)
            Return _GETReport_BMS_ShowDataStructure()
        End Try
    End Function

    ''' <summary>
    ''' The source rows of the balance report: each close row that strAttSQL_Before selects (its
    ''' opening, on the side of CloseFinItemDRType) and each posted voucher line that
    ''' strAttSQL_Current selects (its movement), with the account's class and nature from
    ''' MTFinItem. Amounts are original (FeeAmount_) and base currency (Vou…Fee_); Last is the
    ''' opening plus the movement, side by side. Nothing when a query fails.
    ''' </summary>
    Private Function GETReport_BMS_DataBasic(ByVal strAttSQL_Before As String, ByVal strAttSQL_Current As String) As DataTable
        ' Close rows (BeginFlag 1) and posted voucher lines (BeginFlag 0) are read in one union
        ' all, so duplicates are kept. Close amounts are split into debit or credit by
        ' CloseFinItemDRType, and voucher original amounts by CreditDebitType. Both filters are
        ' appended after a true condition and must begin with "and".
        Dim strSql As String = "select 1 as BeginFlag, FinMonthlyCloseDetail.CloseFinItem as FinItemNo, MTFinItem.FinItemType, MTFinItem.FinItemCDType," &
            " FinMonthlyCloseDetail.CloseCurrency as CurrencyType, FinMonthlyCloseDetail.CloseCostCenter as VouCostCenterNo, FinMonthlyCloseDetail.CloseObject as VouObjectNo," &
            " FinMonthlyCloseDetail.CloseDepartment as VouDepartmentNo, FinMonthlyCloseDetail.CloseSession as VouSessionNo, FinMonthlyCloseDetail.CloseUser as VouUserNo," &
            " FinMonthlyCloseDetail.FinItemProjectType," &
            " case FinMonthlyCloseDetail.CloseFinItemDRType when 0 then FinMonthlyCloseDetail.CloseInitOrgAmt else 0 end as OrgDebit," &
            " case FinMonthlyCloseDetail.CloseFinItemDRType when 1 then FinMonthlyCloseDetail.CloseInitOrgAmt else 0 end as OrgCredit," &
            " case FinMonthlyCloseDetail.CloseFinItemDRType when 0 then FinMonthlyCloseDetail.CloseInitAmt else 0 end as LocalDebit," &
            " case FinMonthlyCloseDetail.CloseFinItemDRType when 1 then FinMonthlyCloseDetail.CloseInitAmt else 0 end as LocalCredit" &
            " from FinMonthlyCloseDetail inner join MTFinItem on MTFinItem.FinItemNo = FinMonthlyCloseDetail.CloseFinItem where 1 = 1 " & strAttSQL_Before &
            " union all select 0, FinVoucherFee.FinFeeTypeNo, MTFinItem.FinItemType, MTFinItem.FinItemCDType, FinVoucherFee.CurrencyType, FinVoucherFee.VouCostCenterNo," &
            " FinVoucherFee.VouObjectNo, FinVoucherFee.VouDepartmentNo, FinVoucherFee.VouSessionNo, FinVoucherFee.VouUserNo, FinVoucherFee.FinItemProjectType," &
            " case FinVoucherFee.CreditDebitType when 0 then FinVoucherFee.FeeAmount else 0 end, case FinVoucherFee.CreditDebitType when 1 then FinVoucherFee.FeeAmount else 0 end," &
            " FinVoucherFee.VouDebitFee, FinVoucherFee.VouCreditFee" &
            " from FinVoucherFee inner join FinVoucher on FinVoucher.VoucherID = FinVoucherFee.VoucherID inner join MTFinItem on MTFinItem.FinItemNo = FinVoucherFee.FinFeeTypeNo" &
            " where FinVoucher.VOverFlag = 1 " & strAttSQL_Current
        Dim dtSource As DataTable = G_objService.DB_ExecSelectSQLTable(strSql, False)
        ' A failed query yields Nothing rather than an empty table.
        If dtSource Is Nothing Then Return Nothing

        Dim dtBasic As New DataTable
        ' Dimension codes are typed String, class/nature/currency/project codes Integer, and the
        ' twelve amounts Decimal.
        For Each strName As String In {"FinItemNo", "VouCostCenterNo", "VouObjectNo", "VouDepartmentNo", "VouSessionNo", "VouUserNo"}
            dtBasic.Columns.Add(strName, GetType(String))
        Next
        For Each strName As String In {"FinItemType", "FinItemCDType", "CurrencyType", "FinItemProjectType"}
            dtBasic.Columns.Add(strName, GetType(Integer))
        Next
        ' Each of Before, Current and Last gets the same four amounts: original debit and credit,
        ' base debit and credit.
        For Each strPart As String In {"Before", "Current", "Last"}
            For Each strAmount As String In {"FeeAmount_Debit_", "FeeAmount_Credit_", "VouDebitFee_", "VouCreditFee_"}
                dtBasic.Columns.Add(strAmount & strPart, GetType(Decimal))
            Next
        Next
        For Each rowSource As DataRow In dtSource.Rows
            Dim rowBasic As DataRow = dtBasic.NewRow
            For Each strName As String In {"FinItemNo", "VouCostCenterNo", "VouObjectNo", "VouDepartmentNo", "VouSessionNo", "VouUserNo"}
                ' Codes are trimmed so trailing spaces do not split groups of the same code.
                rowBasic(strName) = G_objService.SB_MyTrim(rowSource(strName))
            Next
            For Each strName As String In {"FinItemType", "FinItemCDType", "CurrencyType", "FinItemProjectType"}
                rowBasic(strName) = CInt(G_objService.SB_MyVal(rowSource(strName)))
            Next
            ' The array order must match the name list in the loop below: OrgDebit, OrgCredit,
            ' LocalDebit, LocalCredit.
            Dim amounts() As Decimal = {CDec(G_objService.SB_MyVal(rowSource("OrgDebit"))), CDec(G_objService.SB_MyVal(rowSource("OrgCredit"))),
                                        CDec(G_objService.SB_MyVal(rowSource("LocalDebit"))), CDec(G_objService.SB_MyVal(rowSource("LocalCredit")))}
            ' BeginFlag decides whether the amounts count as opening (Before) or movement
            ' (Current).
            Dim strPart As String = If(G_objService.SB_MyVal(rowSource("BeginFlag")) = 1, "Before", "Current")
            Dim lIndex As Integer = 0
            For Each strAmount As String In {"FeeAmount_Debit_", "FeeAmount_Credit_", "VouDebitFee_", "VouCreditFee_"}
                rowBasic(strAmount & "Before") = 0D
                rowBasic(strAmount & "Current") = 0D
                ' The other part stays 0. A close row on the credit side with CloseInitAmt 500
                ' gives VouCreditFee_Before 500, VouCreditFee_Current 0 and VouCreditFee_Last 500.
                rowBasic(strAmount & strPart) = amounts(lIndex)
                ' Last copies the row's own amount, so summing rows by key gives opening plus
                ' movement per side.
                rowBasic(strAmount & "Last") = amounts(lIndex)
                lIndex += 1
            Next
            dtBasic.Rows.Add(rowBasic)
        Next
        Return dtBasic
    End Function

End Class
