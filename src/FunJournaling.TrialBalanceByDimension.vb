Partial Public Class FunJournaling : Inherits AWFMSMainBase.SvcHBill


    ''' <summary>
    ''' Builds one trial-balance table. Detail rows are grouped by the first four characters of the
    ''' item code, by currency and by the cost-center, object, department, section and employee
    ''' keys. Type-level rows are keyed by a seven-digit typeNo, and per-currency total rows come
    ''' last. The qqsql filter goes into every FinMonthlyCloseDetail subquery and qmsql into every
    ''' voucher-fee subquery. Both are pasted straight after an existing condition, so each must be
    ''' empty or begin with " and ". Each one may only name columns that its own subquery can see.
    ''' </summary>
    Public Function getYEFZ(ByVal qqsql As String, ByVal qmsql As String) As DataTable

        ' The columns are added without a type, so all of them are String columns. Every Double
        ' written below is stored as text. Tests such as drr("kmqqbwb") < 0 and 0 - drr(...) rely
        ' on Visual Basic late binding to turn that text back into a number.
        Dim dt As New DataTable
        dt.Columns.Add("FinFeeTypeNo")
        dt.Columns.Add("FeTypeNoName")
        dt.Columns.Add("CreditDebitType")
        dt.Columns.Add("CurrencyType")
        dt.Columns.Add("kmqqyb")
        dt.Columns.Add("kmqqbwb")
        dt.Columns.Add("bqjfyb")
        dt.Columns.Add("bqjfbwb")
        dt.Columns.Add("bqdfyb")
        dt.Columns.Add("bqdfbwb")
        dt.Columns.Add("CreditDebitTypes")
        dt.Columns.Add("kmqmyb")
        dt.Columns.Add("kmqmbwb")
        dt.Columns.Add("PROFITCENTERNAMEC")
        dt.Columns.Add("OBJECTNAMEC")
        dt.Columns.Add("DEPARTMENTNAMEC")
        dt.Columns.Add("SECTIONNAMEC")
        dt.Columns.Add("EMPLOYEENAMEC")
        dt.Columns.Add("FinItemProjectType")
        Dim sql As String = ""

        ' Subquery a sums the opening figures per key from FinMonthlyCloseDetail and splits them
        ' by CloseFinItemDRType. a11/a22 hold CloseInitOrgAmt where the flag is 0 versus any other
        ' value, and a33/a44 do the same for CloseInitAmt. The item code is cut to four characters
        ' both here and in the MTFinItem join, so longer sub-item codes roll up into their
        ' four-character parent.
        sql = "select * from ( select left(CloseFinItem,4) a1,MTFinItem.FinItemCDType CloseFinItemDRTypes,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a11,"
        sql += "  sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a22,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a33,"
        sql += "  sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a44,sum(CloseInitOrgAmt)a2,sum(CloseInitAmt)a3,sum(CloseFinOrgAmt)a4,sum(CloseFinAmt)a5,"
        sql += "  CloseCostCenter,CloseObject,CloseDepartment,CloseSession,CloseUser,FinItemProjectFlag,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,"
        sql += "  VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC  from  FinMonthlyCloseDetail  left  join MTFinItem on  left(CloseFinItem,4) = FinItemNo "
        sql += "   left join  MTPROFITCENTER AS VOUCOSTCENTERNO  on  FinMonthlyCloseDetail.CloseCostCenter = VOUCOSTCENTERNO.PROFITCENTERNO  "
        sql += "   left join MTOBJECT AS VOUOBJECTNO on  FinMonthlyCloseDetail.CloseObject = VOUOBJECTNO.OBJECTNO  "
        sql += "   left join MTDEPARTMENT AS VOUDEPARTMENTNO on  FinMonthlyCloseDetail.CloseDepartment=VOUDEPARTMENTNO.DEPARTMENTNO  "
        sql += "   left join  MTSECTION AS VOUSESSIONNO on FinMonthlyCloseDetail.CloseSession = VOUSESSIONNO.SECTIONNO "
        ' Because qqsql follows "where 1=1", an empty qqsql keeps every close-detail row.
        sql += "   left join MTEMPLOYEE AS VOUUSERNO on FinMonthlyCloseDetail.CloseUser = VOUUSERNO.EMPLOYEENO   where   1=1 " & qqsql
        sql += "   group by left(CloseFinItem,4),FinItemCDType,CloseCurrency,CloseCostCenter,CloseObject,CloseDepartment,CloseSession,"
        sql += "    CloseUser,FinItemProjectFlag,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC )a "
        ' Subquery b sums voucher fee lines per key. borrow is the sum of VouDebitFee and loan the
        ' sum of VouCreditFee. lastborrow and lastloan split FeeAmount by CreditDebitType 0 and 1,
        ' so a line with any other CreditDebitType adds to neither of them.
        sql += "  right join (select left(FinFeeTypeNo,4) b1, MTFinItem.FinItemNameC namec,MTFinItem.FinItemCDType  CreditDebitTypes,CurrencyType,SUM(VouDebitFee) borrow,"
        sql += "  SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo,VouUserNo,FinItemProjectFlag, VOUCOSTCENTERNO.PROFITCENTERNAMEC prname,"
        ' b's dimension names are aliased (prname, pbjname, depname, sessionname, empname) so that
        ' "select *" does not return them under the same names as a's columns. The a-is-null pass
        ' reads these aliases because a's copies are null there.
        sql += "  VOUOBJECTNO.OBJECTNAMEC pbjname,VOUDEPARTMENTNO.DEPARTMENTNAMEC depname,VOUSESSIONNO.SECTIONNAMEC sessionname,VOUUSERNO.EMPLOYEENAMEC  empname  "
        sql += "  from    FinVoucherFee  left join  MTFinItem on left(FinFeeTypeNo,4) = FinItemNo left join  finvoucher on finvoucherfee.voucherid =finvoucher.voucherid "
        sql += "  left join  MTPROFITCENTER AS VOUCOSTCENTERNO on  FINVOUCHERFEE.VOUCOSTCENTERNO = VOUCOSTCENTERNO.PROFITCENTERNO  "
        sql += "  left join MTOBJECT AS VOUOBJECTNO on  FINVOUCHERFEE.VOUOBJECTNO = VOUOBJECTNO.OBJECTNO  "
        sql += "  left join MTDEPARTMENT AS VOUDEPARTMENTNO on FINVOUCHERFEE.VOUDEPARTMENTNO = VOUDEPARTMENTNO.DEPARTMENTNO "
        sql += "  left join MTSECTION AS VOUSESSIONNO on   FINVOUCHERFEE.VOUSESSIONNO = VOUSESSIONNO.SECTIONNO "
        sql += "  left join MTEMPLOYEE AS VOUUSERNO on FINVOUCHERFEE.VOUUSERNO = VOUUSERNO.EMPLOYEENO  "
        ' Only fee lines whose voucher has VOverFlag = 1 are counted. qmsql is appended after that
        ' condition.
        sql += "    where  finvoucher.VOverFlag =1  " & qmsql
        sql += "     group by left(FinFeeTypeNo,4),CurrencyType,FinItemCDType,MTFinItem.FinItemNameC,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo,VouUserNo,FinItemProjectFlag,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC )b "
        ' The a and b sides match on item prefix, currency and all five dimension keys;
        ' FinItemProjectFlag is not part of the key. SQL equality never matches NULL. A group
        ' whose dimension is null on both sides therefore never reaches this matched pass. It
        ' shows up once in the period-only pass and once in the opening-only pass.
        sql += "     on a.a1=b.b1 and a.CloseCurrency=b.CurrencyType and a.CloseCostCenter=b.VouCostCenterNo  and a.CloseDepartment=b.VouDepartmentNo and a.CloseSession =b.VouSessionNo and a.CloseUser =b.VouUserNo  and a.CloseObject =b.VouObjectNo"
        ' The three passes over the same a/b join act as a full outer join. This right join with
        ' a.a1 not null gives groups that have both an opening balance and period activity.
        ' Further down, the right join with a.a1 null gives groups with activity only. The left
        ' join with b.b1 null gives groups with an opening balance only.
        Dim dtt = G_objService.DB_ExecSelectSQLTable(sql & "  where a.a1 is not null", False)
        If dtt IsNot Nothing Then
            If dtt.Rows.Count > 0 Then

                For i As Integer = 0 To dtt.Rows.Count - 1
                    Dim drr As DataRow = dt.NewRow
                    drr("FinFeeTypeNo") = dtt.Rows(i)("b1").ToString
                    drr("FeTypeNoName") = dtt.Rows(i)("namec").ToString
                    ' Both direction labels start from the a side's FinItemCDType as mapped by
                    ' Getcdt. Afterwards CreditDebitType describes the opening balance and
                    ' CreditDebitTypes the closing balance, and each one can flip on its own. CInt
                    ' of an empty string throws, so a null item type or currency stops the whole
                    ' method.
                    drr("CreditDebitType") = Getcdt(CInt(dtt.Rows(i)("CloseFinItemDRTypes").ToString))
                    drr("CreditDebitTypes") = Getcdt(CInt(dtt.Rows(i)("CloseFinItemDRTypes").ToString))
                    drr("CurrencyType") = GetCurr(CInt(dtt.Rows(i)("CurrencyType").ToString))
                    ' The opening balance is taken in the item's own direction: flag-0 amounts
                    ' minus the rest for a "借" item, and the reverse for other items. The
                    ' original-currency amount comes from CloseInitOrgAmt and the base amount from
                    ' CloseInitAmt.
                    If drr("CreditDebitType") = "借" Then
                        drr("kmqqyb") = CDbl(dtt.Rows(i)("a11").ToString) - CDbl(dtt.Rows(i)("a22").ToString)
                        drr("kmqqbwb") = CDbl(dtt.Rows(i)("a33").ToString) - CDbl(dtt.Rows(i)("a44").ToString)
                    Else
                        drr("kmqqyb") = CDbl(dtt.Rows(i)("a22").ToString) - CDbl(dtt.Rows(i)("a11").ToString)
                        drr("kmqqbwb") = CDbl(dtt.Rows(i)("a44").ToString) - CDbl(dtt.Rows(i)("a33").ToString)

                    End If
                    ' Only the sign of the CloseInitAmt-based figure decides a flip, and the other
                    ' amount follows it. Example: a "借" item with a33 = 100 and a44 = 250 gives
                    ' -150. It becomes 150, kmqqyb is negated too, and CreditDebitType becomes
                    ' "贷".
                    If drr("kmqqbwb") < 0 Then
                        drr("kmqqyb") = 0 - drr("kmqqyb")
                        drr("kmqqbwb") = 0 - drr("kmqqbwb")
                        ' This test reads the b side's CreditDebitTypes, which is FinItemCDType
                        ' looked up through the voucher item code, not the a-side value used at
                        ' the top of the loop.
                        If Getcdt(CInt(dtt.Rows(i)("CreditDebitTypes").ToString)) = "借" Then
                            drr("CreditDebitType") = "贷"
                        Else
                            drr("CreditDebitType") = "借"
                        End If
                    End If

                    ' Period amounts are copied as text. bqjfyb/bqdfyb come from the FeeAmount
                    ' split and bqjfbwb/bqdfbwb from the VouDebitFee and VouCreditFee sums.
                    drr("bqjfyb") = dtt.Rows(i)("lastborrow").ToString

                    drr("bqjfbwb") = dtt.Rows(i)("borrow").ToString

                    drr("bqdfyb") = dtt.Rows(i)("lastloan").ToString

                    drr("bqdfbwb") = dtt.Rows(i)("loan").ToString

                    ' The closing balance is the signed opening plus debits minus credits for a
                    ' "借" item. Example: a33 = 100, a44 = 30, borrow = 50, loan = 200 gives 70 +
                    ' 50 - 200 = -80. That is stored as 80 and CreditDebitTypes becomes "贷". Val
                    ' turns empty text from a null sum into 0 rather than throwing.
                    If Getcdt(CInt(dtt.Rows(i)("CreditDebitTypes").ToString)) = "借" Then
                        drr("kmqmyb") = Val(CDbl(dtt.Rows(i)("a11").ToString) - CDbl(dtt.Rows(i)("a22").ToString)) + Val(dtt.Rows(i)("lastborrow").ToString) - Val(dtt.Rows(i)("lastloan").ToString)
                        drr("kmqmbwb") = Val(CDbl(dtt.Rows(i)("a33").ToString) - CDbl(dtt.Rows(i)("a44").ToString)) + Val(dtt.Rows(i)("borrow").ToString) - Val(dtt.Rows(i)("loan").ToString)
                        If drr("kmqmbwb") < 0 Then
                            drr("kmqmyb") = 0 - drr("kmqmyb")
                            drr("kmqmbwb") = 0 - drr("kmqmbwb")
                            drr("CreditDebitTypes") = "贷"
                        End If
                    Else
                        ' For an item that is not "借", the same sum is taken from the credit side:
                        ' flag-1 opening minus flag-0 opening, plus credits, minus debits. A
                        ' negative result flips CreditDebitTypes to "借".
                        drr("kmqmyb") = Val(CDbl(dtt.Rows(i)("a22").ToString) - CDbl(dtt.Rows(i)("a11").ToString)) + Val(dtt.Rows(i)("lastloan").ToString) - Val(dtt.Rows(i)("lastborrow").ToString)
                        drr("kmqmbwb") = Val(CDbl(dtt.Rows(i)("a44").ToString) - CDbl(dtt.Rows(i)("a33").ToString)) + Val(dtt.Rows(i)("loan").ToString) - Val(dtt.Rows(i)("borrow").ToString)
                        If drr("kmqmbwb") < 0 Then
                            drr("kmqmyb") = 0 - drr("kmqmyb")
                            drr("kmqmbwb") = 0 - drr("kmqmbwb")
                            drr("CreditDebitTypes") = "借"
                        End If
                    End If
                    ' Dimension names come from a's unaliased columns. In this pass a is always
                    ' present.
                    drr("PROFITCENTERNAMEC") = dtt.Rows(i)("PROFITCENTERNAMEC").ToString
                    drr("OBJECTNAMEC") = dtt.Rows(i)("OBJECTNAMEC").ToString
                    drr("DEPARTMENTNAMEC") = dtt.Rows(i)("DEPARTMENTNAMEC").ToString
                    drr("SECTIONNAMEC") = dtt.Rows(i)("SECTIONNAMEC").ToString
                    drr("EMPLOYEENAMEC") = dtt.Rows(i)("EMPLOYEENAMEC").ToString
                    drr("FinItemProjectType") = dtt.Rows(i)("FinItemProjectFlag").ToString
                    dt.Rows.Add(drr)
                Next
            End If
        End If

        ' This second pass rebuilds exactly the same SQL. Only the filter appended at execution
        ' differs.
        sql = "select * from ( select left(CloseFinItem,4) a1,MTFinItem.FinItemCDType CloseFinItemDRTypes,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a11,"
        sql += "  sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a22,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a33,"
        sql += "  sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a44,sum(CloseInitOrgAmt)a2,sum(CloseInitAmt)a3,sum(CloseFinOrgAmt)a4,sum(CloseFinAmt)a5,"
        sql += "  CloseCostCenter,CloseObject,CloseDepartment,CloseSession,CloseUser,FinItemProjectFlag,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,"
        sql += "  VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC  from  FinMonthlyCloseDetail  left  join MTFinItem on  left(CloseFinItem,4) = FinItemNo "
        sql += "   left join  MTPROFITCENTER AS VOUCOSTCENTERNO  on  FinMonthlyCloseDetail.CloseCostCenter = VOUCOSTCENTERNO.PROFITCENTERNO  "
        sql += "   left join MTOBJECT AS VOUOBJECTNO on  FinMonthlyCloseDetail.CloseObject = VOUOBJECTNO.OBJECTNO  "
        sql += "   left join MTDEPARTMENT AS VOUDEPARTMENTNO on  FinMonthlyCloseDetail.CloseDepartment=VOUDEPARTMENTNO.DEPARTMENTNO  "
        sql += "   left join  MTSECTION AS VOUSESSIONNO on FinMonthlyCloseDetail.CloseSession = VOUSESSIONNO.SECTIONNO "
        sql += "   left join MTEMPLOYEE AS VOUUSERNO on FinMonthlyCloseDetail.CloseUser = VOUUSERNO.EMPLOYEENO   where   1=1 " & qqsql
        sql += "   group by left(CloseFinItem,4),FinItemCDType,CloseCurrency,CloseCostCenter,CloseObject,CloseDepartment,CloseSession,"
        sql += "    CloseUser,FinItemProjectFlag,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC )a "
        sql += "  right join (select left(FinFeeTypeNo,4) b1, MTFinItem.FinItemNameC namec,MTFinItem.FinItemCDType  CreditDebitTypes,CurrencyType,SUM(VouDebitFee) borrow,"
        sql += "  SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo,VouUserNo,FinItemProjectFlag, VOUCOSTCENTERNO.PROFITCENTERNAMEC prname,"
        sql += "  VOUOBJECTNO.OBJECTNAMEC pbjname,VOUDEPARTMENTNO.DEPARTMENTNAMEC depname,VOUSESSIONNO.SECTIONNAMEC sessionname,VOUUSERNO.EMPLOYEENAMEC  empname  "
        sql += "  from    FinVoucherFee  left join  MTFinItem on left(FinFeeTypeNo,4) = FinItemNo left join  finvoucher on finvoucherfee.voucherid =finvoucher.voucherid "
        sql += "  left join  MTPROFITCENTER AS VOUCOSTCENTERNO on  FINVOUCHERFEE.VOUCOSTCENTERNO = VOUCOSTCENTERNO.PROFITCENTERNO  "
        sql += "  left join MTOBJECT AS VOUOBJECTNO on  FINVOUCHERFEE.VOUOBJECTNO = VOUOBJECTNO.OBJECTNO  "
        sql += "  left join MTDEPARTMENT AS VOUDEPARTMENTNO on FINVOUCHERFEE.VOUDEPARTMENTNO = VOUDEPARTMENTNO.DEPARTMENTNO "
        sql += "  left join MTSECTION AS VOUSESSIONNO on   FINVOUCHERFEE.VOUSESSIONNO = VOUSESSIONNO.SECTIONNO "
        sql += "  left join MTEMPLOYEE AS VOUUSERNO on FINVOUCHERFEE.VOUUSERNO = VOUUSERNO.EMPLOYEENO  "
        sql += "    where  finvoucher.VOverFlag =1  " & qmsql
        sql += "     group by left(FinFeeTypeNo,4),CurrencyType,FinItemCDType,MTFinItem.FinItemNameC,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo,VouUserNo,FinItemProjectFlag,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC )b "
        sql += "     on a.a1=b.b1 and a.CloseCurrency=b.CurrencyType and a.CloseCostCenter=b.VouCostCenterNo  and a.CloseDepartment=b.VouDepartmentNo and a.CloseSession =b.VouSessionNo and a.CloseUser =b.VouUserNo  and a.CloseObject =b.VouObjectNo"
        ' With a.a1 null, a row exists only on the voucher side. Every a-side column, including
        ' the opening sums and dimension names, is null here.
        dtt = G_objService.DB_ExecSelectSQLTable(sql & "  where a.a1 is null", False)
        If dtt IsNot Nothing Then
            If dtt.Rows.Count > 0 Then

                For i As Integer = 0 To dtt.Rows.Count - 1
                    Dim drr As DataRow = dt.NewRow
                    drr("FinFeeTypeNo") = dtt.Rows(i)("b1").ToString
                    drr("FeTypeNoName") = dtt.Rows(i)("namec").ToString
                    ' The direction is taken from b's CreditDebitTypes because a's
                    ' CloseFinItemDRTypes is null in this pass.
                    drr("CreditDebitType") = Getcdt(CInt(dtt.Rows(i)("CreditDebitTypes").ToString))
                    drr("CreditDebitTypes") = Getcdt(CInt(dtt.Rows(i)("CreditDebitTypes").ToString))
                    drr("CurrencyType") = GetCurr(CInt(dtt.Rows(i)("CurrencyType").ToString))

                    ' No opening balance exists, so both opening amounts are zero and no opening
                    ' flip test is needed.
                    drr("kmqqyb") = 0
                    drr("kmqqbwb") = 0

                    drr("bqjfyb") = dtt.Rows(i)("lastborrow").ToString

                    drr("bqjfbwb") = dtt.Rows(i)("borrow").ToString

                    drr("bqdfyb") = dtt.Rows(i)("lastloan").ToString

                    drr("bqdfbwb") = dtt.Rows(i)("loan").ToString

                    ' The closing balance is made only of period movement in the item's direction.
                    ' Example: a "借" item with borrow = 30 and loan = 90 gives -60. That is stored
                    ' as 60 with CreditDebitTypes "贷".
                    If Getcdt(CInt(dtt.Rows(i)("CreditDebitTypes").ToString)) = "借" Then
                        drr("kmqmyb") = Val(dtt.Rows(i)("lastborrow").ToString) - Val(dtt.Rows(i)("lastloan").ToString)
                        drr("kmqmbwb") = Val(dtt.Rows(i)("borrow").ToString) - Val(dtt.Rows(i)("loan").ToString)
                        If drr("kmqmbwb") < 0 Then
                            drr("kmqmyb") = 0 - drr("kmqmyb")
                            drr("kmqmbwb") = 0 - drr("kmqmbwb")
                            drr("CreditDebitTypes") = "贷"
                        End If

                    Else
                        drr("kmqmyb") = Val(dtt.Rows(i)("lastloan").ToString) - Val(dtt.Rows(i)("lastborrow").ToString)
                        drr("kmqmbwb") = Val(dtt.Rows(i)("loan").ToString) - Val(dtt.Rows(i)("borrow").ToString)
                        If drr("kmqmbwb") < 0 Then
                            drr("kmqmyb") = 0 - drr("kmqmyb")
                            drr("kmqmbwb") = 0 - drr("kmqmbwb")
                            drr("CreditDebitTypes") = "借"
                        End If
                    End If
                    ' The b-side aliases are used because the unaliased name columns belong to a
                    ' and are null here.
                    drr("PROFITCENTERNAMEC") = dtt.Rows(i)("prname").ToString
                    drr("OBJECTNAMEC") = dtt.Rows(i)("pbjname").ToString
                    drr("DEPARTMENTNAMEC") = dtt.Rows(i)("depname").ToString
                    drr("SECTIONNAMEC") = dtt.Rows(i)("sessionname").ToString
                    drr("EMPLOYEENAMEC") = dtt.Rows(i)("empname").ToString
                    drr("FinItemProjectType") = dtt.Rows(i)("FinItemProjectFlag1").ToString
                    dt.Rows.Add(drr)
                Next
            End If
        End If

        ' The third pass uses a left join and keeps rows where b.b1 is null: groups that have an
        ' opening balance but no counted voucher activity.
        sql = "select * from ( select left(CloseFinItem,4) a1,MTFinItem.FinItemCDType CloseFinItemDRTypes,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a11,"
        sql += "  sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a22,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a33,"
        sql += "  sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a44,sum(CloseInitOrgAmt)a2,sum(CloseInitAmt)a3,sum(CloseFinOrgAmt)a4,sum(CloseFinAmt)a5,"
        sql += "  CloseCostCenter,CloseObject,CloseDepartment,CloseSession,CloseUser,FinItemProjectFlag,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,"
        sql += "  VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC  from  FinMonthlyCloseDetail  left  join MTFinItem on  left(CloseFinItem,4) = FinItemNo "
        sql += "   left join  MTPROFITCENTER AS VOUCOSTCENTERNO  on  FinMonthlyCloseDetail.CloseCostCenter = VOUCOSTCENTERNO.PROFITCENTERNO  "
        sql += "   left join MTOBJECT AS VOUOBJECTNO on  FinMonthlyCloseDetail.CloseObject = VOUOBJECTNO.OBJECTNO  "
        sql += "   left join MTDEPARTMENT AS VOUDEPARTMENTNO on  FinMonthlyCloseDetail.CloseDepartment=VOUDEPARTMENTNO.DEPARTMENTNO  "
        sql += "   left join  MTSECTION AS VOUSESSIONNO on FinMonthlyCloseDetail.CloseSession = VOUSESSIONNO.SECTIONNO "
        sql += "   left join MTEMPLOYEE AS VOUUSERNO on FinMonthlyCloseDetail.CloseUser = VOUUSERNO.EMPLOYEENO   where   1=1 " & qqsql
        sql += "   group by left(CloseFinItem,4),FinItemCDType,CloseCurrency,CloseCostCenter,CloseObject,CloseDepartment,CloseSession,"
        sql += "    CloseUser,FinItemProjectFlag,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC )a "
        sql += "  left join (select left(FinFeeTypeNo,4) b1, MTFinItem.FinItemNameC namec,MTFinItem.FinItemCDType  CreditDebitTypes,CurrencyType,SUM(VouDebitFee) borrow,"
        sql += "  SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo,VouUserNo,FinItemProjectFlag, VOUCOSTCENTERNO.PROFITCENTERNAMEC prname,"
        sql += "  VOUOBJECTNO.OBJECTNAMEC pbjname,VOUDEPARTMENTNO.DEPARTMENTNAMEC depname,VOUSESSIONNO.SECTIONNAMEC sessionname,VOUUSERNO.EMPLOYEENAMEC  empname  "
        sql += "  from    FinVoucherFee  left join  MTFinItem on left(FinFeeTypeNo,4) = FinItemNo left join  finvoucher on finvoucherfee.voucherid =finvoucher.voucherid "
        sql += "  left join  MTPROFITCENTER AS VOUCOSTCENTERNO on  FINVOUCHERFEE.VOUCOSTCENTERNO = VOUCOSTCENTERNO.PROFITCENTERNO  "
        sql += "  left join MTOBJECT AS VOUOBJECTNO on  FINVOUCHERFEE.VOUOBJECTNO = VOUOBJECTNO.OBJECTNO  "
        sql += "  left join MTDEPARTMENT AS VOUDEPARTMENTNO on FINVOUCHERFEE.VOUDEPARTMENTNO = VOUDEPARTMENTNO.DEPARTMENTNO "
        sql += "  left join MTSECTION AS VOUSESSIONNO on   FINVOUCHERFEE.VOUSESSIONNO = VOUSESSIONNO.SECTIONNO "
        sql += "  left join MTEMPLOYEE AS VOUUSERNO on FINVOUCHERFEE.VOUUSERNO = VOUUSERNO.EMPLOYEENO  "
        sql += "    where  finvoucher.VOverFlag =1  " & qmsql
        sql += "     group by left(FinFeeTypeNo,4),CurrencyType,FinItemCDType,MTFinItem.FinItemNameC,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo,VouUserNo,FinItemProjectFlag,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC )b "
        ' The extra MTFinItem join on a.a1 supplies FinItemNameC. b's namec is null in this pass,
        ' so the item name has to come from here.
        sql += "     on a.a1=b.b1 and a.CloseCurrency=b.CurrencyType and a.CloseCostCenter=b.VouCostCenterNo  and a.CloseDepartment=b.VouDepartmentNo and a.CloseSession =b.VouSessionNo and a.CloseUser =b.VouUserNo  and a.CloseObject =b.VouObjectNo left join  mtfinitem on MTFinItem.FinItemNo=a.a1"
        dtt = G_objService.DB_ExecSelectSQLTable(sql & "  where b.b1 is null", False)
        If dtt IsNot Nothing Then
            If dtt.Rows.Count > 0 Then

                For i As Integer = 0 To dtt.Rows.Count - 1
                    Dim drr As DataRow = dt.NewRow
                    ' The code, direction and currency all come from the a side because every b
                    ' column is null.
                    drr("FinFeeTypeNo") = dtt.Rows(i)("a1").ToString
                    drr("FeTypeNoName") = dtt.Rows(i)("finitemNameC").ToString
                    drr("CreditDebitType") = Getcdt(CInt(dtt.Rows(i)("CloseFinItemDRTypes").ToString))
                    drr("CreditDebitTypes") = Getcdt(CInt(dtt.Rows(i)("CloseFinItemDRTypes").ToString))
                    drr("CurrencyType") = GetCurr(CInt(dtt.Rows(i)("CloseCurrency").ToString))
                    ' With no period movement, the closing balance equals the opening balance in
                    ' the same direction, so both are computed from the same sums.
                    If drr("CreditDebitType") = "借" Then
                        drr("kmqqyb") = CDbl(dtt.Rows(i)("a11").ToString) - CDbl(dtt.Rows(i)("a22").ToString)
                        drr("kmqqbwb") = CDbl(dtt.Rows(i)("a33").ToString) - CDbl(dtt.Rows(i)("a44").ToString)

                        drr("kmqmyb") = CDbl(dtt.Rows(i)("a11").ToString) - CDbl(dtt.Rows(i)("a22").ToString)
                        drr("kmqmbwb") = CDbl(dtt.Rows(i)("a33").ToString) - CDbl(dtt.Rows(i)("a44").ToString)
                    Else
                        drr("kmqqyb") = CDbl(dtt.Rows(i)("a22").ToString) - CDbl(dtt.Rows(i)("a11").ToString)
                        drr("kmqqbwb") = CDbl(dtt.Rows(i)("a44").ToString) - CDbl(dtt.Rows(i)("a33").ToString)
                        drr("kmqmyb") = CDbl(dtt.Rows(i)("a22").ToString) - CDbl(dtt.Rows(i)("a11").ToString)
                        drr("kmqmbwb") = CDbl(dtt.Rows(i)("a44").ToString) - CDbl(dtt.Rows(i)("a33").ToString)
                    End If

                    ' No voucher activity matched, so all four period columns are zero.
                    drr("bqjfyb") = 0
                    drr("bqjfbwb") = 0
                    drr("bqdfyb") = 0
                    drr("bqdfbwb") = 0
                    ' Opening and closing are equal, so one sign test flips both pairs and both
                    ' labels together. Example: a credit-side item with a44 = 20 and a33 = 50
                    ' gives -30 for opening and closing; all four become positive and both labels
                    ' become "借".
                    If drr("kmqqbwb") < 0 Then
                        drr("kmqqyb") = 0 - drr("kmqqyb")
                        drr("kmqqbwb") = 0 - drr("kmqqbwb")
                        drr("kmqmyb") = 0 - drr("kmqmyb")
                        drr("kmqmbwb") = 0 - drr("kmqmbwb")
                        If drr("CreditDebitTypes") = "借" Then
                            drr("CreditDebitType") = "贷"
                            drr("CreditDebitTypes") = "贷"
                        Else
                            drr("CreditDebitType") = "借"
                            drr("CreditDebitTypes") = "借"
                        End If
                    End If
                    drr("PROFITCENTERNAMEC") = dtt.Rows(i)("PROFITCENTERNAMEC").ToString
                    drr("OBJECTNAMEC") = dtt.Rows(i)("OBJECTNAMEC").ToString
                    drr("DEPARTMENTNAMEC") = dtt.Rows(i)("DEPARTMENTNAMEC").ToString
                    drr("SECTIONNAMEC") = dtt.Rows(i)("SECTIONNAMEC").ToString
                    drr("EMPLOYEENAMEC") = dtt.Rows(i)("EMPLOYEENAMEC").ToString
                    drr("FinItemProjectType") = dtt.Rows(i)("FinItemProjectFlag").ToString
                    dt.Rows.Add(drr)
                Next
            End If
        End If

        ' Type-level rows group by FinItemType and currency. Each type maps to a key from 1999999
        ' to 5999999, and any type other than 0–3 goes to 5999999. These queries inner-join on the
        ' full item number rather than its first four characters, so only rows whose whole code
        ' exists in MTFinItem are counted.
        sql = "select (case b.FinItemType when 0 then 1999999 when 1 then 2999999  when 2 then 3999999  when 3 then 4999999 else 5999999 end) typeNo,* from (select FinItemType,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a2,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a3,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a4 from FinMonthlyCloseDetail,MTFinItem where CloseFinItem =FinItemNo  " & qqsql
        sql += "group by FinItemType,CloseCurrency)a right join (select FinItemType,CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,"
        sql += " SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee ,MTFinItem ,finvoucher where FinFeeTypeNo = FinItemNo  and finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 " & qmsql
        sql += " group by FinItemType,CurrencyType)b on a.FinItemType=b.FinItemType  and a.CloseCurrency=b.CurrencyType"
        ' The same three-way split is used as for the detail rows. This first part takes types
        ' with both an opening balance and counted voucher activity.
        dtt = G_objService.DB_ExecSelectSQLTable(sql & "  where a.FinItemType is not null", False)
        If dtt IsNot Nothing Then
            If dtt.Rows.Count > 0 Then

                For i As Integer = 0 To dtt.Rows.Count - 1
                    Dim drr As DataRow = dt.NewRow
                    ' typeNo goes into FinFeeTypeNo so that the string sort below places it after
                    ' codes with the same leading digit. Example: "1002" < "1999" < "1999999" <
                    ' "2001". The name, direction and dimension columns stay empty.
                    drr("FinFeeTypeNo") = dtt.Rows(i)("typeNo").ToString
                    drr("FeTypeNoName") = ""
                    drr("CreditDebitType") = ""
                    drr("CreditDebitTypes") = ""
                    drr("CurrencyType") = GetCurr(CInt(dtt.Rows(i)("CurrencyType").ToString))

                    ' With no item direction at type level, the opening is always flag-0 minus
                    ' other amounts. A negative base figure is made positive with no label change.
                    ' Example: a3 = 40 and a4 = 100 give 60, with both labels left empty.
                    drr("kmqqyb") = CDbl(dtt.Rows(i)("a1").ToString) - CDbl(dtt.Rows(i)("a2").ToString)
                    drr("kmqqbwb") = CDbl(dtt.Rows(i)("a3").ToString) - CDbl(dtt.Rows(i)("a4").ToString)
                    If drr("kmqqbwb") < 0 Then
                        drr("kmqqyb") = 0 - drr("kmqqyb")
                        drr("kmqqbwb") = 0 - drr("kmqqbwb")
                    End If

                    drr("bqjfyb") = dtt.Rows(i)("lastborrow").ToString
                    drr("bqjfbwb") = dtt.Rows(i)("borrow").ToString
                    drr("bqdfyb") = dtt.Rows(i)("lastloan").ToString
                    drr("bqdfbwb") = dtt.Rows(i)("loan").ToString
                    ' The closing balance is the debit-minus-credit opening plus debits minus
                    ' credits. A negative base result is again made positive with no label.
                    drr("kmqmyb") = Val(CDbl(dtt.Rows(i)("a1").ToString) - CDbl(dtt.Rows(i)("a2").ToString)) + Val(dtt.Rows(i)("lastborrow").ToString) - Val(dtt.Rows(i)("lastloan").ToString)
                    drr("kmqmbwb") = Val(CDbl(dtt.Rows(i)("a3").ToString) - CDbl(dtt.Rows(i)("a4").ToString)) + Val(dtt.Rows(i)("borrow").ToString) - Val(dtt.Rows(i)("loan").ToString)
                    If drr("kmqmbwb") < 0 Then
                        drr("kmqmyb") = 0 - drr("kmqmyb")
                        drr("kmqmbwb") = 0 - drr("kmqmbwb")
                    End If


                    drr("PROFITCENTERNAMEC") = ""
                    drr("OBJECTNAMEC") = ""
                    drr("DEPARTMENTNAMEC") = ""
                    drr("SECTIONNAMEC") = ""
                    drr("EMPLOYEENAMEC") = ""
                    drr("FinItemProjectType") = ""
                    dt.Rows.Add(drr)
                Next
            End If
        End If

        ' This reuses the SQL built for the type level with the a-is-null filter: types that have
        ' counted voucher activity but no opening rows. The currency comes from b's CurrencyType.
        dtt = G_objService.DB_ExecSelectSQLTable(sql & "  where a.FinItemType is  null", False)
        If dtt IsNot Nothing Then
            If dtt.Rows.Count > 0 Then

                For i As Integer = 0 To dtt.Rows.Count - 1
                    Dim drr As DataRow = dt.NewRow
                    drr("FinFeeTypeNo") = dtt.Rows(i)("typeNo").ToString
                    drr("FeTypeNoName") = ""
                    drr("CreditDebitType") = ""
                    drr("CreditDebitTypes") = ""
                    drr("CurrencyType") = GetCurr(CInt(dtt.Rows(i)("CurrencyType").ToString))

                    drr("kmqqyb") = 0
                    drr("kmqqbwb") = 0

                    drr("bqjfyb") = dtt.Rows(i)("lastborrow").ToString

                    drr("bqjfbwb") = dtt.Rows(i)("borrow").ToString

                    drr("bqdfyb") = dtt.Rows(i)("lastloan").ToString

                    drr("bqdfbwb") = dtt.Rows(i)("loan").ToString

                    ' Without an opening balance, the closing is debits minus credits, made
                    ' positive when the base figure is negative.
                    drr("kmqmyb") = Val(dtt.Rows(i)("lastborrow").ToString) - Val(dtt.Rows(i)("lastloan").ToString)
                    drr("kmqmbwb") = Val(dtt.Rows(i)("borrow").ToString) - Val(dtt.Rows(i)("loan").ToString)
                    If drr("kmqmbwb") < 0 Then
                        drr("kmqmyb") = 0 - drr("kmqmyb")
                        drr("kmqmbwb") = 0 - drr("kmqmbwb")
                    End If

                    drr("PROFITCENTERNAMEC") = ""
                    drr("OBJECTNAMEC") = ""
                    drr("DEPARTMENTNAMEC") = ""
                    drr("SECTIONNAMEC") = ""
                    drr("EMPLOYEENAMEC") = ""
                    drr("FinItemProjectType") = ""
                    dt.Rows.Add(drr)
                Next
            End If
        End If

        ' The left join keeps types that appear only in the close details. The CASE reads
        ' a.FinItemType because b is null in this pass. The keys here are string literals, while
        ' the earlier query returns numbers; ToString makes both into the same text.
        sql = "select (case a.FinItemType when 0 then '1999999' when 1 then '2999999'  when 2 then '3999999'  when 3 then '4999999' else '5999999' end) typeNo,* from (select FinItemType,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a2,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a3,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a4  from FinMonthlyCloseDetail,MTFinItem where CloseFinItem =FinItemNo  " & qqsql
        sql += "group by FinItemType,CloseCurrency)a left join (select FinItemType,CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,"
        sql += " SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee,MTFinItem  ,finvoucher where FinFeeTypeNo = FinItemNo  and finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 " & qmsql
        sql += " group by FinItemType,CurrencyType)b on a.FinItemType=b.FinItemType  and a.CloseCurrency=b.CurrencyType"
        dtt = G_objService.DB_ExecSelectSQLTable(sql & "    where b.FinItemType is  null", False)

        If dtt IsNot Nothing Then
            If dtt.Rows.Count > 0 Then

                For i As Integer = 0 To dtt.Rows.Count - 1
                    Dim drr As DataRow = dt.NewRow
                    drr("FinFeeTypeNo") = dtt.Rows(i)("typeNo").ToString
                    drr("FeTypeNoName") = ""
                    drr("CreditDebitType") = ""
                    drr("CreditDebitTypes") = ""
                    ' The currency is read from CloseCurrency because b's CurrencyType is null in
                    ' this pass.
                    drr("CurrencyType") = GetCurr(CInt(dtt.Rows(i)("CloseCurrency").ToString))

                    drr("kmqqyb") = CDbl(dtt.Rows(i)("a1").ToString) - CDbl(dtt.Rows(i)("a2").ToString)
                    drr("kmqqbwb") = Val(CDbl(dtt.Rows(i)("a3").ToString) - CDbl(dtt.Rows(i)("a4").ToString))
                    drr("bqjfyb") = 0
                    drr("bqjfbwb") = 0
                    drr("bqdfyb") = 0
                    drr("bqdfbwb") = 0
                    drr("kmqmyb") = Val(CDbl(dtt.Rows(i)("a1").ToString) - CDbl(dtt.Rows(i)("a2").ToString))
                    drr("kmqmbwb") = Val(CDbl(dtt.Rows(i)("a3").ToString) - CDbl(dtt.Rows(i)("a4").ToString))
                    ' The sign of the base opening figure decides the flip for both opening and
                    ' closing, which are equal because there is no period movement.
                    If drr("kmqqbwb") < 0 Then
                        drr("kmqqyb") = 0 - drr("kmqqyb")
                        drr("kmqqbwb") = 0 - drr("kmqqbwb")
                        drr("kmqmyb") = 0 - drr("kmqmyb")
                        drr("kmqmbwb") = 0 - drr("kmqmbwb")
                    End If

                    drr("PROFITCENTERNAMEC") = ""
                    drr("OBJECTNAMEC") = ""
                    drr("DEPARTMENTNAMEC") = ""
                    drr("SECTIONNAMEC") = ""
                    drr("EMPLOYEENAMEC") = ""
                    drr("FinItemProjectType") = ""
                    dt.Rows.Add(drr)
                Next
            End If
        End If

        '排序
        Dim odbt = From x In dt Order By G_objService.SB_MyTrim(x.Field(Of String)("FinFeeTypeNo")) Ascending
        ' Clone copies only the schema. The rows are re-added in ascending FinFeeTypeNo text
        ' order, as passed through SB_MyTrim. LINQ ordering is stable, so rows with the same code
        ' keep the order of the passes that produced them.
        Dim dt1 As DataTable = dt.Clone()
        odbt.ToList().ForEach(Sub(y) dt1.Rows.Add(y.ItemArray))
        ' Currency totals are added only when at least one detail or type row exists, so no data
        ' returns an empty table. They are added after the sort and so always stay at the bottom,
        ' in query order.
        If dt1.Rows.Count > 0 Then

            ' Currency totals use FinMonthlyCloseDetail and counted vouchers with no item join, so
            ' each currency total covers every row of that currency that passes the filters. This
            ' first query keeps currencies present on both sides.
            sql = "select  * from  ( select CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a2,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a3,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a4  from FinMonthlyCloseDetail where 1=1 " & qqsql
            sql += " group by CloseCurrency)a right join (select CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,"
            sql += "SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee ,finvoucher where  finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 " & qmsql
            sql += " group by CurrencyType)b on a.CloseCurrency=b.CurrencyType "
            dtt = G_objService.DB_ExecSelectSQLTable(sql & "  where   a.CloseCurrency is not null", False)
            If dtt IsNot Nothing Then
                If dtt.Rows.Count > 0 Then

                    For i As Integer = 0 To dtt.Rows.Count - 1
                        Dim drr As DataRow = dt1.NewRow
                        ' The row label is the currency text from GetCurr followed by "合计". The
                        ' same text is also written to CurrencyType.
                        drr("FinFeeTypeNo") = GetCurr(CInt(dtt.Rows(i)("CurrencyType").ToString)) & "合计"
                        drr("FeTypeNoName") = ""
                        drr("CreditDebitType") = ""
                        drr("CreditDebitTypes") = ""
                        drr("CurrencyType") = GetCurr(CInt(dtt.Rows(i)("CurrencyType").ToString))

                        ' Format with "0.00" stores two-decimal text. The following < 0 test
                        ' converts that text back to a number. A negated value goes back in as a
                        ' Double without two-decimal formatting.
                        drr("kmqqyb") = Format(Val(CDbl(dtt.Rows(i)("a1").ToString) - CDbl(dtt.Rows(i)("a2").ToString)), "0.00")
                        drr("kmqqbwb") = Format(Val(CDbl(dtt.Rows(i)("a3").ToString) - CDbl(dtt.Rows(i)("a4").ToString)), "0.00")
                        If drr("kmqqbwb") < 0 Then
                            drr("kmqqyb") = 0 - drr("kmqqyb")
                            drr("kmqqbwb") = 0 - drr("kmqqbwb")
                        End If

                        drr("bqjfyb") = Format(Val(dtt.Rows(i)("lastborrow").ToString), "0.00")
                        drr("bqjfbwb") = Format(Val(dtt.Rows(i)("borrow").ToString), "0.00")
                        drr("bqdfyb") = Format(Val(dtt.Rows(i)("lastloan").ToString), "0.00")
                        drr("bqdfbwb") = Format(Val(dtt.Rows(i)("loan").ToString), "0.00")
                        ' The closing total is the debit-minus-credit opening plus debits minus
                        ' credits, taken as a Double. A negative base figure is made positive, and
                        ' there is no direction column to flip.
                        drr("kmqmyb") = Val(CDbl(dtt.Rows(i)("a1").ToString) - CDbl(dtt.Rows(i)("a2").ToString)) + Val(dtt.Rows(i)("lastborrow").ToString) - Val(dtt.Rows(i)("lastloan").ToString)
                        drr("kmqmbwb") = Val(CDbl(dtt.Rows(i)("a3").ToString) - CDbl(dtt.Rows(i)("a4").ToString)) + Val(dtt.Rows(i)("borrow").ToString) - Val(dtt.Rows(i)("loan").ToString)
                        If drr("kmqmbwb") < 0 Then
                            drr("kmqmyb") = 0 - drr("kmqmyb")
                            drr("kmqmbwb") = 0 - drr("kmqmbwb")
                        End If


                        drr("PROFITCENTERNAMEC") = ""
                        drr("OBJECTNAMEC") = ""
                        drr("DEPARTMENTNAMEC") = ""
                        drr("SECTIONNAMEC") = ""
                        drr("EMPLOYEENAMEC") = ""
                        drr("FinItemProjectType") = ""
                        dt1.Rows.Add(drr)
                    Next
                End If
            End If
            ' The same currency SQL with a.CloseCurrency null picks currencies that have only
            ' counted voucher activity. Their opening columns are a formatted zero.
            dtt = G_objService.DB_ExecSelectSQLTable(sql & "  where a.CloseCurrency is  null", False)
            If dtt IsNot Nothing Then
                If dtt.Rows.Count > 0 Then

                    For i As Integer = 0 To dtt.Rows.Count - 1
                        Dim drr As DataRow = dt1.NewRow
                        drr("FinFeeTypeNo") = GetCurr(CInt(dtt.Rows(i)("CurrencyType").ToString)) & "合计"
                        drr("FeTypeNoName") = ""
                        drr("CreditDebitType") = ""
                        drr("CreditDebitTypes") = ""
                        drr("CurrencyType") = GetCurr(CInt(dtt.Rows(i)("CurrencyType").ToString))


                        drr("kmqqyb") = Format(0, "0.00")
                        drr("kmqqbwb") = Format(0, "0.00")


                        drr("bqjfyb") = Format(Val(dtt.Rows(i)("lastborrow").ToString), "0.00")
                        drr("bqjfbwb") = Format(Val(dtt.Rows(i)("borrow").ToString), "0.00")
                        drr("bqdfyb") = Format(Val(dtt.Rows(i)("lastloan").ToString), "0.00")
                        drr("bqdfbwb") = Format(Val(dtt.Rows(i)("loan").ToString), "0.00")


                        ' The closing total here is just debits minus credits. Example: borrow =
                        ' 10 and loan = 25 give "-15.00", which the test turns into 15.
                        drr("kmqmyb") = Format(Val(dtt.Rows(i)("lastborrow").ToString) - Val(dtt.Rows(i)("lastloan").ToString), "0.00")
                        drr("kmqmbwb") = Format(Val(dtt.Rows(i)("borrow").ToString) - Val(dtt.Rows(i)("loan").ToString), "0.00")
                        If drr("kmqmbwb") < 0 Then
                            drr("kmqmyb") = 0 - drr("kmqmyb")
                            drr("kmqmbwb") = 0 - drr("kmqmbwb")
                        End If


                        drr("PROFITCENTERNAMEC") = ""
                        drr("OBJECTNAMEC") = ""
                        drr("DEPARTMENTNAMEC") = ""
                        drr("SECTIONNAMEC") = ""
                        drr("EMPLOYEENAMEC") = ""
                        drr("FinItemProjectType") = ""
                        dt1.Rows.Add(drr)
                    Next
                End If
            End If

            ' The left join with b.CurrencyType null adds currencies that have close-detail rows
            ' but no counted voucher lines.
            sql = "select  * from  ( select CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a2,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a3,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a4  from FinMonthlyCloseDetail where 1=1 " & qqsql
            sql += " group by CloseCurrency)a left join (select CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,"
            sql += " SUM(VouCreditFee) loan ,SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee,finvoucher where finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 " & qmsql
            sql += " group by CurrencyType)b on a.CloseCurrency=b.CurrencyType "
            dtt = G_objService.DB_ExecSelectSQLTable(sql & "    where  b.CurrencyType is  null", False)
            If dtt IsNot Nothing Then
                If dtt.Rows.Count > 0 Then

                    For i As Integer = 0 To dtt.Rows.Count - 1
                        Dim drr As DataRow = dt1.NewRow
                        drr("FinFeeTypeNo") = GetCurr(CInt(dtt.Rows(i)("CloseCurrency").ToString)) & "合计"
                        drr("FeTypeNoName") = ""
                        drr("CreditDebitType") = ""
                        drr("CreditDebitTypes") = ""
                        drr("CurrencyType") = GetCurr(CInt(dtt.Rows(i)("CloseCurrency").ToString))

                        drr("kmqqyb") = Format(Val(CDbl(dtt.Rows(i)("a1").ToString) - CDbl(dtt.Rows(i)("a2").ToString)), "0.00")
                        drr("kmqqbwb") = Format(Val(CDbl(dtt.Rows(i)("a3").ToString) - CDbl(dtt.Rows(i)("a4").ToString)), "0.00")
                        drr("bqjfyb") = Format(0, "0.00")
                        drr("bqjfbwb") = Format(0, "0.00")
                        drr("bqdfyb") = Format(0, "0.00")
                        drr("bqdfbwb") = Format(0, "0.00")

                        drr("kmqmyb") = Format(Val(CDbl(dtt.Rows(i)("a1").ToString) - CDbl(dtt.Rows(i)("a2").ToString)), "0.00")
                        drr("kmqmbwb") = Format(Val(CDbl(dtt.Rows(i)("a3").ToString) - CDbl(dtt.Rows(i)("a4").ToString)), "0.00")
                        ' Opening and closing are equal here. One sign test on the formatted base
                        ' opening flips both pairs.
                        If drr("kmqqbwb") < 0 Then
                            drr("kmqqyb") = 0 - drr("kmqqyb")
                            drr("kmqqbwb") = 0 - drr("kmqqbwb")
                            drr("kmqmyb") = 0 - drr("kmqmyb")
                            drr("kmqmbwb") = 0 - drr("kmqmbwb")
                        End If

                        drr("PROFITCENTERNAMEC") = ""
                        drr("OBJECTNAMEC") = ""
                        drr("DEPARTMENTNAMEC") = ""
                        drr("SECTIONNAMEC") = ""
                        drr("EMPLOYEENAMEC") = ""
                        drr("FinItemProjectType") = ""
                        dt1.Rows.Add(drr)
                    Next

                End If
            End If

        End If

        ' Returns the sorted detail and type rows followed by the unsorted currency totals.
        Return dt1

    End Function

End Class
