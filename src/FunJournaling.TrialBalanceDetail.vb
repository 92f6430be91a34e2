Partial Public Class FunJournaling
    Inherits AWFMSMainBase.SvcHBill
#Region "获取流水帐"
    ''' <summary>
    ''' Builds one table of balance rows per account item and currency, then rows per item type and
    ''' currency, then one total row per currency. qqsql is appended to every WHERE clause that
    ''' reads FinMonthlyCloseDetail, and qmsql to every WHERE clause that reads FinVoucherFee joined
    ''' to finvoucher. Both are inserted verbatim, so each must start with a space and a connector
    ''' such as "and". Each may only name columns that resolve in every query it lands in, because
    ''' the per-currency queries at the end leave out MTFinItem.
    ''' </summary>
    Function getYEdetail(qqsql As String, qmsql As String) As DataTable
        ' The columns are added without a type, so they hold strings. The arithmetic and the "< 0"
        ' tests below depend on late-bound conversion of that text to numbers, and numeric results
        ' are stored back as text.
        Dim result As New DataTable
        result.Columns.Add("FinFeeTypeNo")
        result.Columns.Add("FeTypeNoName")
        result.Columns.Add("CreditDebitType")
        result.Columns.Add("CurrencyType")
        ' kmqqyb and kmqqbwb receive opening figures from CloseInitOrgAmt and CloseInitAmt. The
        ' bq* columns receive voucher sums: FeeAmount sums for the yb pair and
        ' VouDebitFee/VouCreditFee sums for the bwb pair. kmqmyb and kmqmbwb receive opening plus
        ' movement. CreditDebitType holds the side of the opening pair and CreditDebitTypes the
        ' side of the closing pair.
        result.Columns.Add("kmqqyb")
        result.Columns.Add("kmqqbwb")
        result.Columns.Add("bqjfyb")
        result.Columns.Add("bqjfbwb")
        result.Columns.Add("bqdfyb")
        result.Columns.Add("bqdfbwb")
        result.Columns.Add("CreditDebitTypes")
        result.Columns.Add("kmqmyb")
        result.Columns.Add("kmqmbwb")
        ' Subquery a sums closing-detail rows per item and currency. It splits CloseInitOrgAmt
        ' into a11 (rows with CloseFinItemDRType = 0) and a22 (any other value), and splits
        ' CloseInitAmt the same way into a33 and a44.
        Dim sql As String = "select * from (" + _
            " select CloseFinItem a1,MTFinItem.FinItemCDType CloseFinItemDRTypes,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a11,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a22,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a33,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a44,sum(CloseInitOrgAmt)a2,sum(CloseInitAmt)a3,sum(CloseFinOrgAmt)a4,sum(CloseFinAmt)a5 from FinMonthlyCloseDetail ,MTFinItem " + _
            " where CloseFinItem = FinItemNo " + qqsql
        ' Subquery b sums voucher fee lines per item and currency. borrow and loan total
        ' VouDebitFee and VouCreditFee. lastborrow and lastloan total FeeAmount for lines whose
        ' CreditDebitType is 0 and 1 respectively.
        sql = sql + " group by CloseFinItem,FinItemCDType,CloseCurrency" + _
            ")a right join (select FinFeeTypeNo b1 , MTFinItem.FinItemNameC namec,MTFinItem.FinItemCDType  CreditDebitTypes,CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,"
        ' Only lines of vouchers with VOverFlag = 1 count toward movement, here and in every later
        ' voucher subquery.
        sql = sql + "SUM(VouCreditFee) loan ,SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee  ,MTFinItem,finvoucher " + _
            " where FinFeeTypeNo = FinItemNo  and finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 " + qmsql
        sql = sql + " group by FinFeeTypeNo,CurrencyType,FinItemCDType,MTFinItem.FinItemNameC)b on a.a1=b.b1 and a.CloseCurrency=b.CurrencyType "
        ' The right join keeps every item/currency pair with voucher lines, and the "a.a1 is not
        ' null" filter keeps those that also have closing detail. The next two passes take the
        ' voucher-only pairs and the closing-only pairs. Together the three passes cover both
        ' sources the way a full outer join on item and currency would.
        Dim dt1 As DataTable = Me.G_objService.DB_ExecSelectSQLTable(sql + "  where a.a1 is not null", False)
        If dt1 IsNot Nothing Then
            If dt1.Rows.Count > 0 Then
                For i As Integer = 0 To dt1.Rows.Count - 1
                    Dim dr As DataRow
                    dr = result.NewRow()
                    dr("FinFeeTypeNo") = dt1.Rows(i)("b1").ToString
                    dr("FeTypeNoName") = dt1.Rows(i)("namec").ToString
                    ' Both direction columns start from the item's own direction code as mapped by
                    ' getcdt. They only diverge when one of the sign flips below swaps one of
                    ' them.
                    dr("CreditDebitType") = getcdt(dt1.Rows(i)("CreditDebitTypes").ToString)
                    dr("CreditDebitTypes") = getcdt(dt1.Rows(i)("CreditDebitTypes").ToString)
                    dr("CurrencyType") = GetCurr(dt1.Rows(i)("CurrencyType").ToString)
                    ' For an item whose mapped side is 借, the opening is a11 − a22 and a33 − a44;
                    ' otherwise each subtraction is reversed, so the figure is measured toward the
                    ' item's own side. Both operands are strings, converted by late binding; for
                    ' example "300" − "120" gives 180.
                    If dr("CreditDebitType") = "借" Then
                        dr("kmqqyb") = dt1.Rows(i)("a11").ToString - dt1.Rows(i)("a22").ToString
                        dr("kmqqbwb") = dt1.Rows(i)("a33").ToString - dt1.Rows(i)("a44").ToString
                    Else
                        dr("kmqqyb") = dt1.Rows(i)("a22").ToString - dt1.Rows(i)("a11").ToString
                        dr("kmqqbwb") = dt1.Rows(i)("a44").ToString - dt1.Rows(i)("a33").ToString
                    End If
                    ' A negative local-currency opening is shown as a positive amount on the other
                    ' side. For example, a 借 item with a33 = 100 and a44 = 250 gives kmqqbwb =
                    ' −150, which becomes 150 with CreditDebitType 贷. Only the local figure is
                    ' tested, and kmqqyb is negated together with it whatever its own sign.
                    If dr("kmqqbwb") < 0 Then
                        dr("kmqqyb") = 0 - dr("kmqqyb")
                        dr("kmqqbwb") = 0 - dr("kmqqbwb")
                        If dr("CreditDebitType") = "借" Then
                            dr("CreditDebitType") = "贷"
                        Else
                            dr("CreditDebitType") = "借"
                        End If
                    End If
                    dr("bqjfyb") = dt1.Rows(i)("lastborrow").ToString
                    dr("bqjfbwb") = dt1.Rows(i)("borrow").ToString
                    dr("bqdfyb") = dt1.Rows(i)("lastloan").ToString
                    dr("bqdfbwb") = dt1.Rows(i)("loan").ToString
                    ' The closing side is recomputed from the raw getcdt result rather than read
                    ' from CreditDebitType. That way a flip of the opening side above does not
                    ' change how the closing balance is derived.
                    If getcdt(dt1.Rows(i)("CreditDebitTypes").ToString) = "借" Then
                        ' The closing balance is the raw opening difference plus own-side movement
                        ' minus other-side movement. Continuing the example: a33 − a44 = −150 with
                        ' borrow 80 and loan 20 gives kmqmbwb = −90, which the check below reports
                        ' as 90 on the 贷 side.
                        dr("kmqmyb") = Val(dt1.Rows(i)("a11").ToString - dt1.Rows(i)("a22").ToString) + _
                            Val(dt1.Rows(i)("lastborrow").ToString) - Val(dt1.Rows(i)("lastloan").ToString)
                        dr("kmqmbwb") = Val(dt1.Rows(i)("a33").ToString - dt1.Rows(i)("a44").ToString) + _
                            Val(dt1.Rows(i)("borrow").ToString) - Val(dt1.Rows(i)("loan").ToString)
                        ' Only the local closing figure decides this flip. CreditDebitTypes then
                        ' takes the side opposite the item's own.
                        If dr("kmqmbwb") < 0 Then
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")
                            dr("CreditDebitTypes") = "贷"
                        End If
                    Else
                        dr("kmqmyb") = Val(dt1.Rows(i)("a22").ToString - dt1.Rows(i)("a11").ToString) + _
                            Val(dt1.Rows(i)("lastloan").ToString) - Val(dt1.Rows(i)("lastborrow").ToString)
                        dr("kmqmbwb") = Val(dt1.Rows(i)("a44").ToString - dt1.Rows(i)("a33").ToString) + _
                            Val(dt1.Rows(i)("loan").ToString) - Val(dt1.Rows(i)("borrow").ToString)
                        If dr("kmqmbwb") < 0 Then
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")
                            dr("CreditDebitTypes") = "借"
                        End If
                    End If
                    result.Rows.Add(dr)
                Next
            End If
        End If

        ' Rebuilt for the voucher-only pass. The a subquery needs no split buckets here because
        ' every row this pass keeps has a null a side.
        sql = "select * from (" + _
            " select CloseFinItem a1,MTFinItem.FinItemCDType CloseFinItemDRTypes,CloseCurrency,sum(CloseInitOrgAmt)a2,sum(CloseInitAmt)a3,sum(CloseFinOrgAmt)a4,sum(CloseFinAmt)a5 from FinMonthlyCloseDetail ,MTFinItem " + _
            " where CloseFinItem = FinItemNo " + qqsql
        sql = sql + " group by CloseFinItem,FinItemCDType,CloseCurrency" + _
            ")a right join (select FinFeeTypeNo b1 , MTFinItem.FinItemNameC namec,MTFinItem.FinItemCDType  CreditDebitTypes,CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,"
        sql = sql + " SUM(VouCreditFee) loan ,SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee  ,MTFinItem,finvoucher " + _
            " where FinFeeTypeNo = FinItemNo  and finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 " + qmsql
        sql = sql + " group by FinFeeTypeNo,CurrencyType,FinItemCDType,MTFinItem.FinItemNameC)b on a.a1=b.b1 and a.CloseCurrency=b.CurrencyType "
        ' Keeps pairs that have voucher lines but no closing detail. The opening pair is zero and
        ' the closing balance is movement alone.
        dt1 = Me.G_objService.DB_ExecSelectSQLTable(sql + "  where a.a1 is null", False)
        If dt1 IsNot Nothing Then
            If dt1.Rows.Count > 0 Then
                For i As Integer = 0 To dt1.Rows.Count - 1
                    Dim dr As DataRow
                    dr = result.NewRow()
                    dr("FinFeeTypeNo") = dt1.Rows(i)("b1").ToString
                    dr("FeTypeNoName") = dt1.Rows(i)("namec").ToString
                    dr("CreditDebitType") = getcdt(dt1.Rows(i)("CreditDebitTypes").ToString)
                    dr("CreditDebitTypes") = getcdt(dt1.Rows(i)("CreditDebitTypes").ToString)
                    dr("CurrencyType") = GetCurr(dt1.Rows(i)("CurrencyType").ToString)
                    dr("kmqqyb") = 0
                    dr("kmqqbwb") = 0
                    dr("bqjfyb") = dt1.Rows(i)("lastborrow").ToString
                    dr("bqjfbwb") = dt1.Rows(i)("borrow").ToString
                    dr("bqdfyb") = dt1.Rows(i)("lastloan").ToString
                    dr("bqdfbwb") = dt1.Rows(i)("loan").ToString
                    ' On the 借 side closing is borrow − loan; otherwise loan − borrow. For
                    ' example, a 贷 item with loan 30 and borrow 50 gives −20, stored as 20 with
                    ' CreditDebitTypes 借.
                    If getcdt(dt1.Rows(i)("CreditDebitTypes").ToString) = "借" Then
                        dr("kmqmyb") = Val(dt1.Rows(i)("lastborrow").ToString) - Val(dt1.Rows(i)("lastloan").ToString)
                        dr("kmqmbwb") = Val(dt1.Rows(i)("borrow").ToString) - Val(dt1.Rows(i)("loan").ToString)
                        If dr("kmqmbwb") < 0 Then
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")
                            dr("CreditDebitTypes") = "贷"
                        End If
                    Else
                        dr("kmqmyb") = Val(dt1.Rows(i)("lastloan").ToString) - Val(dt1.Rows(i)("lastborrow").ToString)
                        dr("kmqmbwb") = Val(dt1.Rows(i)("loan").ToString) - Val(dt1.Rows(i)("borrow").ToString)
                        If dr("kmqmbwb") < 0 Then
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")
                            dr("CreditDebitTypes") = "借"
                        End If
                    End If
                    result.Rows.Add(dr)
                Next
            End If
        End If


        ' In this text the item name comes from subquery a, because b, which supplies it in the
        ' first two passes, is null for every row this pass keeps.
        sql = "select * from (" + _
            " select CloseFinItem a1, MTFinItem.FinItemNameC namec,MTFinItem.FinItemCDType CloseFinItemDRTypes,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a11,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a22,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a33,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a44 ,sum(CloseInitOrgAmt)a2,sum(CloseInitAmt)a3,sum(CloseFinOrgAmt)a4,sum(CloseFinAmt)a5 from FinMonthlyCloseDetail,MTFinItem " + _
            " where CloseFinItem = FinItemNo" + qqsql
        sql = sql + " group by CloseFinItem,FinItemCDType,CloseCurrency,MTFinItem.FinItemNameC)a left join (select FinFeeTypeNo b1,MTFinItem.FinItemCDType  CreditDebitTypes,CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,"
        sql = sql + " SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee   ,MTFinItem,finvoucher " + _
            " where FinFeeTypeNo = FinItemNo  and finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 " + qmsql
        sql = sql + " group by FinFeeTypeNo,CurrencyType,FinItemCDType)b on a.a1=b.b1 and a.CloseCurrency=b.CurrencyType "
        ' The left join keeps every pair with closing detail, and the filter keeps those with no
        ' voucher lines. All four movement columns are zero and closing equals opening.
        dt1 = Me.G_objService.DB_ExecSelectSQLTable(sql + "  where b.b1 is null", False)
        If dt1 IsNot Nothing Then
            If dt1.Rows.Count > 0 Then
                For i As Integer = 0 To dt1.Rows.Count - 1
                    Dim dr As DataRow
                    dr = result.NewRow()
                    ' Item number, direction and currency are read from the a-side columns, since
                    ' all b columns are null here.
                    dr("FinFeeTypeNo") = dt1.Rows(i)("a1").ToString
                    dr("FeTypeNoName") = dt1.Rows(i)("namec").ToString
                    dr("CreditDebitType") = getcdt(dt1.Rows(i)("CloseFinItemDRTypes").ToString)
                    dr("CreditDebitTypes") = getcdt(dt1.Rows(i)("CloseFinItemDRTypes").ToString)
                    dr("CurrencyType") = GetCurr(dt1.Rows(i)("CloseCurrency").ToString)
                    ' The closing pair is filled with the same differences as the opening pair,
                    ' because there is no movement to add.
                    If dr("CreditDebitType") = "借" Then
                        dr("kmqqyb") = dt1.Rows(i)("a11").ToString - dt1.Rows(i)("a22").ToString
                        dr("kmqqbwb") = dt1.Rows(i)("a33").ToString - dt1.Rows(i)("a44").ToString
                        dr("kmqmyb") = dt1.Rows(i)("a11").ToString - dt1.Rows(i)("a22").ToString
                        dr("kmqmbwb") = dt1.Rows(i)("a33").ToString - dt1.Rows(i)("a44").ToString
                    Else
                        dr("kmqqyb") = dt1.Rows(i)("a22").ToString - dt1.Rows(i)("a11").ToString
                        dr("kmqqbwb") = dt1.Rows(i)("a44").ToString - dt1.Rows(i)("a33").ToString
                        dr("kmqmyb") = dt1.Rows(i)("a22").ToString - dt1.Rows(i)("a11").ToString
                        dr("kmqmbwb") = dt1.Rows(i)("a44").ToString - dt1.Rows(i)("a33").ToString
                    End If
                    dr("bqjfyb") = 0
                    dr("bqjfbwb") = 0
                    dr("bqdfyb") = 0
                    dr("bqdfbwb") = 0
                    ' One test on the local opening figure flips all four amounts and both
                    ' direction columns together. This keeps closing identical to opening; for
                    ' example, a 贷 item with a44 − a33 = −40 becomes 40 on the 借 side in both
                    ' pairs.
                    If dr("kmqqbwb") < 0 Then
                        dr("kmqqyb") = 0 - dr("kmqqyb")
                        dr("kmqqbwb") = 0 - dr("kmqqbwb")
                        dr("kmqmyb") = 0 - dr("kmqmyb")
                        dr("kmqmbwb") = 0 - dr("kmqmbwb")
                        If dr("CreditDebitTypes") = "借" Then
                            dr("CreditDebitTypes") = "贷"
                            dr("CreditDebitType") = "贷"
                        Else
                            dr("CreditDebitTypes") = "借"
                            dr("CreditDebitType") = "借"
                        End If
                    End If
                    result.Rows.Add(dr)
                Next
            End If
        End If

        ' The item-type passes repeat the three-way split, grouped by FinItemType and currency. A
        ' CASE labels each row: FinItemType 0 to 3 give 1999999 to 4999999, and any other type
        ' gives 5999999. That label goes into FinFeeTypeNo, so these rows are sorted together with
        ' item numbers.
        sql = "select (case b.FinItemType when 0 then 1999999 when 1 then 2999999  when 2 then 3999999  when 3 then 4999999 else 5999999 end) typeNo,* from (select FinItemType,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a2,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a3,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a4   from FinMonthlyCloseDetail,MTFinItem " + _
            "where CloseFinItem =FinItemNo  " + qqsql
        sql = sql + "group by FinItemType,CloseCurrency)a right join (select FinItemType,CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,"
        sql = sql + " SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee ,MTFinItem ,finvoucher" + _
            " where FinFeeTypeNo = FinItemNo  and finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 " + qmsql
        sql = sql + " group by FinItemType,CurrencyType)b on a.FinItemType=b.FinItemType  and a.CloseCurrency=b.CurrencyType"
        ' Keeps types that have both closing detail and voucher lines in the same currency.
        dt1 = Me.G_objService.DB_ExecSelectSQLTable(sql + "  where a.FinItemType is not null", False)
        If dt1 IsNot Nothing Then
            If dt1.Rows.Count > 0 Then
                For i As Integer = 0 To dt1.Rows.Count - 1
                    Dim dr As DataRow
                    dr = result.NewRow()
                    ' Type rows carry no name and no direction, so both direction columns are left
                    ' as empty strings.
                    dr("FinFeeTypeNo") = dt1.Rows(i)("typeNo").ToString
                    dr("FeTypeNoName") = ""
                    dr("CreditDebitType") = ""
                    dr("CreditDebitTypes") = ""
                    dr("CurrencyType") = GetCurr(dt1.Rows(i)("CurrencyType").ToString)
                    ' The opening is always a1 − a2 and a3 − a4, whatever sides the individual
                    ' items of the type have.
                    dr("kmqqyb") = Val(dt1.Rows(i)("a1").ToString - dt1.Rows(i)("a2").ToString)
                    dr("kmqqbwb") = Val(dt1.Rows(i)("a3").ToString - dt1.Rows(i)("a4").ToString)
                    ' Here the opening pair flips on the original-currency figure kmqqyb, while
                    ' the closing pair below flips on the local figure kmqmbwb. Neither flip
                    ' changes a direction column.
                    If dr("kmqqyb") < 0 Then
                        dr("kmqqyb") = 0 - dr("kmqqyb")
                        dr("kmqqbwb") = 0 - dr("kmqqbwb")
                    End If
                    dr("bqjfyb") = dt1.Rows(i)("lastborrow").ToString
                    dr("bqjfbwb") = dt1.Rows(i)("borrow").ToString
                    dr("bqdfyb") = dt1.Rows(i)("lastloan").ToString
                    dr("bqdfbwb") = dt1.Rows(i)("loan").ToString
                    ' Closing is a1 − a2 + lastborrow − lastloan in original currency and a3 − a4
                    ' + borrow − loan in local currency. For example, a3 − a4 = 500 with borrow
                    ' 100 and loan 700 gives −100, stored as 100.
                    dr("kmqmyb") = Val(dt1.Rows(i)("a1").ToString - dt1.Rows(i)("a2").ToString) + _
                        Val(dt1.Rows(i)("lastborrow").ToString) - Val(dt1.Rows(i)("lastloan").ToString)
                    dr("kmqmbwb") = Val(dt1.Rows(i)("a3").ToString - dt1.Rows(i)("a4").ToString) + _
                        Val(dt1.Rows(i)("borrow").ToString) - Val(dt1.Rows(i)("loan").ToString)
                    If dr("kmqmbwb") < 0 Then
                        dr("kmqmyb") = 0 - dr("kmqmyb")
                        dr("kmqmbwb") = 0 - dr("kmqmbwb")
                    End If
                    result.Rows.Add(dr)
                Next
            End If
        End If

        ' Reuses the same right-join text for types with voucher lines but no closing detail. The
        ' CASE label still resolves because it reads b.FinItemType, which the right join always
        ' fills.
        dt1 = Me.G_objService.DB_ExecSelectSQLTable(sql + "  where a.FinItemType is  null", False)
        If dt1 IsNot Nothing Then
            If dt1.Rows.Count > 0 Then
                For i As Integer = 0 To dt1.Rows.Count - 1
                    Dim dr As DataRow
                    dr = result.NewRow()
                    dr("FinFeeTypeNo") = dt1.Rows(i)("typeNo").ToString
                    dr("FeTypeNoName") = ""
                    dr("CreditDebitType") = ""
                    dr("CreditDebitTypes") = ""
                    dr("CurrencyType") = GetCurr(dt1.Rows(i)("CurrencyType").ToString)
                    ' With no closing detail the opening pair is zero, and closing is movement
                    ' alone.
                    dr("kmqqyb") = 0
                    dr("kmqqbwb") = 0
                    dr("bqjfyb") = dt1.Rows(i)("lastborrow").ToString
                    dr("bqjfbwb") = dt1.Rows(i)("borrow").ToString
                    dr("bqdfyb") = dt1.Rows(i)("lastloan").ToString
                    dr("bqdfbwb") = dt1.Rows(i)("loan").ToString
                    dr("kmqmyb") = Val(dt1.Rows(i)("lastborrow").ToString) - Val(dt1.Rows(i)("lastloan").ToString)
                    dr("kmqmbwb") = Val(dt1.Rows(i)("borrow").ToString) - Val(dt1.Rows(i)("loan").ToString)
                    If dr("kmqmbwb") < 0 Then
                        dr("kmqmyb") = 0 - dr("kmqmyb")
                        dr("kmqmbwb") = 0 - dr("kmqmbwb")
                    End If
                    result.Rows.Add(dr)
                Next
            End If
        End If

        ' This left-join text reads a.FinItemType in its CASE because b is null for every row the
        ' filter keeps. The labels are quoted strings here, but after ToString they give the same
        ' text as the numeric labels above.
        sql = "select (case a.FinItemType when 0 then '1999999' when 1 then '2999999'  when 2 then '3999999'  when 3 then '4999999' else '5999999' end) typeNo,* from (select FinItemType,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a2,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a3,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a4   from FinMonthlyCloseDetail,MTFinItem " + _
            "where CloseFinItem =FinItemNo  " + qqsql
        sql = sql + "group by FinItemType,CloseCurrency)a left join (select FinItemType,CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,"
        sql = sql + " SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee,MTFinItem  ,finvoucher" + _
            " where FinFeeTypeNo = FinItemNo  and finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 " + qmsql
        sql = sql + " group by FinItemType,CurrencyType)b on a.FinItemType=b.FinItemType  and a.CloseCurrency=b.CurrencyType"
        ' Keeps types that have closing detail but no voucher lines in that currency. Movement is
        ' zero and the closing pair copies the opening pair.
        dt1 = Me.G_objService.DB_ExecSelectSQLTable(sql + "    where b.FinItemType is  null", False)
        If dt1 IsNot Nothing Then
            If dt1.Rows.Count > 0 Then
                For i As Integer = 0 To dt1.Rows.Count - 1
                    Dim dr As DataRow
                    dr = result.NewRow()
                    dr("FinFeeTypeNo") = dt1.Rows(i)("typeNo").ToString
                    dr("FeTypeNoName") = ""
                    dr("CreditDebitType") = ""
                    dr("CreditDebitTypes") = ""
                    dr("CurrencyType") = GetCurr(dt1.Rows(i)("CloseCurrency").ToString)
                    dr("kmqqyb") = Val(dt1.Rows(i)("a1").ToString - dt1.Rows(i)("a2").ToString)
                    dr("kmqqbwb") = Val(dt1.Rows(i)("a3").ToString - dt1.Rows(i)("a4").ToString)
                    dr("bqjfyb") = 0
                    dr("bqjfbwb") = 0
                    dr("bqdfyb") = 0
                    dr("bqdfbwb") = 0
                    dr("kmqmyb") = Val(dt1.Rows(i)("a1").ToString - dt1.Rows(i)("a2").ToString)
                    dr("kmqmbwb") = Val(dt1.Rows(i)("a3").ToString - dt1.Rows(i)("a4").ToString)
                    ' One test on the local opening figure flips all four amounts together, so
                    ' opening and closing stay equal.
                    If dr("kmqqbwb") < 0 Then
                        dr("kmqqyb") = 0 - dr("kmqqyb")
                        dr("kmqqbwb") = 0 - dr("kmqqbwb")
                        dr("kmqmyb") = 0 - dr("kmqmyb")
                        dr("kmqmbwb") = 0 - dr("kmqmbwb")
                    End If
                    result.Rows.Add(dr)
                Next
            End If
        End If

        ' Sorts item rows and type rows together by FinFeeTypeNo as passed through SB_MyTrim. This
        ' interleaves the type labels with the item numbers.
        Dim dergo As EnumerableRowCollection(Of DataRow) = From a As DataRow In result Order By G_objService.SB_MyTrim(a.Field(Of String)("FinFeeTypeNo"))
        ' Clone copies only the schema, so dt2 starts empty. The sorted rows are copied in as
        ' value arrays through ItemArray, and anything added to dt2 afterwards comes after them.
        Dim dt2 As DataTable = result.Clone
        dergo.ToList.ForEach(Sub(dr)
                                 dt2.Rows.Add(dr.ItemArray)
                             End Sub)
        ' Per-currency totals are added only when at least one item or type row exists.
        If dt2.Rows.Count > 0 Then
            ' The totals query reads FinMonthlyCloseDetail alone and groups only by currency. It
            ' then uses the same three-way split as the earlier passes: both sources, vouchers
            ' only, and closing detail only.
            sql = "select  * from  ( select CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a2,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a3,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a4  from FinMonthlyCloseDetail where 1=1 " + qqsql
            sql = sql + " group by CloseCurrency)a right join (select CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,"
            sql = sql + "SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee ,finvoucher where  finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 " + qmsql
            sql = sql + " group by CurrencyType)b on a.CloseCurrency=b.CurrencyType "
            Dim dt11 As DataTable = Me.G_objService.DB_ExecSelectSQLTable(sql + "  where   a.CloseCurrency is not null", False)
            If dt11 IsNot Nothing Then
                If dt11.Rows.Count > 0 Then
                    For i As Integer = 0 To dt11.Rows.Count - 1
                        Dim dr As DataRow
                        dr = dt2.NewRow()
                        ' Total rows are keyed by GetCurr's currency text followed by 合计. They
                        ' have no name or direction and come after all sorted rows.
                        dr("FinFeeTypeNo") = GetCurr(dt11.Rows(i)("CurrencyType").ToString) + "合计"
                        dr("FeTypeNoName") = ""
                        dr("CreditDebitType") = ""
                        dr("CreditDebitTypes") = ""
                        dr("CurrencyType") = GetCurr(dt11.Rows(i)("CurrencyType").ToString)
                        ' Unlike item and type rows, totals are formatted with two decimals; for
                        ' example, a1 − a2 = 1234.5 is stored as "1234.50".
                        dr("kmqqyb") = Format(Val(dt11.Rows(i)("a1").ToString - dt11.Rows(i)("a2").ToString), "0.00")
                        dr("kmqqbwb") = Format(Val(dt11.Rows(i)("a3").ToString - dt11.Rows(i)("a4").ToString), "0.00")
                        ' As in the first type pass, the opening pair flips on the
                        ' original-currency figure and the closing pair on the local figure.
                        ' Negating drops the formatting: "-150.00" is stored back as "150".
                        If dr("kmqqyb") < 0 Then
                            dr("kmqqyb") = 0 - dr("kmqqyb")
                            dr("kmqqbwb") = 0 - dr("kmqqbwb")
                        End If
                        dr("bqjfyb") = Format(Val(dt11.Rows(i)("lastborrow").ToString), "0.00")
                        dr("bqjfbwb") = Format(Val(dt11.Rows(i)("borrow").ToString), "0.00")
                        dr("bqdfyb") = Format(Val(dt11.Rows(i)("lastloan").ToString), "0.00")
                        dr("bqdfbwb") = Format(Val(dt11.Rows(i)("loan").ToString), "0.00")
                        dr("kmqmyb") = Format(Val(dt11.Rows(i)("a1").ToString - dt11.Rows(i)("a2").ToString) + _
                             Val(dt11.Rows(i)("lastborrow").ToString) - Val(dt11.Rows(i)("lastloan").ToString), "0.00")
                        dr("kmqmbwb") = Format(Val(dt11.Rows(i)("a3").ToString - dt11.Rows(i)("a4").ToString) + _
                       Val(dt11.Rows(i)("borrow").ToString) - Val(dt11.Rows(i)("loan").ToString), "0.00")
                        If dr("kmqmbwb") < 0 Then
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")
                        End If
                        dt2.Rows.Add(dr)
                    Next
                End If
            End If

            ' Currencies with voucher lines but no closing detail get "0.00" openings, and their
            ' closing is movement alone.
            dt11 = Me.G_objService.DB_ExecSelectSQLTable(sql + "  where a.CloseCurrency is  null", False)
            If dt11 IsNot Nothing Then
                If dt11.Rows.Count > 0 Then
                    For i As Integer = 0 To dt11.Rows.Count - 1
                        Dim dr As DataRow
                        dr = dt2.NewRow()
                        dr("FinFeeTypeNo") = GetCurr(dt11.Rows(i)("CurrencyType").ToString) + "合计"
                        dr("FeTypeNoName") = ""
                        dr("CreditDebitType") = ""
                        dr("CreditDebitTypes") = ""
                        dr("CurrencyType") = GetCurr(dt11.Rows(i)("CurrencyType").ToString)
                        dr("kmqqyb") = Format(0, "0.00")
                        dr("kmqqbwb") = Format(0, "0.00")
                        dr("bqjfyb") = Format(Val(dt11.Rows(i)("lastborrow").ToString), "0.00")
                        dr("bqjfbwb") = Format(Val(dt11.Rows(i)("borrow").ToString), "0.00")
                        dr("bqdfyb") = Format(Val(dt11.Rows(i)("lastloan").ToString), "0.00")
                        dr("bqdfbwb") = Format(Val(dt11.Rows(i)("loan").ToString), "0.00")
                        dr("kmqmyb") = Format(Val(dt11.Rows(i)("lastborrow").ToString) - Val(dt11.Rows(i)("lastloan").ToString), "0.00")
                        dr("kmqmbwb") = Format(Val(dt11.Rows(i)("borrow").ToString) - Val(dt11.Rows(i)("loan").ToString), "0.00")
                        If dr("kmqmbwb") < 0 Then
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")
                        End If
                        dt2.Rows.Add(dr)
                    Next
                End If
            End If


            ' Left-join text for currencies that appear in closing detail but have no voucher
            ' lines under qmsql.
            sql = "select  * from  ( select CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a2,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a3,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a4  from FinMonthlyCloseDetail where 1=1 " + qqsql
            sql = sql + " group by CloseCurrency)a left join (select CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,"
            sql = sql + " SUM(VouCreditFee) loan ,SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee,finvoucher where finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 " + qmsql
            sql = sql + " group by CurrencyType)b on a.CloseCurrency=b.CurrencyType "
            ' Movement columns are "0.00" here and the closing pair repeats the opening pair.
            dt11 = Me.G_objService.DB_ExecSelectSQLTable(sql + "    where  b.CurrencyType is  null", False)
            If dt11 IsNot Nothing Then
                If dt11.Rows.Count > 0 Then
                    For i As Integer = 0 To dt11.Rows.Count - 1
                        Dim dr As DataRow
                        dr = dt2.NewRow()
                        dr("FinFeeTypeNo") = GetCurr(dt11.Rows(i)("CloseCurrency").ToString) + "合计"
                        dr("FeTypeNoName") = ""
                        dr("CreditDebitType") = ""
                        dr("CreditDebitTypes") = ""
                        dr("CurrencyType") = GetCurr(dt11.Rows(i)("CloseCurrency").ToString)
                        dr("kmqqyb") = Format(Val(dt11.Rows(i)("a1").ToString - dt11.Rows(i)("a2").ToString), "0.00")
                        dr("kmqqbwb") = Format(Val(dt11.Rows(i)("a3").ToString - dt11.Rows(i)("a4").ToString), "0.00")
                        dr("bqjfyb") = Format(0, "0.00")
                        dr("bqjfbwb") = Format(0, "0.00")
                        dr("bqdfyb") = Format(0, "0.00")
                        dr("bqdfbwb") = Format(0, "0.00")
                        dr("kmqmyb") = Format(Val(dt11.Rows(i)("a1").ToString - dt11.Rows(i)("a2").ToString), "0.00")
                        dr("kmqmbwb") = Format(Val(dt11.Rows(i)("a3").ToString - dt11.Rows(i)("a4").ToString), "0.00")
                        ' One test on the local opening figure flips all four amounts so that
                        ' opening and closing stay equal.
                        If dr("kmqqbwb") < 0 Then
                            dr("kmqqyb") = 0 - dr("kmqqyb")
                            dr("kmqqbwb") = 0 - dr("kmqqbwb")
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")
                        End If
                        dt2.Rows.Add(dr)
                    Next
                End If
            End If
        End If
        ' Returns the sorted item and type rows followed by the currency totals. If no item or
        ' type rows were found, the result is an empty table with the thirteen columns.
        Return dt2
    End Function
#End Region
End Class
