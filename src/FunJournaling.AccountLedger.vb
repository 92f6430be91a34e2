Imports AWFMSMainBase

Partial Public Class FunJournaling
    Inherits SvcHBill

    ''' <summary>
    ''' 获取科目余额
    ''' </summary>
    Function getKMYE(ATTSQL As String, strattsql As String) As DataTable
        ' The result is built in three passes over two voucher queries. The first pass writes one
        ' row per voucher line with a running balance. The second writes a monthly opening row
        ' ("-0") and a month-total row ("-32"). The third writes a monthly cumulative row ("-33").
        ' All rows are sorted together at the end and passed one by one to getAcctb, which fills
        ' Acctb. strattsql is appended to the voucher WHERE clauses and ATTSQL to the
        ' FinMonthlyCloseDetail WHERE clause, so each must be empty or a condition fragment that
        ' can follow an existing condition.
        Dim sql As String
        ' Only vouchers with VOverFlag=1 are read. Each result row is one combination of voucher,
        ' item, currency, note, rate and dimension fields. jfybje and dfybje sum FeeAmount split
        ' by CreditDebitType 0 and 1, while jfje and dfje sum VouDebitFee and VouCreditFee.
        sql = "select finvoucherfee.FinFeeTypeNo, FinVoucher.VoucherID,FinVoucher.VoucherDate,FinVoucher.VoucherCode,FeeNote,CurrencyType,VouExchRate,"
        sql = sql + "SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) jfybje,"
        sql = sql + "SUM(VouDebitFee) jfje,"
        sql = sql + "SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) dfybje,"
        sql = sql + "SUM(VouCreditFee) dfje,"
        sql = sql + "FinItemCDType,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC,VouSessionNo,VouDepartmentNo,VouObjectNo,VouCostCenterNo,VouUserNo,FinFeeTypeNo,FinItemProjectType from FinVoucherFee "
        sql = sql + ",FinVoucher,MTFinItem,MTPROFITCENTER AS VOUCOSTCENTERNO,MTOBJECT AS VOUOBJECTNO,MTDEPARTMENT AS VOUDEPARTMENTNO,MTSECTION AS VOUSESSIONNO,MTEMPLOYEE AS VOUUSERNO where finvoucherfee.VoucherID =FinVoucher.VoucherID and MTFinItem.FinItemNo=FinVoucherFee.FinFeeTypeNo "
        ' The *= joins to the five lookup tables keep fee lines whose dimension codes have no
        ' match, and those name columns come back empty.
        sql = sql + "and FINVOUCHERFEE.VOUCOSTCENTERNO *= VOUCOSTCENTERNO.PROFITCENTERNO AND FINVOUCHERFEE.VOUOBJECTNO *= VOUOBJECTNO.OBJECTNO AND FINVOUCHERFEE.VOUDEPARTMENTNO *= VOUDEPARTMENTNO.DEPARTMENTNO AND FINVOUCHERFEE.VOUSESSIONNO *= VOUSESSIONNO.SECTIONNO AND FINVOUCHERFEE.VOUUSERNO *= VOUUSERNO.EMPLOYEENO  and finvoucher.VOverFlag=1  " & strattsql

        ' The running balance below depends on this ORDER BY. Rows of one item and currency must
        ' be adjacent and in date order, or the carry-over from the previous row mixes groups or
        ' skips dates.
        sql = sql + " group by finVoucher.VoucherDate,FinVoucher.VoucherCode,FeeNote,CurrencyType,VouExchRate,FinItemCDType,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC ,VouSessionNo,VouDepartmentNo,VouObjectNo,VouCostCenterNo,VouUserNo,FinFeeTypeNo,FinVoucher.VoucherID,FinItemProjectType order by FinFeeTypeNo,CurrencyType,finVoucher.VoucherDate,Vouchercode"
        Dim dtTemp As DataTable = G_objService.DB_ExecSelectSQLTable(sql, False)
        ' Closing-detail rows are filtered only by ATTSQL here. They are matched to each detail
        ' row in memory by item and currency.
        Dim sqlclose As String = "select *  from FinMonthlyCloseDetail where  1=1 " & ATTSQL
        Dim closeTemp As DataTable = G_objService.DB_ExecSelectSQLTable(sqlclose, False)

        ' Every column is added without a type, so it holds strings. Amounts are stored as text
        ' formatted to two decimals, and the later "< 0" checks and negations on them rely on
        ' late-bound conversion back to numbers.
        Dim result As New DataTable
        result.Columns.Add("VoucherDate")
        result.Columns.Add("FinFeeTypeNo")
        result.Columns.Add("VoucherCode")
        result.Columns.Add("FeeNote")
        result.Columns.Add("VouExchRate")
        result.Columns.Add("CurrencyType")

        result.Columns.Add("jfybje")
        result.Columns.Add("jfje")
        result.Columns.Add("dfybje")
        result.Columns.Add("dfje")
        result.Columns.Add("FinItemCDType")

        result.Columns.Add("yeybje")
        result.Columns.Add("yeje")
        result.Columns.Add("OtherSubjects")
        result.Columns.Add("PROFITCENTERNAMEC")
        result.Columns.Add("OBJECTNAMEC")
        result.Columns.Add("DEPARTMENTNAMEC")
        result.Columns.Add("SECTIONNAMEC")
        result.Columns.Add("EMPLOYEENAMEC")
        result.Columns.Add("FinItemProjectType")
        ' These are running balances carried across consecutive dtTemp rows: lndbjf from the
        ' jfybje/dfybje pair, lndbje from the jfje/dfje pair. They restart whenever the item or
        ' currency differs from the previous row.
        Dim lndbjf As Decimal = 0
        Dim lndbje As Decimal = 0

        For Row As Integer = 0 To dtTemp.Rows.Count - 1
            ' dv is used only to collect this row's OtherSubjects text through getOtherSubjects.
            Dim dv As New QueryAccountBalance
            ' This finds every closing-detail row whose item and currency equal this row's,
            ' compared through SB_MyTrim. The LINQ query is deferred, so each Count and Sum below
            ' evaluates it again.
            Dim drs = closeTemp.AsEnumerable.Where(Function(ss As DataRow) _
               G_objService.SB_MyTrim(ss("CloseFinItem").ToString) = G_objService.SB_MyTrim(dtTemp.Rows(Row)("FinFeeTypeNo").ToString) _
               And G_objService.SB_MyTrim(ss("CloseCurrency").ToString) = G_objService.SB_MyTrim(dtTemp.Rows(Row)("CurrencyType").ToString) _
               ).Select(Function(q) q)

            ' This runs one extra query per detail row, returning every fee line of the same
            ' voucher with its item name. The lines whose item differs from this row's item are
            ' passed to dv.getOtherSubjects one at a time.
            sql = " select finvoucherFee.FinFeeTypeNo FinFeeTypeN,MTFinItem.FinItemNameC  FeeTypeNam from finvoucherFee,MTFinItem,FinVoucher where finvoucher.voucherid =finvoucherfee.voucherID and  MTFinItem.FinItemNo=FinVoucherFee.FinFeeTypeNo  and finvoucher.voucherID='" & G_objService.SB_MyVal(dtTemp.Rows(Row)("VoucherID").ToString) & "'"
            Dim dr As DataTable
            dr = G_objService.DB_ExecSelectSQLTable(sql, False)
            Dim retWD = dr.AsEnumerable.Where(Function(ss1 As DataRow) G_objService.SB_MyTrim(ss1("FinFeeTypeN").ToString) <> G_objService.SB_MyTrim(dtTemp.Rows(Row)("FinFeeTypeNo").ToString)).Select(Function(q) q)

            dv.OtherSubjects = ""
            If retWD.Count > 0 Then
                retWD.ToList.ForEach(AddressOf dv.getOtherSubjects)
            End If
            ' The opening amounts stay 0 when no closing row matches, and all matching rows are
            ' summed. Field(Of Decimal) cannot read DBNull, so matched rows need non-null
            ' CloseinitOrgAmt and CloseinitAmt.
            Dim clIniOrg As Decimal = 0.0
            Dim clIni As Decimal = 0.0
            If drs.Count > 0 Then
                clIniOrg = drs.Sum(Function(r) r.Field(Of Decimal)("CloseinitOrgAmt"))
                clIni = drs.Sum(Function(r) r.Field(Of Decimal)("CloseinitAmt"))
            End If

            ' FinItemCDType 0 accumulates jf minus df, and any other value accumulates df minus
            ' jf. The group test compares item and currency with Val against the previous row, so
            ' they match by numeric value. Example for type 0 with opening clIni 100: a row with
            ' jfje 50 and dfje 0 gives lndbje 50 and yeje 150. The next row of the same item and
            ' currency with dfje 200 gives lndbje -150 and yeje -50.
            If G_objService.SB_MyVal(dtTemp.Rows(Row)("FinItemCDType").ToString) = 0 Then 'jie
                If Row > 0 Then
                    If Val(dtTemp.Rows(Row)("CurrencyType").ToString) = Val(dtTemp.Rows(Row - 1)("CurrencyType").ToString) And Val(dtTemp.Rows(Row)("FinFeeTypeNo").ToString) = Val(dtTemp.Rows(Row - 1)("FinFeeTypeNo").ToString) Then
                        lndbjf = lndbjf + Val(dtTemp.Rows(Row)("jfybje").ToString) - Val(dtTemp.Rows(Row)("dfybje").ToString)
                        lndbje = lndbje + Val(dtTemp.Rows(Row)("jfje").ToString) - Val(dtTemp.Rows(Row)("dfje").ToString)
                    Else
                        lndbjf = Val(dtTemp.Rows(Row)("jfybje").ToString) - Val(dtTemp.Rows(Row)("dfybje").ToString)
                        lndbje = Val(dtTemp.Rows(Row)("jfje").ToString) - Val(dtTemp.Rows(Row)("dfje").ToString)
                    End If
                Else
                    lndbjf = Val(dtTemp.Rows(Row)("jfybje").ToString) - Val(dtTemp.Rows(Row)("dfybje").ToString)
                    lndbje = Val(dtTemp.Rows(Row)("jfje").ToString) - Val(dtTemp.Rows(Row)("dfje").ToString)
                End If
            Else
                ' This mirrors the type 0 branch with the subtraction reversed, so a positive
                ' balance here means df exceeded jf.
                If Row > 0 Then
                    If Val(dtTemp.Rows(Row)("CurrencyType").ToString) = Val(dtTemp.Rows(Row - 1)("CurrencyType").ToString) And Val(dtTemp.Rows(Row)("FinFeeTypeNo").ToString) = Val(dtTemp.Rows(Row - 1)("FinFeeTypeNo").ToString) Then
                        lndbjf = lndbjf + Val(dtTemp.Rows(Row)("dfybje").ToString) - Val(dtTemp.Rows(Row)("jfybje").ToString)
                        lndbje = lndbje + Val(dtTemp.Rows(Row)("dfje").ToString) - Val(dtTemp.Rows(Row)("jfje").ToString)
                    Else
                        lndbjf = Val(dtTemp.Rows(Row)("dfybje").ToString) - Val(dtTemp.Rows(Row)("jfybje").ToString)
                        lndbje = Val(dtTemp.Rows(Row)("dfje").ToString) - Val(dtTemp.Rows(Row)("jfje").ToString)
                    End If
                Else
                    lndbjf = Val(dtTemp.Rows(Row)("dfybje").ToString) - Val(dtTemp.Rows(Row)("jfybje").ToString)
                    lndbje = Val(dtTemp.Rows(Row)("dfje").ToString) - Val(dtTemp.Rows(Row)("jfje").ToString)
                End If

            End If
            Dim rowNewmx As DataRow = result.NewRow()
            ' CDate parses the date's ToString text under the current culture. Format then
            ' rewrites it as yyyy-MM-dd, which the final string sort places between the monthly
            ' marker days 0, 32 and 33.
            rowNewmx("VoucherDate") = Format(CDate(dtTemp.Rows(Row)("VoucherDate").ToString), "yyyy-MM-dd")
            rowNewmx("FinFeeTypeNo") = dtTemp.Rows(Row)("FinFeeTypeNo").ToString
            rowNewmx("VoucherCode") = dtTemp.Rows(Row)("VoucherCode").ToString
            rowNewmx("FeeNote") = dtTemp.Rows(Row)("FeeNote").ToString
            rowNewmx("VouExchRate") = dtTemp.Rows(Row)("VouExchRate").ToString
            rowNewmx("CurrencyType") = GetCurr(Val(dtTemp.Rows(Row)("CurrencyType").ToString))
            rowNewmx("jfybje") = Format(Val(dtTemp.Rows(Row)("jfybje").ToString), "0.00")
            rowNewmx("jfje") = Format(Val(dtTemp.Rows(Row)("jfje").ToString), "0.00")
            rowNewmx("dfybje") = Format(Val(dtTemp.Rows(Row)("dfybje").ToString), "0.00")
            rowNewmx("dfje") = Format(Val(dtTemp.Rows(Row)("dfje").ToString), "0.00")
            rowNewmx("FinItemCDType") = Getcdt(Val(dtTemp.Rows(Row)("FinItemCDType").ToString))

            ' The displayed balance is the running movement of this item and currency plus its
            ' closing-detail opening amount.
            rowNewmx("yeybje") = Format(lndbjf + clIniOrg, "0.00")
            rowNewmx("yeje") = Format(lndbje + clIni, "0.00")
            ' A negative yeje is shown as a positive amount with the side label swapped between
            ' "借" and "贷". yeybje is negated together with it, whatever its own sign. In the
            ' example above, -50 becomes 50 and the label flips.
            If rowNewmx("yeje") < 0 Then
                rowNewmx("yeybje") = 0 - rowNewmx("yeybje")
                rowNewmx("yeje") = 0 - rowNewmx("yeje")
                If rowNewmx("FinItemCDType") = "借" Then
                    rowNewmx("FinItemCDType") = "贷"
                Else
                    rowNewmx("FinItemCDType") = "借"
                End If
            End If
            rowNewmx("OtherSubjects") = dv.OtherSubjects
            rowNewmx("PROFITCENTERNAMEC") = dtTemp.Rows(Row)("PROFITCENTERNAMEC").ToString
            rowNewmx("OBJECTNAMEC") = dtTemp.Rows(Row)("OBJECTNAMEC").ToString
            rowNewmx("DEPARTMENTNAMEC") = dtTemp.Rows(Row)("DEPARTMENTNAMEC").ToString
            rowNewmx("SECTIONNAMEC") = dtTemp.Rows(Row)("SECTIONNAMEC").ToString
            rowNewmx("EMPLOYEENAMEC") = dtTemp.Rows(Row)("EMPLOYEENAMEC").ToString
            rowNewmx("FinItemProjectType") = dtTemp.Rows(Row)("FinItemProjectType").ToString
            result.Rows.Add(rowNewmx)

        Next





        'get the monthly ye
        sql = "select FinItemCDType, FinFeeTypeNo a1,year(FinVoucher.VoucherDate) a2,month(FinVoucher.VoucherDate) a3,CurrencyType,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) jfybje,"
        ' This query gives monthly totals per item, currency, year, month and FinItemCDType, using
        ' the same joins and filter as the detail query. It is ordered by item, currency, year and
        ' month, so each item and currency forms one run of consecutive months.
        sql = sql + "SUM(VouDebitFee) jfje,SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) dfybje,SUM(VouCreditFee) dfje from FinVoucherFee ,FinVoucher,MTFinItem,"
        sql = sql + "MTPROFITCENTER AS VOUCOSTCENTERNO,MTOBJECT AS VOUOBJECTNO,MTDEPARTMENT AS VOUDEPARTMENTNO,MTSECTION AS VOUSESSIONNO,MTEMPLOYEE AS VOUUSERNO where finvoucherfee.VoucherID =FinVoucher.VoucherID "
        sql = sql + "and MTFinItem.FinItemNo=FinVoucherFee.FinFeeTypeNo and FINVOUCHERFEE.VOUCOSTCENTERNO *= VOUCOSTCENTERNO.PROFITCENTERNO AND FINVOUCHERFEE.VOUOBJECTNO *= VOUOBJECTNO.OBJECTNO"
        sql = sql + " AND FINVOUCHERFEE.VOUDEPARTMENTNO *= VOUDEPARTMENTNO.DEPARTMENTNO AND FINVOUCHERFEE.VOUSESSIONNO *= VOUSESSIONNO.SECTIONNO AND FINVOUCHERFEE.VOUUSERNO *= VOUUSERNO.EMPLOYEENO    and finvoucher.VOverFlag=1  " & strattsql

        ' "group by" is appended with no leading space, so a nonempty strattsql must end with
        ' whitespace.
        sql = sql + "group by year(FinVoucher.VoucherDate),FinFeeTypeNo,CurrencyType,month(FinVoucher.VoucherDate),FinItemCDType order by FinFeeTypeNo,CurrencyType,year(FinVoucher.VoucherDate),month(FinVoucher.VoucherDate)"
        Dim ycTemp As DataTable = G_objService.DB_ExecSelectSQLTable(sql, False)

        Dim SQLIni As String

        SQLIni = "select CloseFinItem b1,CloseFinItemDRType,CloseCurrency,sum(CloseInitOrgAmt) endOriginal,sum(CloseInitAmt) endchange  from FinMonthlyCloseDetail where  1=1 " & ATTSQL
        ' This builds opening amounts per item, currency and FinItemCDType. Subquery a lists each
        ' such combination found in the filtered vouchers, and b sums closing detail under ATTSQL.
        ' The left join with ISNULL gives 0 amounts where no closing data exists, so the Field(Of
        ' Decimal) reads below get a number.
        SQLIni = "select  a1 b1,finitemcdtype CloseFinItemDRType,CurrencyType CloseCurrency,ISNULL(endOriginal,0) endOriginal,ISNULL(endchange,0) endchange "
        SQLIni = SQLIni + " from (select FinItemCDType, FinFeeTypeNo a1,CurrencyType"
        SQLIni = SQLIni + "  from FinVoucherFee  inner join  FinVoucher on finvoucherfee.VoucherID =FinVoucher.VoucherID "
        SQLIni = SQLIni + "  inner join  MTFinItem on MTFinItem.FinItemNo=FinVoucherFee.FinFeeTypeNo "
        SQLIni = SQLIni + "  left join MTPROFITCENTER AS VOUCOSTCENTERNO on FINVOUCHERFEE.VOUCOSTCENTERNO = VOUCOSTCENTERNO.PROFITCENTERNO  "
        SQLIni = SQLIni + "  left join MTOBJECT AS VOUOBJECTNO on FINVOUCHERFEE.VOUOBJECTNO = VOUOBJECTNO.OBJECTNO  "
        SQLIni = SQLIni + "  left join MTDEPARTMENT AS VOUDEPARTMENTNO on FINVOUCHERFEE.VOUDEPARTMENTNO = VOUDEPARTMENTNO.DEPARTMENTNO "
        SQLIni = SQLIni + "  left join MTSECTION AS VOUSESSIONNO on FINVOUCHERFEE.VOUSESSIONNO = VOUSESSIONNO.SECTIONNO "
        SQLIni = SQLIni + "  left join MTEMPLOYEE AS VOUUSERNO on FINVOUCHERFEE.VOUUSERNO = VOUUSERNO.EMPLOYEENO  "
        SQLIni = SQLIni + "  where finvoucher.VOverFlag=1   and finvoucher.VOverFlag=1  " & strattsql

        SQLIni = SQLIni + "  group by CurrencyType,FinFeeTypeNo,FinItemCDType)a "
        SQLIni = SQLIni + "  left join (select CloseFinItem b1,CloseFinItemDRType,CloseCurrency,sum(CloseInitOrgAmt) endOriginal,"
        SQLIni = SQLIni + "  sum(CloseInitAmt) endchange  from FinMonthlyCloseDetail where  1=1 " & ATTSQL
        SQLIni = SQLIni + "  group by CloseFinItem,CloseFinItemDRType,CloseCurrency)b on a.CurrencyType =b.CloseCurrency "
        SQLIni = SQLIni + "  and a.a1 =b.b1 and a.FinItemCDType =b.CloseFinItemDRType"

        Dim IniTemp As DataTable = G_objService.DB_ExecSelectSQLTable(SQLIni, False)

        ' This is the running balance across the months of one item and currency. Before this
        ' row's update, it holds the movement through the previous month, which the opening row
        ' uses.
        Dim ncldbjf As Decimal = 0
        Dim ncldbje As Decimal = 0
        For Row2 As Integer = 0 To ycTemp.Rows.Count - 1

            ' a and b are each grouped by item, currency and type, so at most one IniTemp row
            ' matches. That is why First is enough below.
            Dim dr3 = IniTemp.AsEnumerable.Where(Function(ss As DataRow) _
               G_objService.SB_MyTrim(ss("b1").ToString) = G_objService.SB_MyTrim(ycTemp.Rows(Row2)("a1").ToString) _
               And G_objService.SB_MyTrim(ss("CloseCurrency").ToString) = G_objService.SB_MyTrim(ycTemp.Rows(Row2)("CurrencyType").ToString) _
               And G_objService.SB_MyTrim(ss("CloseFinItemDRType").ToString) = G_objService.SB_MyTrim(ycTemp.Rows(Row2)("FinItemCDType").ToString)).Select(Function(q2) q2)

            Dim clIniOrg As Decimal = 0.0
            Dim clIni As Decimal = 0.0

            ' The month is padded to two digits: month 3 gives "03" and month 11 stays "11".
            ' Marker dates then read like year-03-0 and sort with the yyyy-MM-dd detail dates.
            Dim monthcp = ""
            If Val(ycTemp.Rows(Row2)("a3").ToString) > 9 Then
                monthcp = Val(ycTemp.Rows(Row2)("a3").ToString)
            Else
                monthcp = "0" & Val(ycTemp.Rows(Row2)("a3").ToString)
            End If

            ' An opening row is written only when IniTemp has a match. Its amount is the
            ' closing-detail opening plus the ncldbj* movement carried from the previous month of
            ' the same item and currency. In a run's first month it is the opening alone. Example:
            ' opening 100 and a January net of +30 give a February opening row of 130.
            If dr3.Count > 0 Then
                clIniOrg = dr3.First().Field(Of Decimal)("endOriginal")
                clIni = dr3.First().Field(Of Decimal)("endchange")
                Dim qcOrg As Decimal = clIniOrg
                Dim qc As Decimal = clIni
                ' AndAlso keeps Row2 - 1 from being read when Row2 is 0.
                If Row2 > 0 AndAlso Val(ycTemp.Rows(Row2)("CurrencyType").ToString) = Val(ycTemp.Rows(Row2 - 1)("CurrencyType").ToString) AndAlso Val(ycTemp.Rows(Row2)("a1").ToString) = Val(ycTemp.Rows(Row2 - 1)("a1").ToString) Then
                    qcOrg = qcOrg + ncldbjf
                    qc = qc + ncldbje
                End If
                Dim rowNewYe As DataRow = result.NewRow()
                rowNewYe("VoucherDate") = ycTemp.Rows(Row2)("a2").ToString & "-" & monthcp & "-0"
                rowNewYe("FinFeeTypeNo") = ycTemp.Rows(Row2)("a1").ToString
                rowNewYe("VoucherCode") = ""
                rowNewYe("FeeNote") = ""
                rowNewYe("VouExchRate") = ""
                rowNewYe("CurrencyType") = GetCurr(Val(ycTemp.Rows(Row2)("CurrencyType").ToString))
                rowNewYe("FinItemCDType") = Getcdt(Val(ycTemp.Rows(Row2)("FinItemCDType").ToString))
                ' The opening amount goes into jfybje/jfje when the label is "借", and into
                ' dfybje/dfje otherwise.
                If rowNewYe("FinItemCDType") = "借" Then
                    rowNewYe("jfybje") = Format(qcOrg, "0.00")
                    rowNewYe("jfje") = Format(qc, "0.00")
                    rowNewYe("dfybje") = Format(0, "0.00")
                    rowNewYe("dfje") = Format(0, "0.00")
                Else
                    rowNewYe("jfybje") = Format(0, "0.00")
                    rowNewYe("jfje") = Format(0, "0.00")
                    rowNewYe("dfybje") = Format(qcOrg, "0.00")
                    rowNewYe("dfje") = Format(qc, "0.00")
                End If
                rowNewYe("yeybje") = Format(qcOrg, "0.00")
                rowNewYe("yeje") = Format(qc, "0.00")
                rowNewYe("OtherSubjects") = ""

                rowNewYe("PROFITCENTERNAMEC") = ""
                rowNewYe("OBJECTNAMEC") = ""
                rowNewYe("DEPARTMENTNAMEC") = ""
                rowNewYe("SECTIONNAMEC") = ""
                rowNewYe("EMPLOYEENAMEC") = ""
                rowNewYe("FinItemProjectType") = ""
                result.Rows.Add(rowNewYe)
            End If




            ' The carry-over rule is the same as in the detail pass but works per month. After
            ' this block, ncldbj* hold the movement through the end of this month, which this
            ' month's "-32" row and the next month's opening row use.
            If G_objService.SB_MyVal(ycTemp.Rows(Row2)("FinItemCDType").ToString) = 0 Then 'jie
                If Row2 > 0 Then
                    If Val(ycTemp.Rows(Row2)("CurrencyType").ToString) = Val(ycTemp.Rows(Row2 - 1)("CurrencyType").ToString) And Val(ycTemp.Rows(Row2)("a1").ToString) = Val(ycTemp.Rows(Row2 - 1)("a1").ToString) Then
                        ncldbjf = ncldbjf + Val(ycTemp.Rows(Row2)("jfybje").ToString) - Val(ycTemp.Rows(Row2)("dfybje").ToString)
                        ncldbje = ncldbje + Val(ycTemp.Rows(Row2)("jfje").ToString) - Val(ycTemp.Rows(Row2)("dfje").ToString)
                    Else
                        ncldbjf = Val(ycTemp.Rows(Row2)("jfybje").ToString) - Val(ycTemp.Rows(Row2)("dfybje").ToString)
                        ncldbje = Val(ycTemp.Rows(Row2)("jfje").ToString) - Val(ycTemp.Rows(Row2)("dfje").ToString)
                    End If
                Else
                    ncldbjf = Val(ycTemp.Rows(Row2)("jfybje").ToString) - Val(ycTemp.Rows(Row2)("dfybje").ToString)
                    ncldbje = Val(ycTemp.Rows(Row2)("jfje").ToString) - Val(ycTemp.Rows(Row2)("dfje").ToString)
                End If
            Else
                If Row2 > 0 Then
                    If Val(ycTemp.Rows(Row2)("CurrencyType").ToString) = Val(ycTemp.Rows(Row2 - 1)("CurrencyType").ToString) And Val(ycTemp.Rows(Row2)("a1").ToString) = Val(ycTemp.Rows(Row2 - 1)("a1").ToString) Then
                        ncldbjf = ncldbjf + Val(ycTemp.Rows(Row2)("dfybje").ToString) - Val(ycTemp.Rows(Row2)("jfybje").ToString)
                        ncldbje = ncldbje + Val(ycTemp.Rows(Row2)("dfje").ToString) - Val(ycTemp.Rows(Row2)("jfje").ToString)
                    Else
                        ncldbjf = Val(ycTemp.Rows(Row2)("dfybje").ToString) - Val(ycTemp.Rows(Row2)("jfybje").ToString)
                        ncldbje = Val(ycTemp.Rows(Row2)("dfje").ToString) - Val(ycTemp.Rows(Row2)("jfje").ToString)
                    End If
                Else
                    ncldbjf = Val(ycTemp.Rows(Row2)("dfybje").ToString) - Val(ycTemp.Rows(Row2)("jfybje").ToString)
                    ncldbje = Val(ycTemp.Rows(Row2)("dfje").ToString) - Val(ycTemp.Rows(Row2)("jfje").ToString)
                End If

            End If

            ' Day 32 sorts after any real day, so this month-total row follows the month's detail
            ' rows. It carries the month's raw sums and the closing balance ncldbje + clIni, with
            ' the same sign flip as the detail rows. Example: opening 100 and January jfje 50,
            ' dfje 20 give yeje 130.
            Dim rowNewYzj As DataRow = result.NewRow()
            rowNewYzj("VoucherDate") = ycTemp.Rows(Row2)("a2").ToString & "-" & monthcp & "-32"
            rowNewYzj("FinFeeTypeNo") = ycTemp.Rows(Row2)("a1").ToString
            rowNewYzj("VoucherCode") = ""
            rowNewYzj("FeeNote") = ""
            rowNewYzj("VouExchRate") = ""
            rowNewYzj("CurrencyType") = GetCurr(Val(ycTemp.Rows(Row2)("CurrencyType").ToString))
            rowNewYzj("jfybje") = Format(Val(ycTemp.Rows(Row2)("jfybje").ToString), "0.00")
            rowNewYzj("jfje") = Format(Val(ycTemp.Rows(Row2)("jfje").ToString), "0.00")
            rowNewYzj("dfybje") = Format(Val(ycTemp.Rows(Row2)("dfybje").ToString), "0.00")
            rowNewYzj("dfje") = Format(Val(ycTemp.Rows(Row2)("dfje").ToString), "0.00")
            rowNewYzj("FinItemCDType") = Getcdt(Val(ycTemp.Rows(Row2)("FinItemCDType").ToString))
            rowNewYzj("yeybje") = Format(ncldbjf + clIniOrg, "0.00")
            rowNewYzj("yeje") = Format(ncldbje + clIni, "0.00")
            If rowNewYzj("yeje") < 0 Then
                rowNewYzj("yeybje") = 0 - rowNewYzj("yeybje")
                rowNewYzj("yeje") = 0 - rowNewYzj("yeje")
                If rowNewYzj("FinItemCDType") = "借" Then
                    rowNewYzj("FinItemCDType") = "贷"
                Else
                    rowNewYzj("FinItemCDType") = "借"
                End If
            End If
            rowNewYzj("OtherSubjects") = ""

            rowNewYzj("PROFITCENTERNAMEC") = ""
            rowNewYzj("OBJECTNAMEC") = ""
            rowNewYzj("DEPARTMENTNAMEC") = ""
            rowNewYzj("SECTIONNAMEC") = ""
            rowNewYzj("EMPLOYEENAMEC") = ""
            rowNewYzj("FinItemProjectType") = ""
            result.Rows.Add(rowNewYzj)
        Next


        Dim jfybjezj As Decimal = 0
        Dim jfjezj As Decimal = 0
        Dim ljjfybje As Decimal = 0
        Dim ljjfje As Decimal = 0
        Dim ljdfybje As Decimal = 0
        Dim ljdfje As Decimal = 0
        For Row3 As Integer = 0 To ycTemp.Rows.Count - 1

            Dim dr4 = IniTemp.AsEnumerable.Where(Function(ss As DataRow) _
               G_objService.SB_MyTrim(ss("b1").ToString) = G_objService.SB_MyTrim(ycTemp.Rows(Row3)("a1").ToString) _
               And G_objService.SB_MyTrim(ss("CloseCurrency").ToString) = G_objService.SB_MyTrim(ycTemp.Rows(Row3)("CurrencyType").ToString) _
               And G_objService.SB_MyTrim(ss("CloseFinItemDRType").ToString) = G_objService.SB_MyTrim(ycTemp.Rows(Row3)("FinItemCDType").ToString)).Select(Function(q2) q2)

            Dim clIniOrg As Decimal = 0.0
            Dim clIni As Decimal = 0.0
            ' Unlike the opening row in the second pass, clIniOrg/clIni here are the opening
            ' amounts alone, and the carry-over is added separately at the output.
            If dr4.Count > 0 Then
                clIniOrg = dr4.First().Field(Of Decimal)("endOriginal")
                clIni = dr4.First().Field(Of Decimal)("endchange")
            End If

            Dim monthcp = ""

            If Val(ycTemp.Rows(Row3)("a3").ToString) > 9 Then
                monthcp = Val(ycTemp.Rows(Row3)("a3").ToString)
            Else
                monthcp = "0" & Val(ycTemp.Rows(Row3)("a3").ToString)
            End If

            If G_objService.SB_MyVal(ycTemp.Rows(Row3)("FinItemCDType").ToString) = 0 Then 'jie
                If Row3 > 0 Then
                    If Val(ycTemp.Rows(Row3)("CurrencyType").ToString) = Val(ycTemp.Rows(Row3 - 1)("CurrencyType").ToString) And Val(ycTemp.Rows(Row3)("a1").ToString) = Val(ycTemp.Rows(Row3 - 1)("a1").ToString) Then
                        jfybjezj = jfybjezj + Val(ycTemp.Rows(Row3)("jfybje").ToString) - Val(ycTemp.Rows(Row3)("dfybje").ToString)
                        jfjezj = jfjezj + Val(ycTemp.Rows(Row3)("jfje").ToString) - Val(ycTemp.Rows(Row3)("dfje").ToString)
                    Else
                        jfybjezj = Val(ycTemp.Rows(Row3)("jfybje").ToString) - Val(ycTemp.Rows(Row3)("dfybje").ToString)
                        jfjezj = Val(ycTemp.Rows(Row3)("jfje").ToString) - Val(ycTemp.Rows(Row3)("dfje").ToString)
                    End If
                Else
                    jfybjezj = Val(ycTemp.Rows(Row3)("jfybje").ToString) - Val(ycTemp.Rows(Row3)("dfybje").ToString)
                    jfjezj = Val(ycTemp.Rows(Row3)("jfje").ToString) - Val(ycTemp.Rows(Row3)("dfje").ToString)
                End If
            Else
                If Row3 > 0 Then
                    If Val(ycTemp.Rows(Row3)("CurrencyType").ToString) = Val(ycTemp.Rows(Row3 - 1)("CurrencyType").ToString) And Val(ycTemp.Rows(Row3)("a1").ToString) = Val(ycTemp.Rows(Row3 - 1)("a1").ToString) Then
                        jfybjezj = jfybjezj + Val(ycTemp.Rows(Row3)("dfybje").ToString) - Val(ycTemp.Rows(Row3)("jfybje").ToString)
                        jfjezj = jfjezj + Val(ycTemp.Rows(Row3)("dfje").ToString) - Val(ycTemp.Rows(Row3)("jfje").ToString)
                    Else
                        jfybjezj = Val(ycTemp.Rows(Row3)("dfybje").ToString) - Val(ycTemp.Rows(Row3)("jfybje").ToString)
                        jfjezj = Val(ycTemp.Rows(Row3)("dfje").ToString) - Val(ycTemp.Rows(Row3)("jfje").ToString)
                    End If
                Else
                    jfybjezj = Val(ycTemp.Rows(Row3)("dfybje").ToString) - Val(ycTemp.Rows(Row3)("jfybje").ToString)
                    jfjezj = Val(ycTemp.Rows(Row3)("dfje").ToString) - Val(ycTemp.Rows(Row3)("jfje").ToString)
                End If

            End If

            ' The cumulative sums reset at the first row and whenever the item or currency
            ' changes. OrElse stops Row3 - 1 from being read at row 0. Example: January jfje 50,
            ' dfje 20, then February jfje 0, dfje 10, give "-33" rows showing 50/20 and then
            ' 50/30.
            If Row3 = 0 OrElse Val(ycTemp.Rows(Row3)("CurrencyType").ToString) <> Val(ycTemp.Rows(Row3 - 1)("CurrencyType").ToString) OrElse Val(ycTemp.Rows(Row3)("a1").ToString) <> Val(ycTemp.Rows(Row3 - 1)("a1").ToString) Then
                ljjfybje = 0
                ljjfje = 0
                ljdfybje = 0
                ljdfje = 0
            End If
            ljjfybje = ljjfybje + Val(ycTemp.Rows(Row3)("jfybje").ToString)
            ljjfje = ljjfje + Val(ycTemp.Rows(Row3)("jfje").ToString)
            ljdfybje = ljdfybje + Val(ycTemp.Rows(Row3)("dfybje").ToString)
            ljdfje = ljdfje + Val(ycTemp.Rows(Row3)("dfje").ToString)

            ' Day 33 sorts right after the month-total row. The balance here equals that of the
            ' "-32" row of the same month, since both add the same carry-over to the same opening.
            Dim rowNewYlj As DataRow = result.NewRow()
            rowNewYlj("VoucherDate") = ycTemp.Rows(Row3)("a2").ToString & "-" & monthcp & "-33"
            rowNewYlj("FinFeeTypeNo") = ycTemp.Rows(Row3)("a1").ToString
            rowNewYlj("VoucherCode") = ""
            rowNewYlj("FeeNote") = ""
            rowNewYlj("VouExchRate") = ""
            rowNewYlj("CurrencyType") = GetCurr(Val(ycTemp.Rows(Row3)("CurrencyType").ToString))
            rowNewYlj("jfybje") = Format(ljjfybje, "0.00")
            rowNewYlj("jfje") = Format(ljjfje, "0.00")
            rowNewYlj("dfybje") = Format(ljdfybje, "0.00")
            rowNewYlj("dfje") = Format(ljdfje, "0.00")
            rowNewYlj("FinItemCDType") = Getcdt(Val(ycTemp.Rows(Row3)("FinItemCDType").ToString))
            rowNewYlj("yeybje") = Format(jfybjezj + clIniOrg, "0.00")
            rowNewYlj("yeje") = Format(jfjezj + clIni, "0.00")
            If rowNewYlj("yeje") < 0 Then
                rowNewYlj("yeybje") = 0 - rowNewYlj("yeybje")
                rowNewYlj("yeje") = 0 - rowNewYlj("yeje")
                If rowNewYlj("FinItemCDType") = "借" Then
                    rowNewYlj("FinItemCDType") = "贷"
                Else
                    rowNewYlj("FinItemCDType") = "借"
                End If
            End If

            rowNewYlj("OtherSubjects") = ""

            rowNewYlj("PROFITCENTERNAMEC") = ""
            rowNewYlj("OBJECTNAMEC") = ""
            rowNewYlj("DEPARTMENTNAMEC") = ""
            rowNewYlj("SECTIONNAMEC") = ""
            rowNewYlj("EMPLOYEENAMEC") = ""
            rowNewYlj("FinItemProjectType") = ""
            result.Rows.Add(rowNewYlj)
        Next


        ' All rows are sorted as strings by FinFeeTypeNo, the CurrencyType text from GetCurr, the
        ' VoucherDate text and the voucher code. Within a month, "-0" is a prefix of "-01" and
        ' sorts first, while "-32" and "-33" follow "-31". This gives opening, details, month
        ' total and cumulative, in that order.
        Dim rst = (From p In result
                  Order By G_objService.SB_MyTrim(p.Field(Of String)("FinFeeTypeNo")), G_objService.SB_MyTrim(p.Field(Of String)("CurrencyType")), G_objService.SB_MyTrim(p.Field(Of String)("VoucherDate")), G_objService.SB_MyTrim(p.Field(Of String)("Vouchercode")))

        ' Clone copies only the schema, so Acctb starts empty with result's columns. getAcctb is
        ' called once per sorted row, and whatever it adds to Acctb is what the method returns.
        Acctb = result.Clone
        rst.ToList.ForEach(AddressOf getAcctb)

        Return Acctb
    End Function

End Class
